''' <summary>
''' Shows a help window for the raster calculator: a left panel of topic buttons picks a subject,
''' and a rich text box is refilled with formatted prose and sample script for that subject. A click
''' on a topic button goes through ClickedIt. ClickedIt resets the panel with buttonPrep, marks the
''' chosen button through its Tag and back colour, maps the button to an OptionCategory stored in
''' _Option, and calls ShowOption. ShowOption clears the box and runs the matching Help_ writer.
''' Each writer builds its text only by appending through the helpers in the Formatting region, so
''' the order of calls is the order of text on screen. The "Clicked" Tag is the state the mouse
''' handlers share to decide which colour to restore.
''' </summary>
Public Class RasterCalculator_Help
    ''' <summary>
    ''' Owner given at construction. When set, the window centres on it and is owned by it on load,
    ''' and on closing the window hands focus back to it.
    ''' </summary>
    Private _ownerForm As Form
    ''' <summary>
    ''' Topic last chosen. ClickedIt sets it and ShowOption reads it to pick the writer, so it must
    ''' be assigned before ShowOption runs.
    ''' </summary>
    Public _Option As OptionCategory
    ''' <summary>
    ''' Plain background. buttonPrep resets every panel button to it, and MouseLeave restores it on
    ''' any button not tagged as chosen.
    ''' </summary>
    Private bColor As Color = Color.White
    ''' <summary>
    ''' Background kept on the chosen button, including after the pointer leaves it.
    ''' </summary>
    Private bColorClicked As Color = Color.Lavender
    ''' <summary>
    ''' Hover background. It is applied on mouse enter whether or not the button is the chosen one.
    ''' </summary>
    Private bColorHighlight As Color = Color.AliceBlue

    ''' <summary>
    ''' ownerform is optional. Nothing skips the centring and ownership on Load and the focus
    ''' hand-back on FormClosing.
    ''' </summary>
    Public Sub New(Optional ownerform As Form = Nothing)
        InitializeComponent()
        ' Stored after InitializeComponent and read only in the Load and FormClosing handlers.
        _ownerForm = ownerform
    End Sub

    Private Sub RasterCalculator_Help_Load(sender As Object, e As EventArgs) _
        Handles Me.Load
        If _ownerForm IsNot Nothing Then
            ' Centres the window on the owner, then makes the owner own it, so the help opens over
            ' that form and stays above it.
            CenterOn(_ownerForm)
            Me.Owner = _ownerForm
        End If

        ' Runs after the owner handling so the first topic is drawn into a window already placed.
        LoadPrep()
    End Sub

    Public Sub LoadPrep()
        'set initial state of left buttons
        Me.buttonPrep()
        ' The window opens on the Overview topic. ClickedIt fills the text box through ShowOption,
        ' so the box is not left empty at first show.
        Me.ClickedIt(btnOverview)

    End Sub

    ''' <summary>
    ''' Resets only the Button children of panelButtons; other controls in the panel are left
    ''' untouched.
    ''' </summary>
    Public Sub buttonPrep()
        'Turn on all buttons, take off the .Tag stuff
        For Each C As Control In Me.panelButtons.Controls
            If TypeOf C Is Button Then
                Dim b As Button = CType(C, Button)
                ' Sizes each button to the panel width minus 2, so a 150-pixel panel gives
                ' 148-pixel buttons.
                b.Width = Me.panelButtons.Width - 2
                ' Clears the mark to an empty string rather than Nothing. MouseLeave then reaches
                ' the branch that restores bColor, and Tag.ToString in buttonClicked has a string
                ' on every button.
                b.Tag = ""

                ' Flat style with the plain background marks the button as not chosen; ClickedIt
                ' then recolours just the chosen one.
                b.FlatStyle = FlatStyle.Flat
                b.BackColor = bColor
            End If
        Next

    End Sub

    ''' <summary>
    ''' Reads the "Clicked" Tag that ClickedIt sets. buttonPrep must have run first so that every
    ''' button's Tag is a string before ToString is called.
    ''' </summary>
    Public Sub buttonClicked()
        For Each C As Control In Me.panelButtons.Controls
            If TypeOf C Is Button Then
                Dim b As Button = CType(C, Button)

                If b.Tag.ToString = "Clicked" Then
                    ' System style hands drawing to the operating system, so the back colours set
                    ' elsewhere no longer show on that button.
                    b.FlatStyle = FlatStyle.System
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' One handler serves all ten topic buttons.
    ''' </summary>
    Private Sub Button_MouseEnter(sender As Object, e As EventArgs) _
        Handles btnAdd.MouseEnter, btnCompareWSE.MouseEnter, _
        btnDeltaWSE.MouseEnter, btnHazard.MouseEnter, _
        btnIfThenElse.MouseEnter, btnLogic.MouseEnter, _
        btnMath.MouseEnter, btnNoData.MouseEnter, _
        btnOverview.MouseEnter, btnSaveLoad.MouseEnter

        ' Converts sender implicitly, which works because only Button events are wired to this
        ' handler.
        Dim b As Button = sender
        ' Also highlights the chosen button; MouseLeave puts the right colour back when the
        ' pointer goes.
        b.BackColor = bColorHighlight
    End Sub

    Private Sub Button_MouseLeave(sender As Object, e As EventArgs) _
        Handles btnAdd.MouseLeave, btnCompareWSE.MouseLeave, _
        btnDeltaWSE.MouseLeave, btnHazard.MouseLeave, _
        btnIfThenElse.MouseLeave, btnLogic.MouseLeave, _
        btnMath.MouseLeave, btnNoData.MouseLeave, _
        btnOverview.MouseLeave, btnSaveLoad.MouseLeave

        Dim b As Button = sender
        ' A button whose Tag was never set keeps whatever colour it has when the pointer leaves.
        If b.Tag IsNot Nothing Then
            If b.Tag.ToString = "Clicked" Then
                ' The chosen button returns to lavender, and Exit Sub skips the reset to the plain
                ' colour below.
                b.BackColor = bColorClicked
                Exit Sub
            End If
            b.BackColor = bColor
        End If
    End Sub

    Private Sub Button_Click(sender As Object, e As EventArgs) _
        Handles btnAdd.Click, btnCompareWSE.Click, btnDeltaWSE.Click, _
            btnHazard.Click, btnIfThenElse.Click, btnLogic.Click, _
            btnMath.Click, btnNoData.Click, btnOverview.Click, _
            btnSaveLoad.Click

        ' sender is converted implicitly to the Button that ClickedIt takes.
        Me.ClickedIt(sender)
    End Sub

    ''' <summary>
    ''' Order matters here. buttonPrep first wipes the previous button's colour and Tag, then the
    ''' new one is marked. Marking before the reset would erase the new mark.
    ''' </summary>
    Private Sub ClickedIt(ByVal b As Button)
        buttonPrep()

        'if they click on a button, force it to stay on.
        b.BackColor = bColorClicked
        ' This mark is what MouseLeave and buttonClicked test for.
        b.Tag = "Clicked"

        ' If b is not one of the topic buttons, ButtonToOption throws at this point, after the
        ' button colours have already changed.
        Me._Option = ButtonToOption(b)
        ' ShowOption reads _Option, so the assignment just above has to come first.
        ShowOption()
    End Sub

    ''' <summary>
    ''' Tests b against each designer button in turn with Equals and returns the category of the
    ''' first match; for example, btnMath gives MathFunctions.
    ''' </summary>
    Private Function ButtonToOption(ByVal b As Button) As OptionCategory
        If b.Equals(btnOverview) Then
            Return OptionCategory.Overview
        ElseIf b.Equals(btnNoData) Then
            Return OptionCategory.NoData
        ElseIf b.Equals(btnAdd) Then
            Return OptionCategory.Add
        ElseIf b.Equals(btnOverview) Then
            Return OptionCategory.Overview
        ElseIf b.Equals(btnIfThenElse) Then
            Return OptionCategory.IfThenElse
        ElseIf b.Equals(btnMath) Then
            Return OptionCategory.MathFunctions
        ElseIf b.Equals(btnLogic) Then
            Return OptionCategory.Logic
        ElseIf b.Equals(btnSaveLoad) Then
            Return OptionCategory.SaveLoad
        ElseIf b.Equals(btnCompareWSE) Then
            Return OptionCategory.CompareWSE
        ElseIf b.Equals(btnHazard) Then
            Return OptionCategory.Hazard
        ElseIf b.Equals(btnDeltaWSE) Then
            Return OptionCategory.DeltaWSE
        Else
            ' Any other button raises NotImplementedException. A new topic button needs its own
            ' branch here and a Case in ShowOption.
            Throw New NotImplementedException
        End If
    End Function

    ''' <summary>
    ''' Clears the box first because every writer only appends; without the clear, topics would pile
    ''' up one after another.
    ''' </summary>
    Private Sub ShowOption()
        'Based on the menu select, show the proper help
        Me.rtfHelp.Clear()

        Select Case _Option
            Case OptionCategory.Overview
                Help_Overview()
            Case OptionCategory.NoData
                Help_NoData()
            Case OptionCategory.Add
                Help_Add()
            Case OptionCategory.IfThenElse
                Help_IfThenElse()
            Case OptionCategory.MathFunctions
                Help_Math()
            Case OptionCategory.Logic
                Help_Logic()
            Case OptionCategory.SaveLoad
                Help_SaveLoad()
            Case OptionCategory.CompareWSE
                Help_CompareWSE()
            Case OptionCategory.Hazard
                Help_Hazard()
            Case OptionCategory.DeltaWSE
                Help_DeltaWSE()
            ' Falls back to the overview, so an OptionCategory value with no writer still fills
            ' the box.
            Case Else
                Help_Overview()
        End Select

        ' Moves the caret to the end of the text. The last span selected by a formatting helper is
        ' then no longer shown as selected.
        Me.rtfHelp.SelectionStart = Me.rtfHelp.Text.Length
    End Sub

    ''' <summary>
    ''' Returns focus to the owner so the calling window becomes active again when help closes.
    ''' </summary>
    Private Sub Help_FormClosing(sender As Object, e As FormClosingEventArgs) _
        Handles Me.FormClosing
        If _ownerForm IsNot Nothing Then
            _ownerForm.Focus()
        End If
    End Sub

    Private Sub Help_Overview()
        ' Indents are counts of single spaces passed to rtfIndent: 1 for prose and 4 for the list
        ' of variable parts.
        Dim idt As Integer = 1
        Dim idt_more As Integer = idt + 3

        rtfNL()
        rtfIndent(1)
        rtfAddTitle("Overview")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtftext("This Help window provides Visual Basic code/scripting syntax examples")
        rtfNL()
        rtfIndent(idt)
        rtftext("for standard operations.   To perform mathmatical and logical operations")
        rtfNL()
        rtfIndent(idt)
        rtftext("within the RASter Calculator, establish ")
        rtfVar("Variables")
        rtftext(" for the Layer")
        rtfNL()
        rtfIndent(idt)
        rtftext("that you wish to work with using the ")
        ' Draws the button label "+" with the title helper, bold at 10 points, so it stands out
        ' inside the sentence.
        rtfAddTitle("+")
        rtftext(" button.")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtftext("Variables are comprised of a Plan, Map Type, Animation Behavior, and Profile. ")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Plan - RAS Plan name")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Map Type - variable type (Depth, WSE, Velocity, etc.)")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Animation Behavior - Dynamic (changes with the animation toolbar).")
        rtfNL()
        rtfIndent(idt_more)
        ' The leading spaces in this string line the second behaviour up under "Dynamic" on the
        ' line above.
        rtftext("                   - Fixed Profile (keeps the selected profile).")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Profile - only available for the Fixed Profile behavior.")

        rtfNL()
        rtfNL()
        rtfIndent(idt)
        ' Each colour sentence writes its own sample word through the helper for the colour it
        ' names: rtfKey is blue, rtfVar is magenta and rtfComment is green.
        rtfKey("Keywords ")
        rtftext("for scripting operations will be shown in")
        rtfKey(" blue.")
        rtfNL()
        rtfIndent(idt)
        rtftext("Layer ")
        rtfVar("Variables")
        rtftext(" will be shown in")
        rtfVar(" magenta.")
        rtfNL()
        rtfIndent(idt)
        rtftext("Code ")
        rtfComment("comments")
        rtftext(" will be shown in")
        rtfComment(" green.")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtftext("To get started, select an example from the drop down list to")
        rtfNL()
        rtfIndent(idt)
        rtftext("automatically generate a script from results.")

    End Sub


    ''' <summary>
    ''' Two titled blocks of plain prose, all at a one-space indent, with a blank line after each
    ''' title.
    ''' </summary>
    Private Sub Help_SaveLoad()
        Dim idt As Integer = 1
        Dim idt_more As Integer = idt + 3 + 3

        rtfNL()
        rtfIndent(idt)
        rtfAddTitle("Save Script")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtftext("Code will be saved to disk based on the specified Output Folder.")
        rtfNL()
        rtfIndent(idt)
        rtftext("The filename will be named with the .rasscript suffix.")
        rtfNL()
        rtfIndent(idt)
        rtftext("Code is automatically saved when you create the Calculated Layer.")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtfAddTitle("Load Script")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtftext("Code will be loaded from a file from disk.")
        rtfNL()
        rtfIndent(idt)
        rtftext("Most likely, the Plan Names in the .rasscript file will not match those")
        rtfNL()
        rtfIndent(idt)
        rtftext("in your HEC-RAS project.  You will have to refine each Variable.")
        rtfNL()
        rtfIndent(idt)
        rtftext("Load will automatically use your active Plan.")



    End Sub

    Private Sub Help_NoData()
        ' Three indent levels of 1, 4 and 7 spaces: prose, then script lines, then the bodies
        ' inside If and Else.
        Dim idt As Integer = 1
        Dim idt_more As Integer = idt + 3
        Dim idt_more2 As Integer = idt_more + 3
        rtfNL()
        rtfIndent(idt)
        rtfAddTitle("No Data")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtftext("The auto-generated code will put in an initial check for skip ")
        rtfKey("NoData")
        rtftext(" values")
        rtfNL()
        rtfIndent(idt)
        rtftext("The ")
        rtfKey("NoData")
        rtftext(" check results in the the RASter Calculator not evaluatiing cells")
        rtfNL()
        rtfIndent(idt)
        rtftext("that are empty. ")
        rtfKey("NoData")
        rtftext(" is defined by '-9999.0'.")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtftext("An Example for auto-generated code with a NoData check is shown below.")
        rtfNL()
        rtfIndent(idt_more)
        rtfVar("Raster1")
        rtftext(" is the layer that holds the Water Surface Elevations.")
        rtfNL()
        rtfIndent(idt_more)
        rtfVar("Terrain")
        rtftext(" is the Terrain layer of ground surface elevations.")
        rtfNL()
        rtfNL()
        rtfIndent(idt_more)
        ' Builds one script line piece by piece. Each helper colours only its own span, so
        ' keyword, variable and operator text alternate colours within the line.
        rtfKey("If ")
        rtfVar("Raster1")
        rtftext(" = ")
        rtfKey("NoData OrElse ")
        rtfVar("Terrain")
        rtftext(" = ")
        rtfKey("NoData Then")
        rtfNL()
        rtfIndent(idt_more2)
        rtfVar("Output")
        rtftext(" = ")
        rtfKey("NoData")
        rtfNL()
        rtfIndent(idt_more)
        rtfKey("Else")
        rtfNL()
        rtfIndent(idt_more2)
        rtfComment("'  This is the section of code you will modify for your particular expression")
        rtfNL()
        rtfIndent(idt_more2)
        rtfVar("Output")
        rtftext(" = ")
        rtfVar("Raster1")
        rtftext(" - ")
        rtfVar("Terrain")
        rtfNL()
        rtfIndent(idt_more)
        rtfKey("End If")
    End Sub

    Private Sub Help_Add()
        ' Each operator block writes its symbol as a title at 4 spaces. Because no line break
        ' follows, the one-space indent and sample continue on the same line, giving "    +" then
        ' " Output = Terrain  + Depth".
        Dim idt As Integer = 1
        Dim idt_more As Integer = idt + 3

        rtfNL()
        rtfIndent(idt)
        rtfAddTitle("Add, Subtract, Multiply, Divide")
        rtfNL()
        rtfNL()
        rtfIndent(idt_more)
        rtfAddTitle("+")

        rtfIndent(idt)
        rtfVar("Output")
        rtftext(" = ")
        rtfVar("Terrain ")
        ' makeBold True draws the operator in bold 8-point black, against the regular weight of
        ' the text around it.
        rtftext(" + ", True)
        rtfVar("Depth")
        rtfNL()
        rtfNL()
        rtfIndent(idt_more)
        rtfAddTitle("-")
        rtfIndent(idt)
        rtfVar("Depth")
        rtftext(" = ")
        rtfVar("WSE ")
        rtftext(" - ", True)
        rtfVar("Terrain")
        rtfNL()
        rtfNL()
        rtfIndent(idt_more)
        rtfAddTitle("*")
        rtfIndent(idt)
        rtfVar("FtToMeters")
        rtftext(" = ")
        rtfVar("Depth ")
        rtftext(" * ", True)
        ' A plain number goes through rtftext's defaults, which give black regular 8 point.
        rtftext("0.3048")
        rtfNL()
        rtfNL()
        rtfIndent(idt_more)
        rtfAddTitle("/")
        rtfIndent(idt)
        rtfVar("MetersToFt")
        rtftext(" = ")
        rtfVar("Depth ")
        rtftext(" / ", True)
        rtftext("0.3048")

    End Sub

    Private Sub Help_IfThenElse()
        ' Prose at a 1-space indent, then a script whose If, Else and End If sit at 1 space and
        ' whose bodies sit at 4.
        Dim idt As Integer = 1
        Dim idt_more As Integer = idt + 3

        rtfNL()
        rtfIndent(idt)
        rtfAddTitle("If ... Then ... Else")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtftext("This example demonstrates the use of If...Then...Else to set a an output")
        rtfNL()
        rtfIndent(idt)
        rtftext("raster that evaluates to 1 if Depths are greater than 2 ft and")
        rtfNL()
        rtfIndent(idt)
        rtftext("evaluates to 0 for all cells with Depth less than (or equal) to 2 ft")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtfKey("If ")
        rtfVar("Depth")
        rtftext(" > 2 ")
        rtfKey("Then")
        rtfNL()
        rtfIndent(idt_more)
        rtfVar("Output ")
        rtftext("= 1")
        rtfNL()
        rtfIndent(idt)
        rtfKey("Else ")
        rtfNL()
        rtfIndent(idt_more)
        rtfVar("Output ")
        rtftext("= 0")
        rtfNL()
        rtfIndent(idt)
        rtfKey("End If")

    End Sub

    Private Sub Help_Math()
        ' Each function gets a blue name line at 1 space and an example line at 4 spaces. The key
        ' text and the plain text alternate within each line.
        Dim idt As Integer = 1
        Dim idt_more As Integer = idt + 3

        rtfNL()
        rtfIndent(idt)
        rtfAddTitle("Math Functions")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtftext("Math Functions are built in functions and are accessed ")
        rtfNL()
        rtfIndent(idt)
        rtftext("using the keyword: ")
        rtfKey("Math")
        rtftext(" For instance, ")
        rtfKey("Math.Abs")
        rtfNL()
        rtfIndent(idt)
        rtftext("A list of some of the most commonly used are provided below.")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtfKey(".Abs")
        rtftext("   Returns the Absolute value of a number.")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Example: ")
        rtfKey("Math.Abs(")
        rtftext("-21")
        rtfKey(")")
        rtftext(" = 21.")
        rtfNL()

        rtfIndent(idt)
        rtfKey(".Max")
        rtftext("   Returns the larger of two numbers.")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Example: ")
        rtfKey("Math.Max(")
        rtftext("9,21")
        rtfKey(")")
        rtftext(" = 21.")
        rtfNL()

        rtfIndent(idt)
        rtfKey(".Min")
        rtftext("   Returns the smaller of two numbers.")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Example: ")
        rtfKey("Math.Min(")
        rtftext("9,21")
        rtfKey(")")
        rtftext(" = 9.")
        rtfNL()

        rtfIndent(idt)
        rtfKey(".Pow")
        rtftext("   Returns a specified number raised to the specified power.")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Example: ")
        rtfKey("Math.Pow(")
        rtftext("2,3")
        rtfKey(")")
        rtftext(" = 8.")
        rtfNL()

        rtfIndent(idt)
        rtfKey(".Ceiling")
        rtftext("  Returns the smallest integral value that's greater than or equal ")
        rtfNL()
        rtfIndent(idt)
        ' Eight spaces written as key text pad the continuation line under the description; the
        ' blue colour does not show on spaces.
        rtfKey("        ")
        rtftext("  to the specified decimal number.")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Example ")
        rtfKey("Math.Ceiling(")
        rtftext("5.09")
        rtfKey(")")
        rtftext(" = 6.")
        rtfNL()

        rtfIndent(idt)
        rtfKey(".Floor")
        rtftext("  Returns the largest integer that's less than or equal to the specified decimal number.")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Example: ")
        rtfKey("Math.Floor(")
        rtftext("5.09")
        rtfKey(")")
        rtftext(" = 5.")
        rtfNL()

        rtfIndent(idt)
        rtfKey(".Round")
        rtftext("  Rounds a value to the nearest integer.")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Example: ")
        rtfKey("Math.Round(")
        rtftext("5.09")
        rtfKey(")")
        rtftext(" = 5.")
        rtfNL()

        rtfIndent(idt)
        rtfKey(".Round")
        rtftext("  Rounds a value to the nearest integer with a specified number of digits.")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Example: ")
        rtfKey("Math.Round(")
        rtftext("5.09221, 2")
        rtfKey(")")
        rtftext(" = 5.09")
        rtfNL()

        rtfIndent(idt)
        rtfKey(".Truncate")
        rtftext("  Calculates the integral part of a specified decimal number.")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Example: ")
        rtfKey("Math.Truncate(")
        rtftext("5.9")
        rtfKey(")")
        rtftext(" = 5.")
        rtfNL()

        rtfIndent(idt)
        rtfKey(".Sqrt")
        rtftext("   Returns the square root of a specified number.")
        rtfNL()
        rtfIndent(idt_more)
        rtftext("Example: ")
        rtfKey("Math.Sqrt(")
        rtftext("4")
        rtfKey(")")
        rtftext(" = 2.")

    End Sub

    Private Sub Help_Logic()
        Dim idt As Integer = 1
        ' idt_morer and idt_more2 both come to 7 spaces (1 + 3 + 3), so the sample If lines and
        ' their bodies start at the same column.
        Dim idt_more As Integer = idt + 3 : Dim idt_morer As Integer = idt_more + 3
        Dim idt_more2 As Integer = idt_more + 3

        rtfNL()
        rtfIndent(idt)
        rtfAddTitle("Logical Operators")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtftext("Logical Operators compare expressions and return a True/False result.")
        rtfNL()
        rtfIndent(idt)
        rtftext("Logical Operators are commonly used in conjunction with If...Then...Else.")
        rtfNL()
        rtfIndent(idt)
        rtftext("Operators: And, Or, Not, Xor, AndAlso, and OrElse")
        rtfNL()
        rtfIndent(idt)
        rtftext("A description commonly used logical operators are provided below.")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtfKey("And ")
        rtftext("Performs the logical conjunction of two expressions.")
        rtfNL()
        rtfIndent(idt)
        ' Spaces passed through rtfKey pad the continuation lines so they line up after the
        ' operator name.
        rtfKey("    ")
        rtftext("If both expressions are True, then AND returns True.")
        rtfNL()
        rtfIndent(idt)
        rtfKey("    ")
        rtftext("If at least one expression is False, then AND returns False.")
        rtfNL()
        rtfIndent(idt_morer)
        rtftext("Example: ")
        rtfNL()
        rtfIndent(idt_morer)
        rtfKey("If ")
        rtfVar("Depth1")
        rtftext(" > 0 ")
        rtfKey(" And ")
        rtfVar("Depth2")
        rtftext(" > 0 ")
        rtfKey("Then ")
        rtfNL()
        rtfIndent(idt_more2)
        rtfComment("'  The cells are BOTH wet.")
        rtfNL()
        rtfIndent(idt_more2)
        rtfVar("Output ")
        rtftext("= 1")
        rtfNL()
        rtfIndent(idt_morer)
        rtfKey("Else ")
        rtfNL()
        rtfIndent(idt_more2)
        rtfComment("'  The cells are NOT BOTH wet.")
        rtfNL()
        rtfIndent(idt_more2)
        rtfVar("Output ")
        rtftext("= 0")
        rtfNL()
        rtfIndent(idt_morer)
        rtfKey("End If")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtfKey("Or ")
        rtftext("Performs the logical disjunction of two expressions.")
        rtfNL()
        rtfIndent(idt)
        rtfKey("   ")
        rtftext("If either expression (or both) is True, then OR returns True.")
        rtfNL()
        rtfIndent(idt)
        rtfKey("   ")
        rtftext("If neither expression is True, then OR returns False.")
        rtfNL()
        rtfIndent(idt_morer)
        rtftext("Example: ")
        rtfNL()
        rtfIndent(idt_morer)
        rtfKey("If ")
        rtfVar("Depth1")
        rtftext(" > 0 ")
        rtfKey(" Or ")
        rtfVar("Depth2")
        rtftext(" > 0 ")
        rtfKey("Then ")
        rtfNL()
        rtfIndent(idt_more2)
        rtfComment("'  One of the cells is wet.")
        rtfNL()
        rtfIndent(idt_more2)
        rtfVar("Output ")
        rtftext("= 1")
        rtfNL()
        rtfIndent(idt_morer)
        rtfKey("Else ")
        rtfNL()
        rtfIndent(idt_more2)
        rtfComment("'  Neither of the cells is wet.")
        rtfNL()
        rtfIndent(idt_more2)
        rtfVar("Output ")
        rtftext("= 0")
        rtfNL()
        rtfIndent(idt_morer)
        rtfKey("End If")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtfKey("Not ")
        rtftext("Performs the logical negation of an expression.")
        rtfNL()
        rtfIndent(idt)
        rtfKey("    ")
        rtftext("If the expression evaluates to True, then NOT returns False.")

        rtfNL()
        rtfIndent(idt)
        rtfKey("    ")
        rtftext("If the expression evaluates to False, then NOT returns True.")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtfKey("Xor ")
        rtftext("Performs the logical exclusion of two expressions.")
        rtfNL()
        rtfIndent(idt)
        rtfKey("    ")
        rtftext("If exactly one expression is True, then XOR returns True.")
        rtfNL()
        rtfIndent(idt)
        rtfKey("    ")
        rtftext("If both expressions are True (or both False), then XOR returns False.")


    End Sub

    Private Sub Help_CompareWSE()
        ' The sample script sits at 4 spaces with its bodies at 7; the prose above it is written
        ' entirely as green comment text.
        Dim idt As Integer = 1
        Dim idt_more As Integer = idt + 3
        Dim idt_more2 As Integer = idt_more + 3
        rtfNL()
        rtfIndent(idt)
        rtfAddTitle("Compare Water Surface Elevation")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtfComment("' This example demonstrates comparing water surface elevation results")
        rtfNL()
        rtfIndent(idt)
        rtfComment("' from 2 different plans using Depth information.")
        rtfNL()
        rtfIndent(idt)
        rtfComment("' Depth is computed using the compute WSEs and associated Terrain.")
        rtfNL()
        rtfNL()
        rtfIndent(idt_more)
        rtfComment("' ")
        rtfVar("depthPlan1")
        rtftext(" is the layer for Depths for Plan 1.")
        rtfNL()
        rtfIndent(idt_more)
        rtfComment("' ")
        rtfVar("depthPlan2")
        rtftext(" is the layer for Depths for Plan 2.")
        rtfNL()
        rtfNL()
        rtfIndent(idt_more)
        rtfKey("If ")
        rtfVar("depthPlan1")
        rtftext(" = ")
        ' AndAlso here gives NoData only when both plans are NoData. A cell wet in just one plan
        ' still goes on to the Else branch.
        rtfKey("NoData AndAlso ")
        rtfVar("depthPlan2")
        rtftext(" = ")
        rtfKey("NoData Then")
        rtfNL()
        rtfIndent(idt_more2)
        rtfComment("'  The grid cell is not wet for either plan")
        rtfNL()
        rtfIndent(idt_more2)
        rtfVar("Output")
        rtftext(" = ")
        rtfKey("NoData")
        rtfNL()
        rtfIndent(idt_more)
        rtfKey("Else")
        rtfNL()
        rtfIndent(idt_more2)
        rtfComment("'  Compare the Water Surface Elevations (via Depth)")
        rtfNL()
        rtfIndent(idt_more2)
        rtfComment("'  One plan may have a wet cell while the other does not.")
        rtfNL()
        rtfIndent(idt_more2)
        rtfKey("If ")
        rtfVar("depthPlan1")
        rtftext(" = ")
        ' The sample replaces NoData with 0 in each plan before subtracting. With plan 1 at 2.5
        ' and plan 2 at NoData, the output is 2.5 - 0 = 2.5.
        rtfKey("NoData Then ")
        rtfVar("depthPlan1")
        rtftext(" = 0")
        rtfNL()
        rtfIndent(idt_more2)
        rtfKey("If ")
        rtfVar("depthPlan2")
        rtftext(" = ")
        rtfKey("NoData Then ")
        rtfVar("depthPlan2")
        rtftext(" = 0")
        rtfNL()
        rtfIndent(idt_more2)
        rtfVar("Output")
        rtftext(" = ")
        rtfVar("depthPlan1")
        rtftext(" - ")
        rtfVar("depthPlan2")
        rtfNL()
        rtfIndent(idt_more)
        rtfKey("End If")

    End Sub

    Private Sub Help_Hazard()
        ' Four nested levels of 4, 7, 10 and 13 spaces follow the If, ElseIf and inner If blocks
        ' of the sample script.
        Dim idt As Integer = 1
        Dim idt_more As Integer = idt + 3
        Dim idt_more2 As Integer = idt_more + 3
        Dim idt_more3 As Integer = idt_more2 + 3
        Dim idt_more4 As Integer = idt_more3 + 3
        rtfNL()
        rtfIndent(idt)
        rtfAddTitle("Hazard Classification Example")
        rtfNL()
        rtfNL()
        rtfIndent(idt)
        rtfComment("' This is an example for computing the human hazard due to ")
        rtfNL()
        rtfIndent(idt)
        rtfComment("' water Depth And Velocity.  Criteria are in m and m/s")
        rtfNL()
        rtfIndent(idt)
        rtfComment("' Constants are used for readability to categorize the hazard.")
        rtfNL()
        rtfIndent(idt)
        rtfComment("'   Green  = Low Hazard")
        rtfNL()
        rtfIndent(idt)
        rtfComment("'   Yellow  = Moderate Hazard")
        rtfNL()
        rtfIndent(idt)
        rtfComment("'   Red  = Extreme Hazard")
        rtfNL()
        rtfNL()
        rtfIndent(idt_more)
        rtfComment("' ")
        rtfVar("d")
        rtftext(" Is the layer of water Depth.")
        rtfNL()
        rtfIndent(idt_more)
        rtfComment("' ")
        rtfVar("v")
        rtftext(" Is the layer of water Velocity.")
        rtfNL()
        rtfNL()
        rtfIndent(idt_more)
        rtfKey("Const")
        rtftext(" GREEN ")
        rtfKey("as Single")
        rtftext(" = 0")
        rtfNL()
        rtfIndent(idt_more)
        rtfKey("Const")
        rtftext(" YELLOW ")
        rtfKey("as Single")
        rtftext(" = 1")

        rtfNL()
        rtfIndent(idt_more)
        rtfKey("Const")
        rtftext(" RED ")
        rtfKey("as Single")
        rtftext(" = 2")
        rtfNL()
        rtfNL()
        rtfIndent(idt_more)
        rtfKey("If ")
        rtfVar("d")
        rtftext(" = ")
        rtfKey("NoData OrElse ")
        rtfVar("v")
        rtftext(" = ")
        rtfKey("NoData Then")
        rtfNL()
        rtfIndent(idt_more2)
        rtfVar("Output")
        rtftext(" = ")
        rtfKey("NoData")
        rtfNL()
        rtfIndent(idt_more)
        rtfKey("Else")
        rtfNL()
        rtfIndent(idt_more2)
        rtfComment("'  Conversion to metric (assuming RAS run is in ft units)")
        rtfNL()
        rtfIndent(idt_more2)
        rtfVar("d")
        rtftext(" = ")
        rtfVar("d")
        rtftext(" * 0.3048 ")
        rtfNL()
        rtfIndent(idt_more2)
        rtfVar("v")
        rtftext(" = ")
        rtfVar("v")
        rtftext(" * 0.3048 ")
        rtfNL()
        rtfIndent(idt_more2)
        ' Green passed through rtftext gives the same look as rtfComment: green, regular, 8 point.
        rtftext("'  Evaluation of early exits for bounds", textColor:=Color.Green)

        rtfNL()
        rtfIndent(idt_more2)
        ' Trace of the sample: d = 3 and v = 4 become 0.9144 and 1.2192 after the 0.3048 factor.
        ' That passes none of the four bounds, and d * v of about 1.115 is at most 1.2, giving
        ' YELLOW.
        rtfKey("If ")
        rtfVar("d")
        rtftext(" > 1.2")
        rtfKey(" Then")
        rtfNL()
        rtfIndent(idt_more3)
        rtfComment("'  Extreme Hazard upper Depth bound")
        rtfNL()
        rtfIndent(idt_more3)
        rtfVar("Output ")
        rtftext(" = RED")
        rtfNL()
        rtfIndent(idt_more2)
        rtfKey("ElseIf ")
        rtfVar("v")
        rtftext(" > 3.0")
        rtfKey(" Then")
        rtfNL()
        rtfIndent(idt_more3)
        rtfComment("'  Extreme Hazard upper Velocity bound")
        rtfNL()
        rtfIndent(idt_more3)
        rtfVar("Output ")
        rtftext(" = RED")
        rtfNL()
        rtfIndent(idt_more2)
        rtfKey("ElseIf ")
        rtfVar("d")
        rtftext(" < 0.2")
        rtfKey(" Then")
        rtfNL()
        rtfIndent(idt_more3)
        rtftext("'  Safe/lower bound", textColor:=Color.Green)
        rtfNL()
        rtfIndent(idt_more3)
        rtfVar("Output ")
        rtftext(" = GREEN")
        rtfNL()
        rtfIndent(idt_more2)
        rtfKey("ElseIf ")
        rtfVar("v")
        rtftext(" < 0.5")
        rtfKey(" Then")
        rtfNL()
        rtfIndent(idt_more3)
        rtftext("'  Safe/lower bound", textColor:=Color.Green)
        rtfNL()
        rtfIndent(idt_more3)
        rtfVar("Output ")
        rtftext(" = ")
        rtftext("GREEN")
        rtfNL()
        rtfIndent(idt_more2)
        rtfKey("Else ")
        rtfNL()
        rtfIndent(idt_more3)
        rtfComment("'  Evaluate potential hazard")
        rtfNL()
        rtfIndent(idt_more3)
        ' Reached only when d is between 0.2 and 1.2 and v is between 0.5 and 3.0. The product d *
        ' v then picks GREEN up to 0.6, YELLOW up to 1.2, and RED above.
        rtfKey("If ")
        rtfVar("d * v")
        rtftext(" <= 0.6")
        rtfKey(" Then")
        rtfNL()
        rtfIndent(idt_more4)
        rtfVar("Output ")
        rtftext(" = GREEN")
        rtfNL()
        rtfIndent(idt_more3)
        rtfKey("ElseIf ")
        rtfVar("d * v")
        rtftext(" <= 1.2")
        rtfKey(" Then")
        rtfNL()
        rtfIndent(idt_more4)
        rtfVar("Output ")
        rtftext(" = YELLOW")
        rtfNL()
        rtfIndent(idt_more3)
        rtfKey("Else ")
        rtfNL()
        rtfIndent(idt_more4)
        rtfVar("Output ")
        rtftext(" = RED")
        rtfNL()
        rtfIndent(idt_more3)
        rtfKey("End If")
        rtfNL()
        rtfIndent(idt_more2)
        rtfKey("End If")
        rtfNL()
        rtfIndent(idt_more)
        rtfKey("End If")
    End Sub

    Private Sub Help_DeltaWSE()
        ' Uses literal indents of 3, 6 and 9 spaces instead of local variables, so this topic
        ' starts further right than the others.
        rtfNL()
        rtfIndent(3)
        rtfAddTitle("Change in Water Surface Elevation Example")
        rtfNL()
        rtfNL()
        rtfIndent(3)
        rtfComment("' This is an example for computing the change in water surface elevation")
        rtfNL()
        rtfIndent(3)
        rtfComment("' from a given profile.")
        rtfNL()
        rtfIndent(3)
        rtfComment("' This example uses the idea of a Static profile in the evaluation")
        rtfNL()
        rtfNL()
        rtfIndent(6)
        rtfComment("' ")
        rtfVar("wse")
        rtftext(" Is the time variable water surface. It varies with the animation toolbar.")
        rtfNL()
        rtfIndent(6)
        rtfComment("' ")
        rtfVar("wseStatic")
        rtftext(" Is the static water surface.  It is locked to Profile 1.")
        rtfNL()
        rtfIndent(6)
        rtfComment("' ")
        rtfVar("Terrain")
        rtftext(" Is the Terrain layer for the ground surface elevations.")
        rtfNL()
        rtfNL()
        rtfIndent(6)
        rtfKey("If ")
        rtfVar("wse")
        rtftext(" = ")
        rtfKey("NoData ")
        rtfKey("Then")
        rtfNL()
        rtfIndent(9)
        rtfVar("Output")
        rtftext(" = ")
        rtfKey("NoData")
        rtfNL()
        rtfIndent(6)
        rtfKey("Else")
        rtfNL()
        rtfIndent(9)
        rtfComment("'  Compute the WSE Delta")
        rtfNL()
        rtfIndent(9)
        rtfComment("'  If the Static Profile is NoData, set it to the Terrain")
        rtfNL()
        rtfIndent(9)
        ' In the sample, where the static profile is dry the terrain stands in for it. With wse at
        ' 105 and Terrain at 100, the output is 5.
        rtfKey("If ")
        rtfVar("wseStatic")
        rtftext(" = ")
        rtfKey("NoData ")
        rtfKey("Then ")
        rtfVar("wseStatic")
        rtftext(" = ")
        rtfVar("Terrain")
        rtfNL()
        rtfIndent(9)
        rtfVar("Output")
        rtftext(" = ")
        rtfVar("wse")
        rtftext(" - ")
        rtfVar("wseStatic")
        rtfNL()
        rtfIndent(6)
        rtfKey("End If ")
    End Sub

