Imports RasMapperLib.Extensions
Imports H5Assist
Imports Utility.Extensions

#Region "Appendix A - Tables"

''' <summary>
''' Pairs a TablesStatus with a message.
''' </summary>
Public Class PropertyTablesState

  Sub New(status As TablesStatus, message As String)
    Me.Status = status
    Me.Message = message
  End Sub

  Public Status As TablesStatus
  Public Message As String

#Region "Table Helpers"

  Protected Class TableEntry
    Public AssociationName As String
    Public LayerName As String
    Public CanRecompute As Boolean
    Public ShouldRecompute As Boolean?
    Public Message As String

  End Class

#End Region

End Class

#End Region

#Region "Support Logic for Plotting with the Results Window"
''' <summary>
''' While this object exists, the layers that support map plotting are consolidated.
''' </summary>
''' <remarks>This layers were reorganized to clean up the end-user experience, but that divergence made
''' plotting programatically harder.  Instantiating this object consolidates all those plotting layers and then
''' automatcially disposing of it will unlink the created layers.</remarks>
Public Class PlotLayerConsolidator
  Implements IDisposable

  ''' <summary>
  ''' Consolidation starts here and is undone by Dispose, so use this in a Using block to unlink
  ''' the layers even if plotting throws. With no RASMapper, both steps do nothing.
  ''' </summary>
  Sub New(rasMapper As RASMapper)
    _rasMapper = rasMapper
    If _rasMapper IsNot Nothing Then _rasMapper.ConsolidatePlotLayers(True)
  End Sub

  Private _rasMapper As RASMapper
  Private disposedValue As Boolean

  Protected Overridable Sub Dispose(disposing As Boolean)
    ' A second Dispose does nothing, so the layers are not unlinked twice.
    If Not disposedValue Then
      If disposing Then
        ' Runs only on an explicit Dispose. There is no finalizer, so an undisposed object
        ' leaves the layers consolidated.
        If _rasMapper IsNot Nothing Then _rasMapper.ConsolidatePlotLayers(False)
      End If

      disposedValue = True
    End If
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
    Dispose(disposing:=True)
  End Sub
End Class

#End Region
