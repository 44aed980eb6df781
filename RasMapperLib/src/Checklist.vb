' Lists each key of a caller's dictionary as a checkbox item, preset to its Boolean value, and
' reads the current check states back into a new dictionary keyed by item text.
Option Strict On

Public Class Checklist

    Private _ownerForm As Windows.Forms.Form
    Private _inputs As Dictionary(Of String, Boolean)

    ''' <summary>
    ''' Items appear in the dictionary's enumeration order, and the owner form is only stored here,
    ''' then applied when the form loads.
    ''' </summary>
    Sub New(args As Dictionary(Of String, Boolean), Optional title As String = "Please Select", Optional ownerForm As Windows.Forms.Form = Nothing)
        ' This call is required by the designer.
        InitializeComponent()
        Me.Text = title
        _ownerForm = ownerForm
        ' Add any initialization after the InitializeComponent() call.

        For Each kvp In args
            lbChecklist.Items.Add(kvp.Key, kvp.Value)

        Next

    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        If Not _ownerForm Is Nothing Then
            MyBase.Owner = _ownerForm
            Me.CenterOn(_ownerForm)
        End If
    End Sub

    Public Function GetCheckedState() As Dictionary(Of String, Boolean)
        Dim inputs As New Dictionary(Of String, Boolean)

        For i As Integer = 0 To lbChecklist.Items.Count - 1
            ' Each item's text becomes the key, so the result mirrors the constructor's keys with
            ' the user's current checks, while the passed-in dictionary stays unchanged.
            inputs(lbChecklist.Items(i).ToString) = lbChecklist.GetItemChecked(i)
        Next

        Return inputs

    End Function
End Class
