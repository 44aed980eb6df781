' Displays generated raster calculator code with numbered lines, preceded by the compiler's
' verdict. On load, the error report is written first because it records each error's line number,
' and the later ParseCode calls use those numbers to paint the failing lines dark red. The prefix
' and postfix are painted gray and the user code black.
Imports System.CodeDom.Compiler

Public Class RasterCalculator_ShowCode
    Dim _code As String
    Dim _prefix As String
    Dim _postfix As String
    Dim _errors As CodeDom.Compiler.CompilerErrorCollection
    Dim _errLineNumbers As New List(Of Integer)

    ''' <summary>
    ''' Starts at -1 so the first line shown is numbered 0. It keeps counting across prefix, code
    ''' and postfix, so numbers run over the whole combined text that error line numbers are
    ''' compared with.
    ''' </summary>
    Dim _lineNumber As Integer = -1

    Public Sub New(ByVal prefix As String, code As String, postfix As String, errors As CodeDom.Compiler.CompilerErrorCollection, Optional ownerForm As Form = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Owner = ownerForm
        _prefix = prefix
        _code = code
        _postfix = postfix
        _errors = errors
    End Sub

    Private Sub RasterCalculator_ShowCode_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'first, report compiler errors if there are any
        ReportErrors()
        ParseCode(_prefix, Color.Gray)
        ParseCode(_code, Color.Black)
        ParseCode(_postfix, Color.Gray)
    End Sub

    Private Sub ReportErrors()
        ' A missing error collection reports nothing, while an empty one reports success.
        If IsNothing(_errors) Then Return
        If _errors.Count = 0 Then
            rtb.AppendText(vbCrLf)
            rtfText("The Code Compiled Successfully!", Color.Green)
            rtb.AppendText(vbCrLf)
            Return
        End If
        Dim msg As String = ""
        For Each err As CodeDom.Compiler.CompilerError In _errors
            msg &= "Line " & err.Line.ToString & ": " & err.ErrorText & Environment.NewLine
            _errLineNumbers.Add(err.Line)
        Next

        rtb.AppendText(vbCrLf)
        rtfText("The Code did NOT compile successfully!", Color.DarkRed)
        rtb.AppendText(vbCrLf)
        rtb.AppendText(vbCrLf)
        rtfText("Number of Errors Found: " & _errors.Count.ToString() & Environment.NewLine & msg, Color.DarkRed)
        rtb.AppendText(vbCrLf)
    End Sub

    Private Sub ParseCode(code As String, color As Color)
        If code Is Nothing Then Exit Sub
        Dim lines As String() = code.Split(vbCrLf)

        For Each line In lines
            _lineNumber += 1
            rtb.AppendText(vbCrLf)
            ' Removes any line feed left in a piece, so each line is appended without it.
            line = line.Replace(ControlChars.Lf, "")
            rtfText(_lineNumber.ToString(), Color.Teal)
            rtfText(" ")
            ' Pads after the number so the text lines up: 7 gets three spaces, 42 gets two and 123
            ' gets one.
            If _lineNumber < 100 Then rtfText(" ")
            If _lineNumber < 10 Then rtfText(" ")
            ' A line is shown dark red when any compiler error reports its number, overriding the
            ' part's color.
            If _errLineNumbers.Count > 0 AndAlso _errLineNumbers.Contains(_lineNumber) Then
                rtfText(line, Color.DarkRed)
            Else
                rtfText(line, color)
            End If

        Next
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub


    ''' <summary>
    ''' Method to add formatted text with specified color
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <param name="textColor"></param>
    ''' <remarks></remarks>
    Private Sub rtfText(msg As String, Optional textColor As Color = Nothing)
        'highlight the new text
        'select from current end to before we add the text
        Dim selectionStart As Integer = rtb.TextLength
        rtb.AppendText(msg)
        rtb.Select(selectionStart, msg.Length)
        If IsNothing(textColor) Then textColor = Color.Black
        rtb.SelectionColor = textColor
        ' Every appended piece is reset to 8-point regular in the box's font family.
        rtb.SelectionFont = New Font(rtb.Font.Name, 8, FontStyle.Regular)
    End Sub

End Class