#Region "Formatting"

    ''' <summary>
    ''' Takes the start position before appending, so Select covers only the new text and the colour
    ''' and font apply to that span alone. Every colour helper below follows this same pattern.
    ''' </summary>
    Private Sub rtftext(msg As String, Optional makeBold As Boolean = False,
                        Optional textColor As Nullable(Of Color) = Nothing)
        Dim startPos As Integer = Me.rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(startPos, msg.Length)

        ' With no colour given, the text is black.
        If textColor Is Nothing Then textColor = Color.Black
        rtfHelp.SelectionColor = textColor

        If makeBold Then
            ' Keeps only the font name of the box and fixes the size at 8 points, so sample text
            ' has one size whatever the designer font is.
            rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 8, FontStyle.Bold)
        Else
            rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 8, FontStyle.Regular)
        End If

    End Sub

    ''' <summary>
    ''' Same as the overload above but never bold, so a caller can pass a colour without a makeBold
    ''' argument.
    ''' </summary>
    Private Sub rtftext(msg As String, textColor As Nullable(Of Color))
        Dim startPos As Integer = Me.rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(startPos, msg.Length)

        If textColor Is Nothing Then textColor = Color.Black
        rtfHelp.SelectionColor = textColor

        rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 8, FontStyle.Regular)

    End Sub

    ''' <summary>
    ''' Layer variables are written in magenta at regular 8 point.
    ''' </summary>
    Private Sub rtfVar(msg As String)
        Dim startPos As Integer = Me.rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(startPos, msg.Length)
        rtfHelp.SelectionColor = Color.Magenta
        rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 8, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Script comments are written in green at regular 8 point.
    ''' </summary>
    Private Sub rtfComment(msg As String)
        Dim startPos As Integer = Me.rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(startPos, msg.Length)
        rtfHelp.SelectionColor = Color.Green
        rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 8, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Keywords are written in blue at regular 8 point. Writers also pass plain spaces through this
    ''' helper for padding.
    ''' </summary>
    Private Sub rtfKey(msg As String)
        Dim startPos As Integer = Me.rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(startPos, msg.Length)
        rtfHelp.SelectionColor = Color.Blue
        rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 8, FontStyle.Regular)
    End Sub


    ''' <summary>
    ''' Titles are black, bold, and 2 points larger than body text.
    ''' </summary>
    Private Sub rtfAddTitle(ByVal msg As String)
        Dim startPos As Integer = Me.rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(startPos, msg.Length)
        rtfHelp.SelectionColor = Color.Black
        rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 10, FontStyle.Bold)
    End Sub

    ''' <summary>
    ''' Appends a line break with no formatting step; writers call it twice in a row to leave a
    ''' blank line.
    ''' </summary>
    Private Sub rtfNL()
        rtfHelp.AppendText(vbNewLine)
    End Sub

    Private Sub rtfTab()
        ' Three spaces per tab, so rtfIndent3 appends 9 spaces and rtfIndent6 appends 18.
        Dim TAB_SPACING As String = "   "
        rtfHelp.AppendText(TAB_SPACING)
    End Sub

    Private Sub rtfIndent3()
        For i = 1 To 3
            rtfTab()
        Next
    End Sub

    Private Sub rtfIndent6()
        For i = 1 To 6
            rtfTab()
        Next
    End Sub

    ''' <summary>
    ''' Appends num single spaces. Zero or a negative num appends nothing, because the For loop does
    ''' not run.
    ''' </summary>
    Private Sub rtfIndent(ByVal num As Integer)
        For i = 1 To num
            rtfSpace()
        Next
    End Sub

    Private Sub rtfSpace()
        Dim TAB_SPACING As String = " "
        rtfHelp.AppendText(TAB_SPACING)
    End Sub

    Private Sub rtfImage()
    End Sub

#End Region

    ''' <summary>
    ''' Overview and NoData are given 0 and 1 explicitly, and the rest count on from there, so Add
    ''' is 2 and DeltaWSE is 9. ButtonToOption and ShowOption are where the values are mapped and
    ''' read.
    ''' </summary>
    Public Enum OptionCategory
        Overview = 0
        NoData = 1
        Add
        IfThenElse
        MathFunctions
        Logic
        SaveLoad
        CompareWSE
        Hazard
        DeltaWSE
    End Enum


End Class
