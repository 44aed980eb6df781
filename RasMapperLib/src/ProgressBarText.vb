Option Strict On
Option Explicit On

''' <summary>
''' Draws a progress bar with text inside of it.
''' </summary>
Public Class ProgressBarText
Inherits ProgressBar

    'Private Field for status
    Private _status As String
    Private _textBrush As SolidBrush

    'Property for status
    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal Value As String)
            If _status <> Value Then
                _status = Value
                ' Only a changed value forces a repaint, so setting the same text again causes no
                ' redraw.
                Invalidate()
            End If
        End Set
    End Property

    'Constructor
    Public Sub New()
        _textBrush = New SolidBrush(Color.Black)
    End Sub 'New

    'Overrides OnPaint
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
    End Sub 'OnPaint

    ''' <summary>
    ''' Windows paint message id. WndProc draws the status only after the base control has handled
    ''' this message, so the text lands on top of the freshly painted bar.
    ''' </summary>
    Const WmPaint As Integer = &HF

    'overload WndProc to draw our status text after the control is drawn by the base class
    Protected Overrides Sub WndProc(ByRef m As Message)
        'First let the bar draw itself
        MyBase.WndProc(m)

        'then, if it's a paint message...
        If m.Msg = WmPaint Then
            'get basic drawing graphics
            Using g As Graphics = Graphics.FromHwnd(Handle)

                'get the string size, so we can position it
                Dim sz As SizeF = g.MeasureString(Status, Font)

                'draw the string
                g.DrawString(Status, Font, _textBrush, CSng(((Me.Width / 2)) - (sz.Width / 2)), CSng(((Me.Height / 2)) - (sz.Height / 2)))
            End Using
        End If
    End Sub 'WndProc

End Class
