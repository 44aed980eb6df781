' Abstract base shared by every time series kind: a start and end time, Sample to get a value at
' any date, and HDF5 persistence. Save creates the group and writes the variable and units, then
' calls each subclass's SaveInternal for the type attribute and data. LoadAll walks the child
' groups of a folder and rebuilds series by their Type attribute.
Imports H5Assist

Namespace Functional
  Public MustInherit Class TimeSeries
    Public Const sH5TypeAttribute As String = "Type"
    Public Const sH5VariableAttribute As String = "Variable"
    Public Const sH5UnitsAttribute As String = "Units"

    Public MustOverride ReadOnly Property StartTime As Date
    Public MustOverride ReadOnly Property EndTime As Date

    Public MustOverride Function Sample(dt As Date, Optional canExtrapolate As Boolean = False) As Double

    Protected MustOverride Sub SaveInternal(hw As H5Writer, groupName As String)

    ''' <summary>
    ''' Set only by the two-argument constructor; the parameterless constructor leaves both Nothing.
    ''' </summary>
    Public ReadOnly Property Variable As String
    Public ReadOnly Property Units As String

    Public Overridable Sub Save(hw As H5Writer, groupName As String)
      ' Removing any existing group first means the saved group holds only what this call writes,
      ' and it must exist before attributes go on it.
      If hw.ExistsAsGroup(groupName) Then hw.Delete(groupName)
      hw.CreateGroup(groupName)

      '-- Write IO
      hw.WriteAttribute(Of String)(groupName, sH5VariableAttribute, Me.Variable)
      hw.WriteAttribute(Of String)(groupName, sH5UnitsAttribute, Me.Units)

      '-- Perform internal writing
      SaveInternal(hw, groupName)
    End Sub

    ''' <summary>
    ''' The Try results are ignored, so var and units keep whatever they held before the call if
    ''' reading fails.
    ''' </summary>
    Protected Shared Sub LoadVariableUnits(hr As H5Reader, groupName As String, ByRef var As String, ByRef units As String)
      hr.TryReadAttributeScalar(groupName, sH5VariableAttribute, var)
      hr.TryReadAttributeScalar(groupName, sH5UnitsAttribute, units)
    End Sub

    Sub New()
    End Sub
    Sub New(variable As String, units As String)
      Me.Variable = variable
      Me.Units = units
    End Sub

    ''' <summary>
    ''' Groups with no Type attribute are skipped. Only sH5TypeName of RegularTimeSeries is matched,
    ''' so groups of any other type, irregular ones included, are not loaded. A group whose TryLoad
    ''' returns Nothing is also skipped.
    ''' </summary>
    Public Shared Function LoadAll(h5r As H5Reader, searchSubFolder As String) As List(Of TimeSeries)
      Dim tses As New List(Of TimeSeries)
      For Each groupName As String In h5r.GetGroupNames(searchSubFolder)
        Dim tsNode As String = searchSubFolder & "/" & groupName
        Dim tsType As String = h5r.TryReadStringAttributeScalar(tsNode, sH5TypeAttribute, "")

        If Not (String.IsNullOrEmpty(tsType)) Then
          Select Case tsType
            Case RegularTimeSeries.sH5TypeName
              Dim rts As RegularTimeSeries = RegularTimeSeries.TryLoad(h5r, tsNode)
              If rts IsNot Nothing Then tses.Add(rts)
          End Select
        End If
      Next

      Return tses
    End Function

  End Class
End Namespace
