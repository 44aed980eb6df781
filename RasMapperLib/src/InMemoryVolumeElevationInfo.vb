' Wraps a Point2DCollection that is already in memory behind IVolumeElevationInfo, built either
' from an existing collection or from a list of points.
Imports System
Imports System.Collections.Generic

Public Class InMemoryVolumeElevationInfo
    Implements IVolumeElevationInfo

    ReadOnly _table As Point2DCollection

    Public Sub New(table As Point2DCollection)
        _table = table
    End Sub

    Public Sub New(points As IList(Of Point2D))
        _table = New Point2DCollection(points)
    End Sub

    ''' <summary>
    ''' Loads the table.  May throw an exception
    ''' </summary>
    Public Function GetTable() As Point2DCollection Implements IVolumeElevationInfo.GetTable
        ' Returns the held collection itself, so any change a caller makes to it shows up in later
        ' calls.
        Return _table
    End Function

    Public Overrides Function ToString() As String
        Return $"({_table.Count.ToString} Points)"
    End Function
End Class
