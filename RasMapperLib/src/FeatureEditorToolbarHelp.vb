''' <summary>
''' Shows formatted help text for the buttons of a feature-editing toolbar in the rich-text box
''' rtfHelp. The current topic lives in _help, and the checked toolbar button is kept in step with
''' it. The constructor and TSB_Click both follow the same path: set _help, call CheckTopicButton to
''' leave only that topic's button checked, then call ShowTopic. ShowTopic clears rtfHelp and hands
''' off to one Help* builder. Each builder writes its text through the rtf* helpers, which always
''' append at the end of the box and then style the span just added. Because of that, the order of
''' the helper calls is the order of the output.
''' </summary>
Public Class FeatureEditorToolbarHelp

    ''' <summary>
    ''' Each member needs a case in CheckTopicButton and ShowTopic and a button that maps to it in
    ''' GetButtonTopic.
    ''' </summary>
    Public Enum HelpTopic
        ''' <summary>
        ''' Members take the values 0 to 6 in the order listed. AddNew is 0, which is also what an
        ''' unassigned HelpTopic field holds. Reordering the members does not change behaviour,
        ''' because every lookup matches by name.
        ''' </summary>
        AddNew
        Edit
        Undo
        Redo
        Plot
        Tools
        Compute
    End Enum

    ''' <summary>
    ''' This is the topic ShowTopic renders. It is kept in step with the checked button through
    ''' CheckTopicButton.
    ''' </summary>
    Dim _help As HelpTopic
    ''' <summary>
    ''' Set once by the constructor. It is Nothing when the caller passes no owner.
    ''' </summary>
    Dim _ownerForm As Form

    ''' <summary>
    ''' Both arguments are optional, so New() opens on the AddNew topic. A value outside the enum,
    ''' such as CType(99, HelpTopic), matches no case in CheckTopicButton or ShowTopic. The result
    ''' is that no button is checked and rtfHelp holds only the two blank lines that ShowTopic
    ''' always writes.
    ''' </summary>
    Public Sub New(Optional ownerForm As Form = Nothing, Optional helpTopic As HelpTopic = HelpTopic.AddNew)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _ownerForm = ownerForm
        ' This must be set before ShowTopic runs, because ShowTopic reads the field rather than
        ' taking a parameter.
        _help = helpTopic
        ' InitializeComponent must run before this. CheckTopicButton and ShowTopic use the buttons and
        ' rtfHelp that it creates.
        CheckTopicButton(helpTopic)
        ShowTopic()
    End Sub

    ''' <summary>
    ''' Empty. All setup, including the first render, is done in the constructor, which finishes
    ''' before Load can be raised.
    ''' </summary>
    Private Sub FeatureEditorToolbarHelp_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' One handler serves all seven toolbar buttons, and sender is whichever one was clicked.
    ''' DirectCast throws InvalidCastException if any other control is ever added to this Handles
    ''' list.
    ''' </summary>
    Private Sub TSB_Click(sender As Object, e As EventArgs) Handles tsbAddNew.Click, tsbEdit.Click, tsbUndo.Click, tsbRedo.Click, tsbPlot.Click, tsbTools.Click, tsbRASCompute.Click
        Dim b As ToolStripButton = DirectCast(sender, ToolStripButton)
        ' The field is updated before ShowTopic because ShowTopic renders whatever _help holds at
        ' that moment.
        _help = GetButtonTopic(b)
        ' tsbAddNew and tsbEdit have CheckOnClick, so they toggle themselves before Click is
        ' raised, and clicking the one already checked would uncheck it. CheckTopicButton checks it again
        ' after clearing the others.
        CheckTopicButton(_help)
        ShowTopic()
    End Sub

    ''' <summary>
    ''' Only ToolStripButton items are touched. Any other item type in toolStripHelp, such as a
    ''' separator or label, is skipped by the TypeOf test.
    ''' </summary>
    Private Sub UnCheckAll()
        For Each i As ToolStripItem In toolStripHelp.Items
            If TypeOf (i) Is ToolStripButton Then
                Dim tsb As ToolStripButton = CType(i, ToolStripButton)
                tsb.Checked = False
                ' This clears the designer-set Tag on every button. After the constructor's first
                ' CheckTopicButton, no button still holds its Tag text, so buttons have to be identified by
                ' reference, as GetButtonTopic does.
                tsb.Tag = ""
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clearing every button first and then setting one means that at most one button is checked
    ''' afterwards. Clicking Undo while AddNew is checked therefore leaves only tsbUndo checked.
    ''' </summary>
    Private Sub CheckTopicButton(topic As HelpTopic)
        UnCheckAll()
        Select Case topic
            Case HelpTopic.AddNew
                tsbAddNew.Checked = True
            Case HelpTopic.Edit
                tsbEdit.Checked = True
            Case HelpTopic.Undo
                tsbUndo.Checked = True
            Case HelpTopic.Redo
                tsbRedo.Checked = True
            Case HelpTopic.Plot
                tsbPlot.Checked = True
            Case HelpTopic.Tools
                tsbTools.Checked = True
            Case HelpTopic.Compute
                tsbRASCompute.Checked = True
        End Select
    End Sub

    ''' <summary>
    ''' Buttons are matched with Is, which compares object references. Changing a button's Text, Tag
    ''' or order on the toolbar does not affect the result.
    ''' </summary>
    Private Function GetButtonTopic(b As ToolStripButton) As HelpTopic
        If b Is tsbAddNew Then
            Return HelpTopic.AddNew
        ElseIf b Is tsbEdit Then
            Return HelpTopic.Edit
        ElseIf b Is tsbUndo Then
            Return HelpTopic.Undo
        ElseIf b Is tsbRedo Then
            Return HelpTopic.Redo
        ElseIf b Is tsbPlot Then
            Return HelpTopic.Plot
        ElseIf b Is tsbTools Then
            Return HelpTopic.Tools
        ElseIf b Is tsbRASCompute Then
            Return HelpTopic.Compute
        Else
            ' A button wired to TSB_Click without a branch here throws when clicked. A new button
            ' needs a branch here, a HelpTopic member, and cases in CheckTopicButton and ShowTopic.
            Throw New NotImplementedException
        End If
    End Function


    ''' <summary>
    ''' Each call rebuilds the whole text, so switching topics replaces the old help instead of
    ''' adding to it. The first rtfNL leaves a blank line above the title, and the last rtfNL ends
    ''' the final line, which every builder leaves open.
    ''' </summary>
    Private Sub ShowTopic()
        ' Clear removes both the text and its formatting, so no colour or bold from the previous
        ' topic carries into the new one.
        rtfHelp.Clear()
        rtfNL()
        Select Case _help
            Case HelpTopic.AddNew
                HelpAddNew()
            Case HelpTopic.Edit
                HelpEdit()
            Case HelpTopic.Undo
                HelpUndo()
            Case HelpTopic.Redo
                HelpRedo()
            Case HelpTopic.Plot
                HelpPlot()
            Case HelpTopic.Tools
                HelpTools()
            Case HelpTopic.Compute
                HelpComputes()
        End Select
        rtfNL()
        ' Each rtfAddText leaves its own span selected. Setting HideSelection to True keeps that
        ' last span from showing as highlighted while the box does not have focus.
        rtfHelp.HideSelection = True
    End Sub


  
    ''' <summary>
    ''' Each help line follows one pattern: rtfTab for indent, a bold label through rtfAddText(…,
    ''' True), plain text, then rtfNL. Two rtfNL calls in a row separate groups with a blank line.
    ''' The builder ends without a newline because ShowTopic adds one.
    ''' </summary>
    Public Sub HelpAddNew()

        rtfAddTitle("Add New Feature Tool")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("The Add New Feature Tool allows you to create a new feature for the Selected Layer.")
        rtfNL()
        rtfTab()
        rtfAddText("The Name of the Selected Layer is drawn with the ")
        ' Passing SharedData.SelectedColor draws these words in that colour and in bold. The next
        ' call goes back to black because rtfAddText turns a missing colour into Color.Black.
        rtfAddText("selection color", True, SharedData.SelectedColor)
        rtfAddText(".")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Add New Feature: ", True)
        rtfAddText("Left-Click to Add a new point to a feature.")
        rtfNL()
        rtfTab()
        rtfAddText("Finish Feature: ", True)
        rtfAddText("Double-Click to finish editing the feature.")
        rtfNL()
        rtfTab()
        rtfAddText("Finish Feature: ", True)
        ' The key name is a separate bold call, so one line mixes bold and regular runs: "Finish
        ' Feature: " in bold, "Esc" in bold, then the rest in regular.
        rtfAddText("Esc", True)
        rtfAddText(" to finish editing the feature.")
        rtfNL()
        rtfNL()

        rtfTab()
        rtfAddText("Undo: ", True)
        rtfAddText("Use ")
        rtfAddText("Ctrl+Z", True)
        rtfAddText(" to Undo.")
        rtfNL()
        rtfTab()
        rtfAddText("Redo: ", True)
        rtfAddText("Use ")
        rtfAddText("Ctrl+Y", True)
        rtfAddText(" to Redo.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Recenter Map View: ", True)
        rtfAddText("Right-Click to recenter the Map View on the cursor.")
        rtfNL()
        rtfTab()
        rtfAddText("Zoom to Layer: ", True)
        rtfAddText("Use ")
        rtfAddText("Ctrl+G", True)
        rtfAddText(" to Zoom to the Selected Layer's extents.")
        rtfNL()
        rtfTab()
        rtfAddText("Pan: ", True)
        rtfAddText("Hold the Shift key to Pan.")
        rtfNL()
        rtfTab()
        rtfAddText("Pan: ", True)
        rtfAddText("Use the Middle Mouse button to Pan.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Switch Editing Mode: ", True)
        rtfAddText("Use the ")
        rtfAddText("Tab", True)
        rtfAddText(" key to switch to Edit a Feature.")
        rtfNL()
        rtfTab()
        rtfAddText("Append to Line: ", True)
        rtfAddText("Open the feature for editing using the Edit Tool.")
        rtfNL()
        rtfTab()
        ' rtfTab followed by rtfIndent(8) gives 9 tabs of 3 spaces each, 27 spaces in all. This
        ' lines the continuation text up under the "Append to Line" entry above.
        rtfIndent(8)
        rtfAddText("Click on the Add New feature tool or press the Tab key. ")
        rtfNL()
        rtfTab()
        rtfIndent(8)
        rtfAddText("Continue editing/adding vertices from the end of the line. ")
    End Sub

    ''' <summary>
    ''' Uses the same layout as HelpAddNew. The Tab-key line points the other way, to Add New, and
    ''' the "Active" line and vertices are drawn in SharedData.ActionColor, while "Selected" items
    ''' use SharedData.SelectedColor.
    ''' </summary>
    Public Sub HelpEdit()

        rtfAddTitle("Edit Feature Tool")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("The Edit Feature Tool allows modify existing features for the Selected Layer.")
        rtfNL()
        rtfTab()
        rtfAddText("You can Select, Move, and Delete Features.")
        rtfNL()
        rtfTab()
        rtfAddText("To Edit vertices on a feature, Double-Click the feature to open it for editing.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Select Features: ", True)
        rtfAddText("Left-Click and Drag to ")
        rtfAddText("Select", True, SharedData.SelectedColor)
        rtfAddText(" a features.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Start Editing a Feature: ", True)
        rtfAddText("Double-Click to Start Editing the ")
        rtfAddText("Selected", True, SharedData.SelectedColor)
        rtfAddText(" feature.")
        rtfNL()
        rtfTab()
        rtfAddText("Stop Editing a Feature: ", True)
        rtfAddText("Double-Click to Stop Editing the ")
        rtfAddText("Selected", True, SharedData.SelectedColor)
        rtfAddText(" feature.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Insert: ", True)
        rtfAddText("Click Near the ")
        ' ActionColor is used here and SelectedColor elsewhere, so the help text shows the two
        ' colours side by side for the two kinds of highlight.
        rtfAddText("Active", True, SharedData.ActionColor)
        rtfAddText(" line to insert a point.")
        rtfNL()
        rtfTab()
        rtfAddText("Move: ", True)
        rtfAddText("Click On the ")
        rtfAddText("Active", True, SharedData.ActionColor)
        rtfAddText(" vertice(s) and drag to move.")
        rtfNL()
        rtfTab()
        rtfAddText("Delete: ", True)
        rtfAddText("Press the Delete key to delete the ")
        rtfAddText("Selected", True, SharedData.SelectedColor)
        rtfAddText(" feature(s)/vertices.")
        rtfNL()
        rtfTab()
        rtfAddText("Undo: ", True)
        rtfAddText("Use ")
        rtfAddText("Ctrl+Z", True)
        rtfAddText(" to Undo.")
        rtfNL()
        rtfTab()
        rtfAddText("Redo: ", True)
        rtfAddText("Use ")
        rtfAddText("Ctrl+Y", True)
        rtfAddText(" to Redo.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Recenter Map View: ", True)
        rtfAddText("Right-Click to recenter the Map View on the cursor.")
        rtfNL()
        rtfTab()
        rtfAddText("Zoom to Layer: ", True)
        rtfAddText("Use ")
        rtfAddText("Ctrl+G", True)
        rtfAddText(" to Zoom to the Selected Layer's extents.")
        rtfNL()
        rtfTab()
        rtfAddText("Pan: ", True)
        rtfAddText("Hold the ")
        rtfAddText("Shift", True)
        rtfAddText(" key to Pan.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Switch Editing Mode: ", True)
        rtfAddText("Use the ")
        rtfAddText("Tab", True)
        rtfAddText(" key to switch to Add New Features.")
        rtfNL()
        rtfTab()
        rtfAddText("Append to Line: ", True)
        rtfAddText("Open the feature for editing using the Edit Tool.")
        rtfNL()
        rtfTab()
        rtfIndent(8)
        rtfAddText("Click on the Add New feature tool or press the Tab key. ")
        rtfNL()
        rtfTab()
        rtfIndent(8)
        rtfAddText("Continue editing/adding vertices from the end of the line. ")
    End Sub

    ''' <summary>
    ''' Short topic: a title, one sentence and the shortcut line. Like the other builders, it stops
    ''' without a newline.
    ''' </summary>
    Public Sub HelpUndo()

        rtfAddTitle("Undo Edit")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("This button Undos the last edit.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Undo: ", True)
        rtfAddText("Use ")
        rtfAddText("Ctrl+Z", True)
        rtfAddText(" to Undo.")

    End Sub

    ''' <summary>
    ''' Same shape as HelpUndo, with Ctrl+Y in place of Ctrl+Z.
    ''' </summary>
    Public Sub HelpRedo()

        rtfAddTitle("Redo Edit")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("This button Redos the last Undo.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Redo: ", True)
        rtfAddText("Use ")
        rtfAddText("Ctrl+Y", True)
        rtfAddText(" to Redo.")

    End Sub

    ''' <summary>
    ''' Plain text only: no bold labels or coloured words after the title.
    ''' </summary>
    Public Sub HelpPlot()

        rtfAddTitle("Profile Plot Tool")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("This button Plots the Terrain Profile under the line.")
        rtfNL()
        rtfTab()
        rtfAddText("The Plot will automatically update as you move points or add additional points.")

    End Sub

    ''' <summary>
    ''' Continuation lines start with rtfIndent6, which is 18 spaces, deeper than the 3-space rtfTab
    ''' used for the entries they belong to.
    ''' </summary>
    Public Sub HelpTools()

        rtfAddTitle("Tools Menu")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("The Tools Menu provides functionality and geoprocessing options that work on the ")
        rtfAddText("Selected", True, SharedData.SelectedColor)
        rtfNL()
        ' The sentence is split across an rtfNL here. The second half starts after 18 spaces and
        ' with a leading space in its own text.
        rtfIndent6()
        rtfAddText(" Features of the Edit Layer.")
        rtfNL()
        rtfTab()
        rtfAddText("The Tools are dependent on the type of feature (Point, Line, and Polygon) layer.")
        rtfNL()
        rtfTab()
        rtfAddText("Undo/Redo are available for these tools.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Copy Feature: ", True)
        rtfAddText("Copies the Selected features from the Edit to the Clipboard.")
        rtfNL()
        rtfTab()
        rtfAddText("Paste Feature: ", True)
        rtfAddText("Pastes features from the Clipboard to the Edit Layer.")
        rtfNL()
        rtfTab()
        rtfAddText("Delete Feature: ", True)
        rtfAddText("Deletes the selected features from the Edit layer.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Reverse Feature: ", True)
        rtfAddText("Reverses the direction of the points on the selected features.")
        rtfNL()
        rtfIndent6()
        rtfAddText("(Currently, only supports Line features.)")
        rtfNL()
        rtfTab()
        rtfAddText("Merge Feature: ", True)
        rtfAddText("Merges selected features into 1 feature.")
        rtfNL()
        rtfIndent6()
        rtfAddText("Lines - Merge will combine all selected features into one line.")
        rtfNL()
        rtfIndent6()
        rtfAddText("Polygons - Merge will combine 2 selected polygons into 1 polygon.")
        rtfNL()
        ' rtfIndent6 plus two rtfTab calls makes 8 tabs, or 24 spaces. This nests the polygon note
        ' one level below the Merge sub-lines, which sit at 18.
        rtfIndent6()
        rtfTab()
        rtfTab()
        rtfAddText("(The 2 polygons must be overlapping.)")
        rtfNL()
        rtfTab()
        rtfAddText("Clip - Preserve: ", True)
        rtfAddText("Uses the selected features to clip all other features.")
        rtfNL()
        rtfIndent6()
        rtfAddText("The selected feature maintains shape.")
        rtfNL()
        rtfIndent6()
        rtfAddText("(Clip only supported for intersecting polygons.)")
        rtfNL()
        rtfTab()
        rtfAddText("Clip - Discard: ", True)
        rtfAddText("The selected feature is clipped by neighboring features.")
        rtfNL()
        rtfIndent6()
        rtfAddText("The overlapping area of the clip feature is discarded.")
        rtfNL()
        rtfIndent6()
        rtfAddText("(Clip only supported for intersecting polygons.)")
        rtfNL()
        rtfTab()
        rtfAddText("Buffer Polygon: ", True)
        rtfAddText("The selected polygon grows/shrinks by the buffer value.")
        rtfNL()
        rtfIndent6()
        rtfAddText("A negative value is used to shrink the polygon.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Filter Feature: ", True)
        rtfAddText("The selected features are filtered. Line and Polygon features are supported.")
        rtfNL()
        rtfTab()
        rtfAddText("View/Edit Points: ", True)
        rtfAddText("The points for the selected feature are available for editing.")
        rtfNL()
        rtfIndent6()
        rtfAddText("(Undo is not supported).")

    End Sub

    ''' <summary>
    ''' Uses three indent levels: headings at rtfTab (3 spaces), commands at rtfIndent3 (9 spaces),
    ''' and wrapped continuations at rtfIndent6 (18 spaces). Headings like "Rivers: " are followed
    ''' straight by rtfNL, so their items start on the next line.
    ''' </summary>
    Public Sub HelpComputes()

        rtfAddTitle("RAS Options")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Options are available for each RAS Layer to compute Properties while in Edit mode.")
        rtfNL()
        rtfTab()
        rtfAddText("The options are accessed through RIGHT-CLICK on the LAYER in the Layer List or the Selected FEATURE.")
        rtfNL()
        rtfTab()
        rtfAddText("If the LAYER is selected, the Option chosen will evaluate ALL of the features in the Layer (the Selection is ignored).")
        rtfNL()
        rtfTab()
        rtfAddText("If used by RIGHT-CLICK on a SELECTED FEATURE, the option works on the Selection.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Undo/Redo are NOT available for these tools.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Rivers: ", True)
        rtfNL()
        rtfIndent3()
        rtfAddText("Rename River/Reach: ", True)
        rtfAddText("Renames the selected River Reach.")
        rtfNL()
        rtfIndent3()
        rtfAddText("River Station Units Setup: ", True)
        rtfAddText("Set the units to compute the XS River Stations (ft/mi/m/km).")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Cross Sections: ", True)
        rtfAddText("Options available from the 'Compute' menu:")
        rtfNL()
        rtfIndent3()
        rtfAddText("River Stations: ", True)
        rtfAddText("Computes the XS River Station based on the location along the River Layer.")
        rtfNL()
        rtfIndent6()
        rtfAddText("River Station is based uses Units and Precision specified in the Edit Layers settings.")
        rtfNL()
        rtfIndent3()
        rtfAddText("Bank Stations: ", True)
        rtfAddText("Computes Left and Right bank stations for each XS based on the Bank Lines Layer.")
        rtfNL()
        rtfIndent3()
        rtfAddText("Reach Lengths: ", True)
        rtfAddText("Computes Left, Channel, Right Reach Lengths between cross sections.")
        rtfNL()
        rtfIndent6()
        rtfAddText("The River Layer is used for the Channel Lengths.")
        rtfNL()
        rtfIndent6()
        rtfAddText("If Flow Path lines are Not specified, the River Layer is used for the Left/Right lengths.")
        rtfNL()
        rtfIndent3()
        rtfAddText("Elevation Profiles from Terrain: ", True)
        rtfAddText("Elevation information for each XS is computed from the Terrain.")
        rtfNL()
        rtfTab()
        rtfAddText("Bank Lines: ", True)
        rtfNL()
        rtfIndent3()
        rtfAddText("Generate Bank Lines from Bank Stations: ", True)
        rtfAddText("Computes Bank Lines from the position of the ")
        rtfNL()
        rtfIndent6()
        rtfAddText("Bank Stations on the XS Layer based on the shape of the River Layer.")
        rtfNL()
        rtfIndent3()
        rtfAddText("Pull Bank Lines to Bank Stations: ", True)
        rtfAddText("Moves the Bank Lines to intersect the Bank Stations on the XS Layer.")
        rtfNL()
        rtfTab()
        rtfAddText("Edge Lines: ", True)
        rtfNL()
        rtfIndent3()
        rtfAddText("Compute Edge Lines: ", True)
        rtfAddText("Computes Edge Lines which connect the ends of each ")
        rtfNL()
        rtfIndent6()
        rtfAddText("cross section based on the shape of the river centerline.")
        rtfNL()
        rtfNL()
        rtfIndent3()
        rtfAddText("Compute XS Interpolation Surface: ", True)
        rtfAddText("Computes an interpolation surface from XS to XS.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Storage Areas: ", True)
        rtfNL()
        rtfIndent3()
        rtfAddText("Extract Elevation-Volume Curve: ", True)
        rtfAddText("Compute the Elevation-Volume relationship for the Storage Area.")
        rtfNL()
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("2D Flow Areas: ", True)
        rtfNL()
        rtfIndent3()
        rtfAddText("Enforce Breaklines: ", True)
        rtfAddText("Enforce the Breaklines on the corresponding mesh.")
        rtfNL()
        rtfIndent3()
        rtfAddText("Recompute Mesh: ", True)
        rtfAddText("Recompute the selected mesh using all points, breakline, and refinement regions.")
        rtfNL()
        rtfNL()
        rtfTab()
        rtfAddText("Validate Geometry: ", True)
        rtfAddText("Available on the Geometry Group.  Evaluates the RAS Layers for possible errors.")

    End Sub


