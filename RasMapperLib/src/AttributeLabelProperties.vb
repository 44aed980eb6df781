' Shows a modal dialog that edits how a feature layer labels its features, then writes the choices
' back to the layer. ShowOptions fills a 3x3 grid of column pickers, the position radio buttons
' and a colour list from the layer's current settings. It then waits on ShowDialog, which
' OK_Button_Click and Cancel_Button_Click end by setting DialogResult. Only on OK are the column
' grid, centre flag, position and colour stored on the layer. A replot follows only when the
' layer's labels are switched on.
Imports RasMapperLib.Utility.Drawing

Public Class AttributeLabelProperties

    Public Sub ShowOptions(ByVal featurelayer As FeatureLayer, ByVal dt As DataTable)

        If featurelayer Is Nothing OrElse dt Is Nothing Then Exit Sub

        Dim LabelColumns(2, 2) As ComboBox
        LabelColumns(0, 0) = cboCol00
        LabelColumns(0, 1) = cboCol01
        LabelColumns(0, 2) = cboCol02
        LabelColumns(1, 0) = cboCol10
        LabelColumns(1, 1) = cboCol11
        LabelColumns(1, 2) = cboCol12
        LabelColumns(2, 0) = cboCol20
        LabelColumns(2, 1) = cboCol21
        LabelColumns(2, 2) = cboCol22

        cbLabelCenter.Checked = featurelayer.LabelFeatureCenter
        ' The box shows only when the runtime type is exactly PolylineFeatureLayer, so subclasses
        ' of it hide the option.
        cbLabelCenter.Visible = featurelayer.GetType Is GetType(PolylineFeatureLayer)

        Dim strCols(,) As String = featurelayer.LabelFeatureColumnNames

        ' The stored grid may be smaller than 3x3, so its bounds guard the preselection below.
        Dim upperRow As Integer = strCols.GetUpperBound(0)
        Dim upperCol As Integer = strCols.GetUpperBound(1)

        ' Each picker lists a blank entry, FID, then every table column in table order.
        For row As Integer = 0 To 2
            For col As Integer = 0 To 2
                LabelColumns(row, col).Items.Add("")
                LabelColumns(row, col).Items.Add("FID")
                For Each dc As DataColumn In dt.Columns
                    LabelColumns(row, col).Items.Add(dc.ColumnName)
                Next

                If row <= upperRow And col <= upperCol Then
                    If strCols(row, col) IsNot Nothing Then
                        ' A saved name that is no longer a column of the table leaves its picker
                        ' unselected.
                        If LabelColumns(row, col).Items.Contains(strCols(row, col)) Then
                            LabelColumns(row, col).SelectedItem = strCols(row, col)
                        End If
                    End If
                End If
            Next
        Next

        ' A position outside these nine cases leaves every radio button unchecked, and the layer
        ' keeps its position on OK.
        Select Case featurelayer.LabelFeaturePosition
            Case StringPosition.AboveLeft
                rbAL.Checked = True
            Case StringPosition.Above
                rbA.Checked = True
            Case StringPosition.AboveRight
                rbAR.Checked = True
            Case StringPosition.Left
                rbL.Checked = True
            Case StringPosition.Centered
                rbC.Checked = True
            Case StringPosition.Right
                rbR.Checked = True
            Case StringPosition.BelowLeft
                rbBL.Checked = True
            Case StringPosition.Below
                rbB.Checked = True
            Case StringPosition.BelowRight
                rbBR.Checked = True
        End Select

        Dim lblColor As Color = featurelayer.LabelFeaturesColor
        ' One blank item is added per NameColors entry, so a list index maps straight to
        ' NameColors; the owner-drawn items are painted by cboColor_DrawItem. Matching compares
        ' RGB only, ignoring alpha, and the last match wins.
        For i As Integer = 0 To NameColors.Count - 1
            cboColor.Items.Add("")
            If lblColor.R = NameColors(i).Color.R And lblColor.G = NameColors(i).Color.G And lblColor.B = NameColors(i).Color.B Then
                cboColor.SelectedIndex = i
            End If
        Next
        If cboColor.SelectedIndex = -1 Then
            cboColor.SelectedIndex = 8
        End If

        If Me.ShowDialog() = DialogResult.OK Then

            ' Starting at 0 keeps the saved grid at least 1x1, even when every picker is blank.
            Dim upCol As Integer = 0
            Dim upRow As Integer = 0

            ' Finds the smallest grid that holds every non-blank choice; for example, picks at
            ' (0,2) and (1,0) give upRow 1 and upCol 2, a 2x3 array.
            For r As Integer = 0 To 2
                For c As Integer = 0 To 2
                    If LabelColumns(r, c).SelectedItem IsNot Nothing AndAlso LabelColumns(r, c).SelectedItem.ToString() <> "" Then
                        upCol = Math.Max(upCol, c)
                        upRow = Math.Max(upRow, r)
                    End If
                Next
            Next

            ReDim strCols(upRow, upCol)

            For row As Integer = 0 To upRow
                For col As Integer = 0 To upCol
                    ' Cells inside that extent with no selection are stored as Nothing, and blank
                    ' picks are stored as empty strings.
                    strCols(row, col) = LabelColumns(row, col).SelectedItem?.ToString
                Next
            Next

            featurelayer.LabelFeatureColumnNames = strCols
            featurelayer.LabelFeatureCenter = cbLabelCenter.Checked

            If rbAL.Checked Then featurelayer.LabelFeaturePosition = StringPosition.AboveLeft
            If rbA.Checked Then featurelayer.LabelFeaturePosition = StringPosition.Above
            If rbAR.Checked Then featurelayer.LabelFeaturePosition = StringPosition.AboveRight
            If rbL.Checked Then featurelayer.LabelFeaturePosition = StringPosition.Left
            If rbC.Checked Then featurelayer.LabelFeaturePosition = StringPosition.Centered
            If rbR.Checked Then featurelayer.LabelFeaturePosition = StringPosition.Right
            If rbBL.Checked Then featurelayer.LabelFeaturePosition = StringPosition.BelowLeft
            If rbB.Checked Then featurelayer.LabelFeaturePosition = StringPosition.Below
            If rbBR.Checked Then featurelayer.LabelFeaturePosition = StringPosition.BelowRight

            ' The colour is taken from NameColors at the chosen list index.
            featurelayer.LabelFeaturesColor = NameColors(cboColor.SelectedIndex).Color

            If featurelayer.LabelFeatures Then
                SharedData.RASMapperReplot(Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Owner-draw handler that hands the painting of each colour item to DrawComboColorItem.
    ''' </summary>
    Private Sub cboColor_DrawItem(sender As Object, e As DrawItemEventArgs) Handles cboColor.DrawItem
        DrawComboColorItem(cboColor, e)
    End Sub

    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
