Imports System

''' <summary>
''' Is an empty placeholder that adheres to the <see cref="IVolumeElevationInfo"/> interface
''' in case <see cref="Nothing"/> should somehow leak into the mix.
''' Should always be treated as returning an empty Point2DCollection table
''' </summary>
Public Class EmptyVolumeElevationInfo : Implements IVolumeElevationInfo

    ''' <summary>
    ''' Loads the table.  May throw an exception
    ''' Always returns an empty table
    ''' </summary>
    Public Function GetTable() As Point2DCollection Implements IVolumeElevationInfo.GetTable
        ' Returns a new empty collection on every call, so anything a caller adds never reaches
        ' later calls.
        Return New Point2DCollection
    End Function

End Class