#Region "Functions"

    ''' <summary>
    ''' Records TextLength before appending, so Select(start, msg.Length) covers exactly the new
    ''' text and the style settings change nothing written earlier. For example, with 40 characters
    ''' already present, appending "Undo: " selects positions 40 to 45. Body text is always 8 pt in
    ''' the control's own font family, and a new Font is created on every call.
    ''' </summary>
    Private Sub rtfAddText(ByVal msg As String, Optional ByVal makeBold As Boolean = False, Optional ByVal textColor As Nullable(Of Color) = Nothing)
        Dim start As Integer = rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(start, msg.Length)
        ' For a Nullable(Of Color), Is Nothing is True when no value was passed. Plain text
        ' therefore comes out black rather than keeping whatever colour was last selected.
        If textColor Is Nothing Then
            textColor = Color.Black
        End If

        ' The value is known to be present at this point, so CType unwraps it without failing.
        rtfHelp.SelectionColor = CType(textColor, Color)
        If makeBold Then
            ' Bold is given for each span. Omitting makeBold always gives Regular, even right
            ' after a bold call.
            rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 8, FontStyle.Bold)
        Else
            rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 8, FontStyle.Regular)
        End If


    End Sub

    ''' <summary>
    ''' Uses the same append-then-style steps as rtfAddText, but with a fixed 10 pt bold black. This
    ''' makes titles larger than the 8 pt body text.
    ''' </summary>
    Private Sub rtfAddTitle(ByVal msg As String)
        Dim start As Integer = rtfHelp.TextLength
        rtfHelp.AppendText(msg)
        rtfHelp.Select(start, msg.Length)
        rtfHelp.SelectionColor = Color.Black
        rtfHelp.SelectionFont = New Font(rtfHelp.Font.Name, 10, FontStyle.Bold)
    End Sub

    ''' <summary>
    ''' Each call ends the current line. Calling it twice leaves an empty line between groups.
    ''' </summary>
    Private Sub rtfNL()
        rtfHelp.AppendText(vbNewLine)
    End Sub

    ''' <summary>
    ''' The indent is three spaces, not a tab character. Every indent width is therefore a multiple
    ''' of 3 spaces: rtfIndent(n) adds 3 × n.
    ''' </summary>
    Private Sub rtfTab()
        Dim tab As String = "   "
        rtfHelp.AppendText(tab)
    End Sub

    ''' <summary>
    ''' Adds 9 spaces by calling rtfTab 3 times.
    ''' </summary>
    Private Sub rtfIndent3()
        Dim num As Integer = 3
        For i As Integer = 1 To num
            rtfTab()
        Next
    End Sub

    ''' <summary>
    ''' Adds 18 spaces by calling rtfTab 6 times.
    ''' </summary>
    Private Sub rtfIndent6()
        Dim num As Integer = 6
        For i As Integer = 1 To num
            rtfTab()
        Next
    End Sub

    ''' <summary>
    ''' If num is 0 or negative, the loop 1 To num runs zero times and nothing is appended.
    ''' </summary>
    Private Sub rtfIndent(ByVal num As Integer)
        For i As Integer = 1 To num
            rtfTab()
        Next
    End Sub

    Private Sub rtfImage()

    End Sub

#End Region

End Class
