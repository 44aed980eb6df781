Public Class RasterCalculatorLayerBuilder

    ' For displaying information to the user
    ReadOnly _ownerForm As Form = Nothing
    'Used to disable events until data is loaded
    Dim _loadingData As Boolean = True


    Dim _rasterName As String = ""
    Dim _planName As String = ""
    Dim _mapType As String = ""
    Dim _profile As String = ""
    Dim _dynamicBehavoir As String = ""

    ReadOnly _rcNames As New List(Of String)

    'Used to create names of layers
    Public Const sDYNAMIC = "Dynamic"
    Public Const sSTATIC = "Static"
    Public Const sDYNAMICLAG = "Dynamic with Lag"
    ReadOnly sAnd As String = " | "

    ''' <summary>
    ''' Checked against the lowercased character, so capitals are accepted. Spaces are turned into
    ''' underscores later.
    ''' </summary>
    Dim charactersAllowed As String = " abcdefghijklmnopqrstuvwxyz1234567890_"

    ReadOnly _resultsGroup As ResultsGroup
    ReadOnly _resultsList As New List(Of RasMapperLib.RASResults)
    Dim _result As RasMapperLib.RASResults


    Public Sub New(ByVal resultsGroup As ResultsGroup, ByVal rcNames As List(Of String), Optional ByVal ownerForm As Form = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _ownerForm = ownerForm

        _resultsGroup = resultsGroup
        _resultsList = _resultsGroup.FindAllResults()

        _rcNames = rcNames

        ' Fill-in all the comboboxes for the user
        SetupForm()

    End Sub

    Private Sub RasterCalculatorLayerBuilder_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        If _ownerForm IsNot Nothing Then
            Me.CenterOn(_ownerForm)
        End If

    End Sub

    Public Function GetRasterMapDefinition() As RasterMapDefinition

        Dim output As New RasterMapDefinition
        ' Trimming comes before replacing, so outer spaces are dropped and inner ones become
        ' underscores. For example, " my raster " becomes "my_raster".
        output.RasterName = txtRasterName.Text.Trim
        output.RasterName = output.RasterName.Replace(" ", "_")

        ' The plan combo is filled from _resultsList in the same order, so the selected index
        ' points straight into it.
        output.Result = _resultsList(cboPlanNames.SelectedIndex)
        ' The map type combo is filled from _result.AvailableMapTypes in the same order, and
        ' _result always follows the selected plan.
        output.MapType = _result.AvailableMapTypes(cboMapTypes.SelectedIndex)

        If cboProfiles.SelectedItem.ToString = "Max" Then
            ' Max and Min are not real profile positions, so they are stored as the Int32 extremes
            ' and checked before any index arithmetic.
            output.ProfileIndex = Int32.MaxValue
        ElseIf cboProfiles.SelectedItem.ToString = "Min" Then
            output.ProfileIndex = Int32.MinValue
        ElseIf _result.UnsteadyHydraulics Then
            ' Unsteady results have "Max" and "Min" inserted at the top of the profile list, so
            ' the real profile index is two less. For example, combo index 2 gives profile 0.
            output.ProfileIndex = cboProfiles.SelectedIndex - 2
        Else
            output.ProfileIndex = cboProfiles.SelectedIndex
        End If

        ' The combo only ever holds the three constants, so one of these branches always matches.
        If cboProfileBehavoir.SelectedItem.ToString = sDYNAMIC Then
            output.DynamicBehavoir = RasterMapBehavior.Dynamic
        ElseIf cboProfileBehavoir.SelectedItem.ToString = sSTATIC Then
            output.DynamicBehavoir = RasterMapBehavior.Fixed
        ElseIf cboProfileBehavoir.SelectedItem.ToString = sDYNAMICLAG Then
            output.DynamicBehavoir = RasterMapBehavior.DynamicLag
        End If


        Return output

    End Function

    Public Function GetUniqueName() As String
        Dim newname As String = "Raster"

        Dim index = 1
        Dim proposedName = newname & index.ToString

        ' This returns the first free number. For example, with Raster1 and Raster2 taken it
        ' returns Raster3.
        While _rcNames.Contains(proposedName)
            index += 1
            proposedName = newname & index.ToString
        End While

        Return proposedName

    End Function

    Public Sub SetupForm()
        ' This suppresses the handlers while the name and plans are filled, so no checks run
        ' against empty combos.
        _loadingData = True

        txtRasterName.Text = GetUniqueName()

        LoadPlans()

        ' The flag must be cleared before the index is set below, or the handler would skip
        ' loading the other combos. With no results, setting index 0 throws
        ' ArgumentOutOfRangeException.
        _loadingData = False

        ' the event SelectedIndexChanged is not called until after SetupForm()
        ' get changed, so force the event to happen
        cboPlanNames.SelectedIndex = 0

    End Sub


    Public Sub LoadPlans()

        cboPlanNames.Items.Clear()
        For Each res In _resultsList
            cboPlanNames.Items.Add(res.PlanShortID)
        Next

    End Sub

    Private Sub cboPlanNames_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboPlanNames.SelectedIndexChanged
        If _loadingData = False Then
            ' _result must be set before the loaders run, because each of them reads from it.
            _result = _resultsList(cboPlanNames.SelectedIndex)
            LoadMapTypes()
            LoadProfiles()
            LoadProfileBehavior()

            ' This runs again once all three combos are refilled, because the earlier calls from
            ' their handlers saw partly loaded lists.
            SetNameParts()

        End If

    End Sub

    Public Sub LoadMapTypes()

        cboMapTypes.Items.Clear()

        Dim mapTypes As List(Of RasMapperLib.Mapping.MapTypes) = _result.AvailableMapTypes

        For Each mt As RasMapperLib.Mapping.MapTypes In mapTypes
            cboMapTypes.Items.Add(mt.Description)
        Next

        ' Clear resets the index to -1, so the first item is always chosen. An empty list would
        ' throw here.
        If cboMapTypes.SelectedIndex < 0 Then
            cboMapTypes.SelectedIndex = 0
        End If

    End Sub

    Public Sub LoadProfiles()
        cboProfiles.Items.Clear()

        For Each p In _result.ProfileNames
            cboProfiles.Items.Add(p.ToString)
        Next

        If _result.UnsteadyHydraulics Then

            ' Inserting these at the front shifts every profile down by two, which
            ' GetRasterMapDefinition undoes.
            cboProfiles.Items.Insert(0, "Max")
            cboProfiles.Items.Insert(1, "Min")

        End If

        If cboProfiles.SelectedIndex < 0 Then
            cboProfiles.SelectedIndex = 0
        End If

    End Sub
    Public Sub LoadProfileBehavior()
        cboProfileBehavoir.Items.Clear()

        cboProfileBehavoir.Items.Add(sDYNAMIC)
        cboProfileBehavoir.Items.Add(sSTATIC)
        cboProfileBehavoir.Items.Add(sDYNAMICLAG)


        If cboProfileBehavoir.SelectedIndex < 0 Then
            cboProfileBehavoir.SelectedIndex = 0
        End If

    End Sub

    Private Sub cboMapTypes_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboMapTypes.SelectedIndexChanged
        If _loadingData = False Then
            SetNameParts()
        End If
    End Sub

    Private Sub cboProfiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboProfiles.SelectedIndexChanged
        If _loadingData = False Then
            SetNameParts()
        End If
    End Sub

    Private Sub cboProfileBehavoir_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboProfileBehavoir.SelectedIndexChanged
        If _loadingData = False Then
            SetNameParts()
        End If
    End Sub
    Private Sub txtRasterName_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtRasterName.TextChanged

        If _loadingData = False Then

            ' String to which the auto-corrected input text will be assigned.
            Dim textString As String = txtRasterName.Text

            ' Pull the current start selection position in the text box.
            Dim selectPos As Integer = txtRasterName.SelectionStart

            Dim invalidCharCount As Integer = 0   ' Holds count of invalid characters.
            Dim index As Integer                  ' Index position of invalid character.

            ' Loop through each character and build the output string.
            For index = 0 To txtRasterName.Text.Length - 1 Step 1

                ' Pull individual characters and convert to Lower case.
                Dim tempChar As String = txtRasterName.Text.Substring(index, 1)
                ' Only the lowercase form is checked, so capitals pass and keep their case. For
                ' example, "Ab-c" becomes "Abc".
                Dim lowerChar As String = tempChar.ToLower()

                ' If the character is not in the list of valid characters
                If charactersAllowed.Contains(lowerChar) = False Then

                    ' Remove the invalid character from the input string.
                    textString = textString.Replace(tempChar, String.Empty)
                    ' Setting Text below raises this handler again. On that pass every character
                    ' is allowed, so the text comes back unchanged.
                    If index < selectPos Then
                        invalidCharCount += 1
                    End If

                End If

            Next

            ' Adjust the selection position in the text box based on the
            ' number of invalid characters found previous to the current
            ' cursor position.
            Dim newPos As Integer = selectPos - invalidCharCount

            ' Quick fix for negative selection start values.
            If newPos < 0 Then
                newPos = 0
            End If

            ' Set the text in the text box to the cleaned up input.
            txtRasterName.Text = textString

            ' Reset the selection start in the text box.
            txtRasterName.Select(newPos, 0)
            SetNameParts()
        End If

    End Sub
    Public Sub SetNameParts()

        ' Fill in bits of text for display here
        _rasterName = txtRasterName.Text
        ' These guards keep the previous part when a combo has no selection, as during a reload.
        If cboPlanNames.SelectedItem IsNot Nothing Then _planName = cboPlanNames.SelectedItem.ToString
        If cboMapTypes.SelectedItem IsNot Nothing Then _mapType = cboMapTypes.SelectedItem.ToString
        If cboProfiles.SelectedItem IsNot Nothing Then _profile = cboProfiles.SelectedItem.ToString
        If cboProfileBehavoir.SelectedItem IsNot Nothing Then
            If cboProfileBehavoir.SelectedItem.ToString = sDYNAMIC Then
                _dynamicBehavoir = sDYNAMIC
            ElseIf cboProfileBehavoir.SelectedItem.ToString = sSTATIC Then
                _dynamicBehavoir = sSTATIC
            Else
                ' Dynamic with Lag shows as "Other" here; this value is only used for the label
                ' and the empty check.
                _dynamicBehavoir = "Other"
            End If
        End If


        ' Display Info
        ShowNameParts()

        ' Disable some buttons
        Dim namesAreGood As Boolean = True
        If _rasterName.Trim = "" OrElse _planName = "" OrElse _mapType = "" OrElse _profile = "" OrElse _dynamicBehavoir = "" Then
            namesAreGood = False
        End If

        ' The comparison uses the name as it will be saved and is case sensitive.
        If _rcNames.Contains(_rasterName.Trim.Replace(" ", "_")) Then
            namesAreGood = False
        End If

        btnCreate.Enabled = namesAreGood

    End Sub

    Public Sub ShowNameParts()

        lblNewLayer.Text = _rasterName.InDoubleQuotes() & " = "
        lblNewLayer.Text &= _planName
        lblNewLayer.Text &= sAnd & _mapType
        lblNewLayer.Text &= sAnd & _profile
        lblNewLayer.Text &= sAnd & _dynamicBehavoir
        Me.Refresh()

    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click

        Me.DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub

    Private Sub btnCreate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCreate.Click

        ' Simply close the form
        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

End Class
