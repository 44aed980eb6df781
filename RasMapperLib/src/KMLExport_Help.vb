''' <summary>
''' Shows a help dialog for the KML/KMZ export, with a panel of topic buttons down one side and a
''' rich text box that shows the chosen topic. On load, every button is reset and Overview is
''' selected. Each click then runs the same path: reset the buttons, mark the clicked one through
''' its Tag and colour, map it to an OptionCategory in _Option, then clear and rebuild the text. The
''' Help_ routines write their text only through the rtf helpers. Each helper appends a piece of
''' text and formats just that new range.
''' </summary>
Public Class KMLExport_Help

    ''' <summary>
    ''' Set only when the constructor receives a form; Load, FormClosing and the constructor all
    ''' check it for Nothing before using it.
    ''' </summary>
    Private _ownerForm As Form

#Region "Startup Codes"

    Public Sub New(Optional ownerform As Form = Nothing)
        ' This call is required by the designer.
        InitializeComponent()
        ' Stored for later use, because centering and ownership are applied in Load rather than
        ' here.
        _ownerForm = ownerform
    End Sub
    ''' <summary>
    ''' Normal background for unselected buttons; buttonPrep applies it to every button and
    ''' MouseLeave falls back to it.
    ''' </summary>
    Dim bColor As Color = Color.White
    ''' <summary>
    ''' Background that marks the selected topic; MouseLeave uses it to restore the selected button
    ''' after the hover colour.
    ''' </summary>
    Dim bColorClicked As Color = Color.Lavender
    ''' <summary>
    ''' Hover colour; MouseEnter sets it on any of the four buttons, selected or not.
    ''' </summary>
    Dim bColorHighlight As Color = Color.AliceBlue
    ''' <summary>
    ''' Written by ClickedIt from ButtonToOption and read by ShowOption to pick which help text to
    ''' write.
    ''' </summary>
    Public _Option As OptionCategory

    Public Enum OptionCategory
        Overview
        InundationPolygons
        GoogleEarth
        Other
    End Enum

#End Region

#Region "Form Load and Close Codes"

    Private Sub KMLExport_Help_Load(sender As Object, e As EventArgs) Handles Me.Load
        If _ownerForm IsNot Nothing Then
            Me.CenterOn(_ownerForm)
            Me.Owner = _ownerForm
        End If
        ' Runs after the ownership setup, so the first topic is drawn only when the form is
        ' loading.
        LoadPrep()
    End Sub
    Public Sub LoadPrep()
        buttonPrep()
        ' Selects Overview by default; it must follow buttonPrep because ClickedIt relies on every
        ' other button already being reset.
        ClickedIt(btnOverview)
    End Sub
    Public Sub buttonPrep()
        ' Only Button children of panelButtons are touched; any other control in the panel is
        ' skipped.
        For Each _Control As Control In panelButtons.Controls
            If TypeOf _Control Is Button Then
                Dim _button As Button = DirectCast(_Control, Button)
                With _button
                    ' Sizes each button to the panel width minus 2 pixels, so a 200-pixel panel
                    ' gives 198-pixel buttons.
                    .Width = panelButtons.Width - 2
                    ' Clearing the Tag to an empty string removes the "Clicked" mark from every
                    ' button and leaves each Tag non-Nothing. MouseLeave needs that to restore a
                    ' colour, and buttonClicked needs it to call ToString.
                    .Tag = ""
                    .FlatStyle = FlatStyle.Flat
                    .BackColor = bColor
                End With
            End If
        Next
    End Sub

    Public Sub buttonClicked()
        Dim _Control As Control
        For Each _Control In panelButtons.Controls
            If TypeOf _Control Is Button Then
                Dim _button As Button = DirectCast(_Control, Button)
                ' Matches the same "Clicked" marker that ClickedIt writes, so only the selected
                ' button switches to the system flat style.
                If (_button.Tag.ToString = "Clicked") Then
                    _button.FlatStyle = FlatStyle.System
                End If
            End If
        Next
    End Sub

#End Region

#Region "Button Codes"

    Private Sub Button_MouseEnter(sender As Object, e As EventArgs) Handles btnGoogleEarth.MouseEnter, btnOverview.MouseEnter,
        btnPolygon.MouseEnter, btnOther.MouseEnter
        Dim b As Button = DirectCast(sender, Button)
        b.BackColor = bColorHighlight
    End Sub

    Private Sub Button_MouseLeave(sender As Object, e As EventArgs) Handles btnGoogleEarth.MouseLeave, btnOverview.MouseLeave,
        btnPolygon.MouseLeave, btnOther.MouseLeave
        Dim b As Button = DirectCast(sender, Button)
        ' A button whose Tag is Nothing keeps the hover colour on leave. After buttonPrep has run,
        ' every Tag is at least an empty string.
        If (Not b.Tag Is Nothing) Then
            If (b.Tag.ToString = "Clicked") Then
                b.BackColor = bColorClicked
            Else
                b.BackColor = bColor
            End If
        End If
    End Sub

    ''' <summary>
    ''' One handler serves all four topic buttons, so adding a topic means adding its button here,
    ''' in MouseEnter/MouseLeave, in ButtonToOption and in ShowOption.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As EventArgs) Handles btnGoogleEarth.Click, btnOverview.Click,
        btnPolygon.Click, btnOther.Click
        Dim b As Button = DirectCast(sender, Button)
        ClickedIt(b)
    End Sub

    Private Sub ClickedIt(b As Button)
        ' Resetting all buttons first ensures only one button carries the "Clicked" tag and colour
        ' at a time.
        buttonPrep()
        b.BackColor = bColorClicked
        b.Tag = "Clicked"
        ' The option is set before ShowOption runs, because ShowOption reads _Option rather than
        ' taking the button.
        _Option = ButtonToOption(b)
        ShowOption()
    End Sub

    Private Function ButtonToOption(b As Button) As OptionCategory
        If (b.Equals(btnOverview)) Then Return OptionCategory.Overview
        If (b.Equals(btnPolygon)) Then Return OptionCategory.InundationPolygons
        If (b.Equals(btnGoogleEarth)) Then Return OptionCategory.GoogleEarth
        If (b.Equals(btnOther)) Then Return OptionCategory.Other
        ' Any button other than the four known ones throws here, so a new button fails on its
        ' first click until it is mapped.
        Throw New NotImplementedException()
    End Function

    Private Sub ShowOption()
        ' Clearing first stops topics from piling up, since every helper only appends.
        rtfHelp.Clear()
        Select Case _Option
            Case OptionCategory.Overview
                Help_Overview()
            Case OptionCategory.InundationPolygons
                Help_InundationPolygons()
            Case OptionCategory.GoogleEarth
                Help_GoogleEarth()
            Case OptionCategory.Other
                Help_Other()
            ' An unmatched category falls back to the overview text.
            Case Else
                Help_Overview()
        End Select
        ' Moves the caret to the end of the text, which also collapses the last selection the
        ' helpers made while formatting.
        rtfHelp.SelectionStart = rtfHelp.Text.Length
    End Sub

