Imports System.Collections.ObjectModel

Public Class ColorScale
    Public ReadOnly Property Name As String
    Public ReadOnly Property Colors As ReadOnlyCollection(Of Color)
    Private _colorBuf() As Color
    Public Sub New(colors As IEnumerable(Of Color), Optional name As String = "")
        _Name = name
        ' The input is copied into an array, so later changes to the source do not alter the
        ' scale.
        _colorBuf = colors.ToArray
        _Colors = New ReadOnlyCollection(Of Color)(_colorBuf)
    End Sub
    Public Function Matches(cs As ColorScale) As Boolean
        ' ARGB integers are compared, so alpha counts and Name does not.
        Return (From c As Color In cs.Colors Select c.ToArgb()).ToList().CollectionEquals((From c As Color In Colors Select c.ToArgb()).ToList())
    End Function

    ''' <summary>
    ''' Returns the positions from the ColorScale 
    ''' </summary>
    ''' <param name="isstretched">The ColorScale is considered stretched 
    ''' (equally distributed colors from the lowest to the highest value)
    ''' and just the position range 0-1 is returned.
    ''' Alternatively, an array of 
    ''' non linear positions is returned where the segment boundaries depend on the individual
    ''' color steps of the color scale (not yet implemented).</param>
    ''' <returns>An array of positions for every end and every starting point of every adjacent color.</returns>
    ''' <remarks>For a random list of colors with N members (colors.length = N) the size of the array is N+1.</remarks>
    Public Function GetPositions(Optional isstretched As Boolean = True) As Single()
        Dim p() As Single
        If isstretched Then
            ' Stretched gives one position per colour and otherwise one more: for 3 colours, 0,
            ' 0.5, 1 or 0, 1/3, 2/3, 1. With no colours and stretched, the result is empty.
            ReDim p(Colors.Count - 1)
        Else
            ReDim p(Colors.Count)
        End If
        For i As Integer = 0 To p.Count - 1
            p(i) = If(p.Count > 1, CSng(i / (p.Count - 1)), 0.0F)
        Next
        Return p
    End Function

    ''' <summary>
    ''' Creates a new colorscale with modified alpha (but it does not change the instance!)
    ''' </summary>
    ''' <param name="alpha"></param>
    ''' <returns></returns>
    Public Function GetModified(alpha As Byte) As ColorScale
        Dim cl() As Color
        ReDim cl(_colorBuf.Length - 1)
        For i As Integer = 0 To cl.Length - 1
            With _colorBuf(i)
                ' Only alpha changes; RGB is kept and this instance is not modified.
                cl(i) = Color.FromArgb(alpha, CInt(.R), CInt(.G), CInt(.B))
            End With
        Next
        Return New ColorScale(cl, Me.Name)
    End Function


    Public Function ToSurfaceFill(values() As Double, Optional isStretched As Boolean = True) As SurfaceFill
        Return New SurfaceFill(Me, values, isStretched, False)
    End Function
End Class
