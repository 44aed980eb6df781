Option Strict On
Option Explicit On
Imports System.Windows.Forms

Module FormExtensions

  ''' <summary>
  ''' Centers myForm on otherForm
  ''' </summary>
  ''' <param name="otherForm">The form to center on</param>
  <System.Runtime.CompilerServices.Extension()>
  Sub CenterOn(myFrm As Form, otherForm As Form)
    ' E.g. a 400-wide form at Left 100 has cX 300, so a 200-wide myFrm goes to x 200.
    Dim cX As Integer = CInt(otherForm.Left + 0.5 * otherForm.Width)
    Dim cY As Integer = CInt(otherForm.Top + 0.5 * otherForm.Height)
    Dim newX As Integer = CInt(cX - myFrm.Width * 0.5)
    Dim newY As Integer = CInt(cY - myFrm.Height * 0.5)
    myFrm.Location = New System.Drawing.Point(newX, newY)
  End Sub

End Module