#End Region

#Region "The Help Text"

    Private Sub Help_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Returns focus to the owning form, if one was given, when the help window closes.
        If _ownerForm IsNot Nothing Then _ownerForm.Focus()
    End Sub
    ''' <summary>
    ''' Each topic routine is a fixed series of helper calls; rtfNL calls give the spacing, and the
    ''' run of rtfNL calls at the end pads below the last paragraph.
    ''' </summary>
    Private Sub Help_Overview()
        rtfNL()
        rtfTitle("Overview for exporting inundation maps to Google Earth")
        rtfNL()
        rtfNL()
        rtftext("The default name and location of the KMZ file (zipped up KML) will be based on the Plan that produced the inundation boundary.  Use the Browse button to change the name and file location.")
        rtfNL()
        rtfNL()
        rtftext("The export options have selected default values that should produce reasonable results.  However, depending on the size/extent of your study area and desired output you may change them.")
        rtfNL()
        rtfNL()
        rtftext("Press OK to generate a KMZ file for use in Google Earth.")
        rtfNL()
        rtfNL()
        rtftext("As the file is generated, a status message will inform you of the progress.  When finished, a message box will report the filename location and number of polygons in the KML file.  The KMZ can then be added to a Google Earth instance or double-click the KMZ And it will launch and load Google Earth).")
        rtfNL()
        rtfNL()
        rtftext("One step in this process is to create an intermediate polygon Shapefile, which is deleted once it is converted to KML.  If you would like to keep the shapefile to view in a GIS, select the 'Keep Intermediate Shapefile' checkbox.")
        rtfNL()
        rtfNL()
        rtfNL()
        rtfNL()
    End Sub

    Private Sub Help_InundationPolygons()
        rtfNL()
        rtfTitle("Inundation Polygon Options")
        rtfNL()
        rtfNL()
        ' rtfB colours a heading blue at regular weight; rtfTitle is the only helper that makes
        ' larger bold text.
        rtfB("Boundary Polygon Filter Tolerance")
        rtfNL()
        rtftext("The polygon filter tolerance is used evaluate the floodplain boundary and looks to remove 'redundant' points. If the filter tolerance is set to 0, no filtering will occur. For all other filter values, three consecutive points along the boundary are evaluated by connecting the first and third point with a straight line.  If the second point of the three is within the filter tolerance of the line, the point is removed. Removing the number of points in the inundation boundary can reduce file size And improve rendering speeds in Google Earth, but sacrifices accuracy.")
        rtfNL()
        rtfNL()
        rtftext("The default value is 1ft.")
        rtfNL()
        rtfNL()
        rtfB("Interior Polygon (Cell) Size")
        rtfNL()
        rtftext("The KML created is a vector representation of a raster (gridded) dataset. For more detail, use a smaller cell size.  For faster rendering and smaller files, use a larger cell size.")
        rtfNL()
        rtfNL()
        rtftext("The default value attempts to create a KML with approximately 10,000 polygons.  More than 12,000 polygons tends to give Google Earth problems.")
        rtfNL()
        rtfNL()
        rtfB("Number of Decimal Places")
        rtfNL()
        rtftext("This rounds the water surface, depth, and velocity results written to the KML. Queried values are reported to the number of decimal places specified.")
        rtfNL()
        rtfNL()
        rtftext("The default value is 1 decimal place.")
        rtfNL()
        rtfNL()
        rtfNL()
        rtfNL()
    End Sub

    Private Sub Help_GoogleEarth()
        rtfNL()
        rtfTitle("Google Earth Options")
        rtfNL()
        rtfNL()
        rtfB("Interior Polygon Values")
        rtfNL()
        rtftext("There are two methods available in HEC-RAS for reporting the water surface elevations and depth values: ")
        ' rtfB and rtftext are called in turn without newlines, so the blue terms sit inside the
        ' same paragraph as the black text around them.
        rtfB("Sloping Water Surface")
        rtftext(" and ")
        rtfB("Horizontal Water Surface.")
        rtftext("  The Sloping Water Surface method will interpolate the water surface elevations and write out the water surface elevations for each corner of of the interior polygons and a value at the center of the polygon (that can be queried).  This will allow the water surface to looked sloped in Google Earth.  The Horizontal Water Surface method applies the water surface at the center of the polygon to each side.  This can result in 'stair stepped' inundation in steeper terrain.")
        rtfNL()
        rtfNL()
        rtftext("The ")
        rtfB("Sloping Water Surface")
        rtftext(" option is default.")
        rtfNL()
        rtfNL()
        rtfB("Water Surface Plotting Method")
        rtfNL()
        rtftext("Google Earth thankfully provides two different ways to visualize elevation data: absolute values and values relative to the ground.  The best for your model results depends on how good the Google Earth data are in your study area and what detail you are interested in visualizing.  The ")
        rtfB("Depths Relative to Ground")
        rtftext(" option will plot the output depth on top of whatever ground elevations Google Earth is reporting.  This method works best when the Google Earth terrain data is 'poor' relative to the terrain model used to create the HEC-RAS model.  This method also tends to work better in steeper terrain.  When you query the inundation map, depth will be the primary identifier.  The ")
        rtfB("Computed WSE")
        rtftext(" option will plot the computed water surface elevation without considering the Google Earth terrain values.  Limitations of the Computed WSE option become more clear when looking at the floodplain boundary - often the Compute WSE boundary will be limited based on it's intersection with the ground.  The Depths Relative to Ground option will always show the correct boundary, although the visualization of the flood depths interior to the boundary may not be perfect.")
        rtfNL()
        rtfNL()
        rtftext("The ")
        rtfB("Depths Relative to Ground")
        rtftext(" option is default.")
        rtfNL()
        rtfNL()
        rtfNL()
        rtfNL()
    End Sub

    Private Sub Help_Other()
    End Sub

