''' <summary>
''' Draws a black north-arrow glyph inside a fixed-size box whose top-left corner can be moved. The
''' box holds an "N" label, a vertical shaft and a single left arrowhead stroke, each placed at
''' fractions of the box size.
''' </summary>
Public Class NorthArrow

    Private _bbox As Rectangle

    Public ReadOnly Property Width As Integer
        Get
            Return _bbox.Width
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return _bbox.Height
        End Get
    End Property

    Public Sub New(x As Integer, y As Integer, width As Integer, height As Integer)
        _bbox = New Rectangle(x, y, width, height)
    End Sub

    Public Sub SetTopLeft(x As Integer, y As Integer)
        _bbox = New Rectangle(x, y, _bbox.Width, _bbox.Height)
    End Sub

    Public Sub Draw(g As IGraphics, raster As RasterM)
        Const sStr1 As String = "N"
        Dim sbrush As SolidBrush = Utilities.Drawing.ColorToSolidBrush(Color.Black)

        Dim sfN As SizeF = g.MeasureString(sStr1, SharedData.NorthArrowNFont)
        sfN = New SizeF(sfN.Width + 5, sfN.Height)

        Using p = New Pen(Color.Black, 2)
            ' For a 70 by 70 box at (0,0), the "N" is at (10, 29.4), the shaft runs from (35,3) to
            ' (35,67), and the head goes from (35,3) to (21,23) and back to (35,15).
            g.DrawString(sStr1, SharedData.NorthArrowNFont, sbrush, New PointF(_bbox.Left + _bbox.Width / 7, _bbox.Top + _bbox.Height * 0.42))
            g.DrawLine(p, New System.Drawing.Point(_bbox.Left + _bbox.Width / 2, _bbox.Top + 3), New System.Drawing.Point(_bbox.Left + _bbox.Width / 2, _bbox.Bottom - 3))
            g.DrawLine(p, New System.Drawing.Point(_bbox.Left + _bbox.Width / 2, _bbox.Top + 3), New System.Drawing.Point(_bbox.Left + _bbox.Width / 3.33, _bbox.Top + _bbox.Height * 0.33))
            g.DrawLine(p, New System.Drawing.Point(_bbox.Left + _bbox.Width / 3.33, _bbox.Top + _bbox.Height * 0.33), New System.Drawing.Point(_bbox.Left + _bbox.Width / 2, _bbox.Top + _bbox.Height * 0.22))
        End Using
    End Sub

End Class
