' Turns off feature-changed notifications on one layer for the life of a Using block. The
' constructor suppresses them, and the first Dispose turns them back on; later Dispose calls do
' nothing.
Imports System
Public Class FeatureChangedSuppressor : Implements IDisposable
    Private _ftl As FeatureLayer
    Public Sub New(ftl As FeatureLayer)
        _ftl = ftl
        _ftl.SuppressFeatureChanged(True)
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _ftl.SuppressFeatureChanged(False)
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class
