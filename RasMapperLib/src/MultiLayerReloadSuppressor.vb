' Suppresses table reloads on every layer in a list for the life of a Using block, and turns them
' back on at the first Dispose.
Imports System.Collections.Generic

Public Class MultiLayerReloadSuppressor : Implements IDisposable
    Private _ftls As List(Of FeatureLayer)
    Public Sub New(ftls As List(Of FeatureLayer))
        ' The list is kept by reference, so a layer added to it before Dispose gets reloads turned
        ' back on without ever having been suppressed.
        _ftls = ftls
        For Each ftl In _ftls
            ftl.SuppressTableReload(True)
        Next
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                For Each ftl In _ftls
                    ftl.SuppressTableReload(False)
                Next
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class