#End Region


#Region "Text Formatting Routine"

    ''' <summary>
    ''' Notes the current length, appends the text, then selects exactly the new range so the colour
    ''' and font apply to it alone. For example, with 20 characters already present and an
    ''' 8-character message, characters 20 to 27 are formatted. The font name comes from the box,
    ''' but the size is always 10; a missing colour means black.
    ''' </summary>
    Private Sub rtftext(msg As String, Optional makeBold As Boolean = False, Optional textColor As Color? = Nothing)
        Dim _lastStart As Integer = rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(_lastStart, msg.Length)
        If Not textColor.HasValue Then textColor = Color.Black
        rtfHelp.SelectionColor = textColor.Value
        If makeBold Then
            ' A new Font object is made on every call, whichever weight is chosen.
            rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 10, FontStyle.Bold)
        Else
            rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 10, FontStyle.Regular)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same append-then-select pattern as rtftext, fixed at black, 12-point, bold.
    ''' </summary>
    Private Sub rtfTitle(msg As String)
        Dim _lastStart As Integer = rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(_lastStart, msg.Length)
        rtfHelp.SelectionColor = Color.Black
        rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 12, FontStyle.Bold)
    End Sub


    ''' <summary>
    ''' Takes the colour as its second argument and always uses regular weight. A one-argument call
    ''' goes to the first overload, since this one has no optional parameter.
    ''' </summary>
    Private Sub rtftext(msg As String, textColor As Color?)
        Dim _lastStart As Integer = rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(_lastStart, msg.Length)
        If Not textColor.HasValue Then textColor = Color.Black
        rtfHelp.SelectionColor = textColor.Value
        rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 10, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Same pattern as rtfB, but magenta.
    ''' </summary>
    Private Sub rtfM(msg As String)
        Dim _lastStart As Integer = rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(_lastStart, msg.Length)
        rtfHelp.SelectionColor = Color.Magenta
        rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 10, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Same pattern as rtfB, but green.
    ''' </summary>
    Private Sub rtfG(msg As String)
        Dim _lastStart As Integer = rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(_lastStart, msg.Length)
        rtfHelp.SelectionColor = Color.Green
        rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 10, FontStyle.Regular)
    End Sub

    Private Sub rtfB(msg As String)
        Dim _lastStart As Integer = rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(_lastStart, msg.Length)
        rtfHelp.SelectionColor = Color.Blue
        rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 10, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Appends a CR/LF pair with no formatting of its own.
    ''' </summary>
    Private Sub rtfNL()
        Dim _nl As String = vbCrLf
        rtfHelp.AppendText(_nl)
    End Sub

    Private Sub rtfTab()
        ' A "tab" here is three spaces, not a tab character.
        Dim _tab As String = "   "
        rtfHelp.AppendText(_tab)
    End Sub

    ''' <summary>
    ''' Three rtfTab calls, giving 9 spaces.
    ''' </summary>
    Private Sub rtfInd3()
        For i = 1 To 3
            rtfTab()
        Next
    End Sub

    ''' <summary>
    ''' Six rtfTab calls, giving 18 spaces.
    ''' </summary>
    Private Sub rtfInd6()
        For i = 1 To 6
            rtfTab()
        Next
    End Sub

    ''' <summary>
    ''' Appends num single spaces; zero or a negative count appends nothing, because the loop body
    ''' never runs.
    ''' </summary>
    Private Sub rtfIndent(num As Integer)
        For i = 1 To num
            rtfSpace()
        Next
    End Sub

    Private Sub rtfSpace()
        Dim _sp As String = " "
        rtfHelp.AppendText(_sp)
    End Sub

    Private Sub rtfImage()

    End Sub

#End Region

End Class
