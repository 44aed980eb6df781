' Windows form that plots sediment results held in a RASResults object in three modes: time series
' at cross sections, longitudinal profiles along a reach, and cross-section shapes at chosen
' output entries. A river/reach tree, a variable tree and two virtual-mode list views pick what to
' plot. ModeChanged sets the axes and list sizes for the checked mode. PlotData then runs
' LoadPlotData, which builds OxyPlot series from result datasets, and CompletePlot, which redraws
' and refreshes the series list that the table tab reads. Named favorites live in a shared list;
' the constructor loads them from an XML file in the core folder, they are saved back when the
' form closes, and a timer steps the list selection forward to animate profile and cross-section
' plots.
Imports System.Xml
Imports HECTerrain
Imports OxyPlot
Imports OxyPlot.Axes
Imports OxyPlot.Series

''' <summary>
''' Selection state lives in the controls themselves. Most handlers end by calling PlotData, which
''' rebuilds every series from scratch, so no series survives a change of mode, location or
''' selection.
''' </summary>
Public Class SedimentPlot
    ''' <summary>
    ''' Path of the favorites XML file. The constructor sets it only when the core folder exists;
    ''' while it is empty, SaveFavorites does nothing.
    ''' </summary>
    Public Shared FavoritesFilename As String = ""
    ''' <summary>
    ''' Shared by every instance of the form and emptied by each constructor. It holds what the most
    ''' recently created form read from the file, plus favorites added since.
    ''' </summary>
    Public Shared Favorites As New List(Of FavoriteSedSettings)
    ''' <summary>
    ''' Backing table for the grid on the table tab. lstSeries_SelectedIndexChanged clears and
    ''' rebuilds its columns and rows each time.
    ''' </summary>
    Private _dt As New DataTable
    ''' <summary>
    ''' True only in time-series mode. It tells the table code whether the X column holds OxyPlot
    ''' date numbers to convert to DateTime, or plain stations.
    ''' </summary>
    Private _dateAxis As Boolean = True
    Public _results As RasMapperLib.RASResults
    ''' <summary>
    ''' Index taken from the first entry of the selection passed to ShowSedimentPlot, or -1; it is
    ''' only handed to FillTreeViewGeometry.
    ''' </summary>
    Public _selectedXS As Integer = -1
    Private _ChannelDistance As Single()
    ''' <summary>
    ''' "m" or "ft", chosen from the results' SI flag; used for station axes and the cross-section Y
    ''' title.
    ''' </summary>
    Private _lengthUnits As String
    ''' <summary>
    ''' Decides what SupplyVirtualItems returns for lstRSandProfiles: river station names in XS and
    ''' TimeSeries modes, ProfileSedNames entries in Profile mode.
    ''' </summary>
    Private _lvMode As ListViewMode
    ''' <summary>
    ''' Same role for lstStationsPlotXS. Only XS is handled; any other value makes
    ''' SupplyVirtualItems_top throw.
    ''' </summary>
    Private _lvMode_top As ListViewMode

    Private Enum ListViewMode
        TimeSeries
        XS
        Profile
    End Enum

    ''' <summary>
    ''' Last range reported by VirtualItemsSelectionRangeChanged and the list that reported it; the
    ''' range is read only as a fallback when that list's SelectedIndices is empty.
    ''' </summary>
    Private _startEndSelectedRange As Tuple(Of Integer, Integer) = Nothing
    ''' <summary>
    ''' Compared by reference in the two Get...SelectedIndices functions, so a range reported by one
    ''' list is never read as a selection of the other.
    ''' </summary>
    Private _selectedRangeList As ListView = Nothing
    ''' <summary>
    ''' True while the play timer runs. The list selection handlers skip their own replot then,
    ''' because timerTick calls PlotData after moving the selection, and CompletePlot leaves focus
    ''' where it is.
    ''' </summary>
    Private _isAnimating As Boolean = False

    ''' <summary>
    ''' The shared list is cleared first so a second form does not append the file's entries again.
    ''' Each SedimentPlotFavorite child of the SedimentPlotFavorites root becomes one
    ''' FavoriteSedSettings, which parses its own node.
    ''' </summary>
    Public Sub New(Optional ByVal coreRASFolder As String = "")
        InitializeComponent()
        Favorites.Clear()
        ' Without an existing folder nothing is loaded, and FavoritesFilename keeps whatever value
        ' it already had.
        If String.IsNullOrEmpty(coreRASFolder) = False AndAlso IO.Directory.Exists(coreRASFolder) Then
            'get/load favorites
            Dim favfilename As String = coreRASFolder & IO.Path.DirectorySeparatorChar & "SedimentFavorites.xml"
            FavoritesFilename = favfilename
            If IO.File.Exists(favfilename) Then
                ' Any exception while loading or parsing is swallowed; favorites built before the
                ' failing node stay in the list.
                Try
                    Dim doc As New XmlDocument
                    doc.Load(favfilename)
                    Dim nroot As XmlNode = doc.SelectSingleNode("SedimentPlotFavorites")

                    If nroot IsNot Nothing Then
                        Dim nfavs As XmlNodeList = nroot.SelectNodes("SedimentPlotFavorite")
                        For Each n As XmlNode In nfavs
                            Dim fav As New FavoriteSedSettings(n)
                            Favorites.Add(fav)
                        Next
                    End If
                Catch ex As Exception

                End Try
            End If
        End If
        Return

    End Sub


    ''' <summary>
    ''' Favorites are written only here, so additions made in this session reach the file when the
    ''' form closes.
    ''' </summary>
    Private Sub SedimentPlot_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        SaveFavorites()
    End Sub

    ''' <summary>
    ''' Deletes the file, then rewrites it from the whole shared list, with one XMLSave per favorite
    ''' under a SedimentPlotFavorites root (the layout the constructor reads). An empty list or
    ''' empty path returns before the delete, so after clearing all favorites the previous file
    ''' stays on disk.
    ''' </summary>
    Public Sub SaveFavorites()
        If Favorites.Count = 0 OrElse String.IsNullOrEmpty(FavoritesFilename) Then Exit Sub
        If IO.File.Exists(FavoritesFilename) Then IO.File.Delete(FavoritesFilename)
        Dim doc As New XmlDocument
        Dim nroot As XmlNode = doc.CreateElement("SedimentPlotFavorites")
        doc.AppendChild(nroot)
        For Each fav In Favorites
            fav.XMLSave(doc, nroot)
        Next
        doc.Save(FavoritesFilename)
    End Sub

    ''' <summary>
    ''' Entry point after construction: stores the results, puts both lists in virtual mode with one
    ''' full-width column, wires the item and range handlers, fills the two trees and shows the
    ''' form. Checking rbTimeSeries near the end raises its CheckedChanged, which runs ModeChanged
    ''' and draws the first plot, provided the button was not already checked.
    ''' </summary>
    Public Sub ShowSedimentPlot(results As RASResults, selected As List(Of Integer))

        Me._results = results

        lstRSandProfiles.Scrollable = True
        lstRSandProfiles.MultiSelect = True
        lstRSandProfiles.VirtualMode = True
        lstRSandProfiles.View = View.Details
        lstRSandProfiles.Columns.Add("XSs")
        lstRSandProfiles.Columns(0).Width = lstRSandProfiles.Width - 4
        lstRSandProfiles.HeaderStyle = ColumnHeaderStyle.None

        lstStationsPlotXS.View = View.Details
        lstStationsPlotXS.Columns.Add("XSs")
        lstStationsPlotXS.Columns(0).Width = lstStationsPlotXS.Width - 4
        lstStationsPlotXS.HeaderStyle = ColumnHeaderStyle.None

        ' In virtual mode the list holds no items of its own. Each visible row is requested
        ' through RetrieveVirtualItem, so the handler must answer every index below
        ' VirtualListSize.
        AddHandler lstRSandProfiles.RetrieveVirtualItem, AddressOf SupplyVirtualItems

        ' Both lists send range selections to the same handler, which records which list sent
        ' them.
        AddHandler lstRSandProfiles.VirtualItemsSelectionRangeChanged, AddressOf VirtualItemSelectRange

        lstStationsPlotXS.Scrollable = True
        lstStationsPlotXS.MultiSelect = True
        lstStationsPlotXS.VirtualMode = True
        lstStationsPlotXS.View = View.SmallIcon
        AddHandler lstStationsPlotXS.RetrieveVirtualItem, AddressOf SupplyVirtualItems_top
        AddHandler lstStationsPlotXS.VirtualItemsSelectionRangeChanged, AddressOf VirtualItemSelectRange


        If results.SIUnits = True Then _lengthUnits = "m" Else _lengthUnits = "ft"
        ' Only the first selected index is used; a null or empty list keeps -1.
        If selected IsNot Nothing AndAlso selected.Count <> 0 Then
            Me._selectedXS = selected.First
        End If

        Me.tvwVariables.HideSelection = False
        Me.tvwGeometry.HideSelection = False

        ' The variable tree has variables at level 0, some with grain-class children; LoadPlotData
        ' and the favorites code rely on this two-level shape.
        results.FillTreeViewSediment(Me.tvwVariables)
        results.FillTreeViewGeometry(Me.tvwGeometry, RASResults.TreeViewGeometryMode.Reaches, _selectedXS)

        ' Selects the first reach of the first river, so a level 1 node is current. ModeChanged
        ' and LoadPlotData treat level 0 nodes as rivers and need a reach to fill the lists.
        If tvwGeometry.Nodes.Count <> 0 AndAlso tvwGeometry.Nodes(0).Nodes.Count <> 0 Then
            tvwGeometry.SelectedNode = tvwGeometry.Nodes(0).Nodes(0)
        End If
        ' Loaded before rbTimeSeries is checked, because that raises ModeChanged, which adds axes
        ' and series to plt.
        plt.LoadPlotModel()
        Me.rbTimeSeries.Checked = True

        Me.Show()

    End Sub

#Region "Event Handlers"

#Region "GUI events"

    ''' <summary>
    ''' Each radio handler acts only for the button that became checked, so one switch runs
    ''' ModeChanged once rather than also for the button that was unchecked.
    ''' </summary>
    Private Sub rbTimeSeries_CheckedChanged(sender As Object, e As EventArgs) Handles rbTimeSeries.CheckedChanged
        If rbTimeSeries.Checked = True Then
            ModeChanged()
        End If
    End Sub
    Private Sub rbProfile_CheckedChanged(sender As Object, e As EventArgs) Handles rbProfile.CheckedChanged
        If rbProfile.Checked = True Then
            ModeChanged()
        End If
    End Sub

    Private Sub rbXS_CheckedChanged(sender As Object, e As EventArgs) Handles rbXS.CheckedChanged
        If rbXS.Checked = True Then
            ModeChanged()
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds axes and list sizes for the checked radio button and the selected geometry node,
    ''' then replots. Axes are cleared in every case. With no node selected it stops there; with a
    ''' river (level 0) it also empties lstRSandProfiles, so no stations of another reach stay
    ''' listed.
    ''' </summary>
    Private Sub ModeChanged()
        Me.plt.ClearAxis()
        Dim selectedNode As TreeNode = Me.tvwGeometry.SelectedNode
        If selectedNode Is Nothing Then Return
        If selectedNode.Level = 0 Then
            Me.lstRSandProfiles.VirtualListSize = 0
            Return
        Else
            ' Profile mode: X is station along the reach, the list shows ProfileSedNames entries
            ' without the first element, and the variable tree chooses the dataset.
            If rbProfile.Checked = True Then
                ckWSE.Visible = False
                ckWSE.Visible = False
                ckMBLimits.Visible = False
                ckMBLimits.Visible = False
                tvwVariables.Enabled = True
                tvwVariables.Visible = True
                lstStationsPlotXS.Enabled = False
                lstStationsPlotXS.Visible = False
                plt.AddXAxisPrimary("Station", Me._lengthUnits, "PrimaryX", AxisPosition.Bottom)
                plt.AddYAxisPrimary("Sediment Variable", "", "PrimaryY", AxisPosition.Left, "0.00")
                _lvMode = ListViewMode.Profile
                ' Count - 1 pairs with the index + 1 lookup in SupplyVirtualItems. With 11 names,
                ' rows 0 to 9 show names 1 to 10, and name 0 is never listed.
                Me.lstRSandProfiles.VirtualListSize = _results.ProfileSedNames.Count - 1
                _dateAxis = False

            ElseIf rbTimeSeries.Checked = True Then

                ckWSE.Visible = False
                ckWSE.Visible = False
                ckMBLimits.Visible = False
                ckMBLimits.Visible = False
                tvwVariables.Enabled = True
                tvwVariables.Visible = True
                lstStationsPlotXS.Enabled = False
                lstStationsPlotXS.Visible = False
                ' Time-series mode: X is a date axis, and the list holds one row per cross section
                ' of the selected reach.
                plt.AddXAxisPrimaryDate("PrimaryX", AxisPosition.Bottom)
                plt.AddYAxisPrimary("Sediment Variable", "", "PrimaryY", AxisPosition.Left, "0.00")
                _lvMode = ListViewMode.TimeSeries
                ' A level 1 node is a reach whose parent's text is the river name;
                ' GetRiverReachXSData looks the reach up by both strings.
                Dim river As String = selectedNode.Parent.Text
                Dim reach As String = selectedNode.Text

                Dim listOfXSs As RASXS.RiverReachXSData = _results.Geometry.XS.GetRiverReachXSData(river, reach)
                Dim nXSs As Integer = listOfXSs.Count
                lstRSandProfiles.VirtualListSize = nXSs
                _dateAxis = True

            ElseIf rbXS.Checked = True Then
                ' Cross-section mode hides the variable tree, since LoadPlotData plots elevation
                ' here. It shows lstStationsPlotXS for choosing which ProfileSedXSNames entries to
                ' draw at each selected river station.
                Me.tvwVariables.Enabled = False
                Me.tvwVariables.Visible = False
                Me.lstStationsPlotXS.Enabled = True
                lstStationsPlotXS.Visible = True
                plt.AddXAxisPrimary("Station", Me._lengthUnits, "PrimaryX", AxisPosition.Bottom)
                plt.AddYAxisPrimary("Elevation", _lengthUnits, "PrimaryY", AxisPosition.Left, "0.00")

                _lvMode = ListViewMode.XS

                Dim river As String = selectedNode.Parent.Text
                Dim reach As String = selectedNode.Text

                Dim listOfXSs As RASXS.RiverReachXSData = _results.Geometry.XS.GetRiverReachXSData(river, reach)
                Dim nXSs As Integer = listOfXSs.Count
                ' lstRSandProfiles lists the river stations of the reach, as in time-series mode.
                lstRSandProfiles.VirtualListSize = nXSs
                _lvMode_top = ListViewMode.XS

                ' Same offset as the profile list: SupplyVirtualItems_top shows name index + 1 for
                ' each row index.
                lstStationsPlotXS.VirtualListSize = _results.ProfileSedXSNames.Count - 1

                ckWSE.Visible = True
                ckWSE.Visible = True
                ckMBLimits.Visible = True
                ckMBLimits.Visible = True
                _dateAxis = False

            End If
            ' The axes are complete at this point, so the rounding setting applies to the new Y
            ' axis before PlotData fills the series.
            Me.plt.SetYAxisRoundingToMinorTick()
            PlotData()

        End If

    End Sub
    ''' <summary>
    ''' Row text depends on the current _lvMode, so VirtualListSize and _lvMode must be set
    ''' together, as ModeChanged does. In XS and TimeSeries modes the row index is the cross
    ''' section's position within the reach; when the geometry node is missing or is a river, e.Item
    ''' stays unset.
    ''' </summary>
    Private Sub SupplyVirtualItems(ByVal sender As Object, ByVal e As RetrieveVirtualItemEventArgs)
        'Called to supply information only when an item comes into view.
        'identify the index of the requested item.
        Dim index As Integer = e.ItemIndex
        'create a new ListViewItem to return.
        If Me._lvMode = ListViewMode.XS Or Me._lvMode = ListViewMode.TimeSeries Then
            Dim selectedNode As TreeNode = Me.tvwGeometry.SelectedNode
            If selectedNode IsNot Nothing AndAlso selectedNode.Level <> 0 Then
                Dim river As String = selectedNode.Parent.Text
                Dim reach As String = selectedNode.Text

                e.Item = New ListViewItem(_results.Geometry.XS.GetRiverStationName(river, reach, index))
            End If
        ElseIf Me._lvMode = ListViewMode.Profile Then
            ' Offset by one: row 0 shows ProfileSedNames(1).
            e.Item = New ListViewItem(_results.ProfileSedNames(index + 1))
        Else
            Throw New NotImplementedException
        End If

    End Sub

    ''' <summary>
    ''' Item source for lstStationsPlotXS, filled only in XS mode. It matches the VirtualListSize of
    ''' ProfileSedXSNames.Count - 1 set in ModeChanged, so row 0 shows ProfileSedXSNames(1).
    ''' </summary>
    Private Sub SupplyVirtualItems_top(ByVal sender As Object, ByVal e As RetrieveVirtualItemEventArgs)
        'Called to supply information only when an item comes into view.
        'identify the index of the requested item.
        Dim index As Integer = e.ItemIndex
        'create a new ListViewItem to return.

        If Me._lvMode_top = ListViewMode.XS Then
            e.Item = New ListViewItem(_results.ProfileSedXSNames(index + 1))

        Else
            Throw New NotImplementedException
        End If

    End Sub

    ''' <summary>
    ''' In virtual mode, shift-range selections raise this event rather than per-item selection.
    ''' Both list views share it and therefore share _startEndSelectedRange; _selectedRangeList keeps
    ''' which list the range belongs to. Deselecting clears the range without replotting.
    ''' </summary>
    Private Sub VirtualItemSelectRange(ByVal sender As Object, ByVal e As ListViewVirtualItemsSelectionRangeChangedEventArgs)


        ' A new range replaces any earlier one, whichever list reported it, and PlotData reads it
        ' back through the Get...SelectedIndices functions.
        If e.IsSelected Then
            _startEndSelectedRange = New Tuple(Of Integer, Integer)(e.StartIndex, e.EndIndex)
            _selectedRangeList = CType(sender, ListView)
            PlotData()

        Else
            _startEndSelectedRange = Nothing
        End If


    End Sub
    ''' <summary>
    ''' Real selections take precedence. The stored range is used only when SelectedIndices is empty
    ''' and the range came from this list, and is inclusive: Start 3 and End 6 give Range(3, 4),
    ''' which is 3, 4, 5, 6. Returns an empty list when there is neither.
    ''' </summary>
    Private Function GetLVRSandProfilesSelectedIndices() As List(Of Integer)
        If lstRSandProfiles.SelectedIndices.Count > 0 Then
            Dim l As New List(Of Integer)
            For i As Integer = 0 To lstRSandProfiles.SelectedIndices.Count - 1
                l.Add(lstRSandProfiles.SelectedIndices(i))
            Next
            Return l
        ElseIf _startEndSelectedRange IsNot Nothing AndAlso _selectedRangeList Is lstRSandProfiles Then
            Return Enumerable.Range(_startEndSelectedRange.Item1, _startEndSelectedRange.Item2 - _startEndSelectedRange.Item1 + 1).ToList()
        End If

        Return New List(Of Integer)
    End Function
    ''' <summary>
    ''' Same rules as GetLVRSandProfilesSelectedIndices, applied to lstStationsPlotXS: its own
    ''' SelectedIndices first, then the stored range only when this list reported it, else an empty
    ''' list.
    ''' </summary>
    Private Function GetLVXSSelectedIndices() As List(Of Integer)
        If lstStationsPlotXS.SelectedIndices.Count > 0 Then
            Dim l As New List(Of Integer)
            For i As Integer = 0 To lstStationsPlotXS.SelectedIndices.Count - 1
                l.Add(lstStationsPlotXS.SelectedIndices(i))
            Next
            Return l
        ElseIf _startEndSelectedRange IsNot Nothing AndAlso _selectedRangeList Is lstStationsPlotXS Then
            Return Enumerable.Range(_startEndSelectedRange.Item1, _startEndSelectedRange.Item2 - _startEndSelectedRange.Item1 + 1).ToList()
        End If

        Return New List(Of Integer)
    End Function

    ''' <summary>
    ''' ModeChanged rebuilds axes and list sizes for the new node. PlotData then runs even for a
    ''' river node; there LoadPlotData returns a message, which becomes the title.
    ''' </summary>
    Private Sub tvwGeometry_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvwGeometry.AfterSelect
        If rbTimeSeries.Checked Then
            _lvMode = ListViewMode.TimeSeries
        ElseIf rbProfile.Checked Then
            _lvMode = ListViewMode.XS
        Else
            _lvMode = ListViewMode.XS
        End If
        ModeChanged()
        PlotData()

    End Sub

    Private Sub tvwVariables_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvwVariables.AfterSelect
        PlotData()
    End Sub

    ''' <summary>
    ''' Focus goes back to the list because CompletePlot moves it to the plot, which would stop
    ''' arrow-key stepping through the list.
    ''' </summary>
    Private Sub lstRSandProfiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstRSandProfiles.SelectedIndexChanged

        If _isAnimating = False Then
            PlotData()
            lstRSandProfiles.Focus()
        End If
    End Sub

    Private Sub lstStationsPlotXS_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstStationsPlotXS.SelectedIndexChanged
        If _isAnimating = False Then
            PlotData()
            lstStationsPlotXS.Focus()
        End If

    End Sub
#End Region

    ''' <summary>
    ''' A non-empty message from LoadPlotData becomes the plot title. CompletePlot runs either way,
    ''' so series loaded before the message still show.
    ''' </summary>
    Public Sub PlotData()

        Dim message As String = LoadPlotData()
        If message <> "" Then plt.Model.Title = message

        CompletePlot()


    End Sub
    ''' <summary>
    ''' Clears the geometry selection and all series, refills the favorites combo from the shared
    ''' list, then loads series for the checked mode. Returns "" on success, or a prompt for the
    ''' user. The ByRef units from the last dataset read (or the length unit in cross-section mode)
    ''' become the Y axis title.
    ''' </summary>
    Public Function LoadPlotData() As String
        _results.Geometry.XS.ClearSelection()
        Me.plt.Model.Series.Clear()
        Me.cboSedPlotFavorites.Items.Clear()
        For Each fav As FavoriteSedSettings In Favorites
            Me.cboSedPlotFavorites.Items.Add(fav.Name)
        Next
        ' The play rate box is set back to 5 on every load.
        txtPlayRate.Text = 5
        Dim VariableNode As TreeNode = Me.tvwVariables.SelectedNode

        Dim lengunits As String = Nothing

        Dim variableName As String = Nothing
        Dim grainClassIndex As Integer

        ' Cross-section mode needs no variable; variableName is set to "Elevation" inside its
        ' loop.
        If rbXS.Checked = False Then
            If VariableNode Is Nothing Then Return "Select variable to plot"
            ' A level 0 node is a whole variable, giving grainClassIndex -1. A child node is one
            ' grain class; its index comes from GrainClassIndex looked up by the node text, which
            ' replaces the tree position assigned just before.
            If VariableNode.Level = 0 Then
                variableName = VariableNode.Text
                grainClassIndex = -1
            Else
                variableName = VariableNode.Parent.Text
                grainClassIndex = VariableNode.Index
                grainClassIndex = _results.GrainClassIndex(VariableNode.Text)
            End If
        End If


        Dim GeomNode As TreeNode = Me.tvwGeometry.SelectedNode
        If GeomNode Is Nothing Then Return "Select Location in the Geometry to Plot"

        If rbTimeSeries.Checked = True Then
            If GeomNode.Level = 0 Then Return "Select Individual Reach for Time series"

            Dim river As String = GeomNode.Parent.Text
            Dim reach As String = GeomNode.Text
            Dim titleadd As String = ""
            ' One or more series per selected river station. Each station is also marked on the
            ' geometry with AddSelected, and the first station not found in the reach ends the
            ' load with a message, keeping series already loaded for earlier stations.
            For Each i As Integer In GetLVRSandProfilesSelectedIndices()
                Dim RSs As String = Me.lstRSandProfiles.Items(i).Text
                If titleadd = "" Then titleadd = RSs Else titleadd &= "," & RSs
                Dim xsIndex As Integer = 0
                Dim xsRow As DataRow = _results.Geometry.XS.GetXSRow(river, reach, RSs, xsIndex)
                If xsRow Is Nothing Then Return "Select XS Location"
                _results.Geometry.XS.AddSelected(xsIndex)
                ' For a whole variable, the total dataset is plotted, plus one dataset per
                ' grain-class child named from the child's Tag. For variable V, a child Tag of 2
                ' reads dataset "V 2".
                If grainClassIndex = -1 Then
                    LoadTimeSeries(variableName, variableName & " " & RSs, xsIndex, lengunits)
                    For Each vnode As TreeNode In VariableNode.Nodes
                        LoadTimeSeries(variableName & " " & Format(vnode.Tag, ""), variableName & " " & RSs & " " & vnode.Text, xsIndex, lengunits)
                    Next
                Else

                    ' A single grain class reads the dataset numbered one past its index:
                    ' grainClassIndex 2 of variable V reads "V 3".
                    LoadTimeSeries(variableName & " " & Format(grainClassIndex + 1, ""), variableName & " " & RSs & " " & VariableNode.Text, xsIndex, lengunits)
                End If
            Next
            plt.Model.Title = river & "-" & reach & "  RS:" & titleadd
        ElseIf rbProfile.Checked = True Then
            If GeomNode.Level = 0 Then Return "Select Individual Reach for XS Plot"
            Dim river As String = GeomNode.Parent.Text
            Dim reach As String = GeomNode.Text
            ' Profile plots need at least one selected output entry; LoadProfiles draws one series
            ' per entry for each dataset.
            Dim LVSelectedPTs As List(Of Integer) = GetLVRSandProfilesSelectedIndices()
            If LVSelectedPTs.Count = 0 Then Return "Select time step(s) for this profile plot"


            If grainClassIndex = -1 Then
                LoadProfiles(variableName, variableName, river, reach, lengunits)
                For Each vnode As TreeNode In VariableNode.Nodes
                    LoadProfiles(variableName & " " & Format(vnode.Tag, ""), variableName & " " & vnode.Text, river, reach, lengunits)
                Next
            Else

                LoadProfiles(variableName & " " & Format(grainClassIndex + 1, ""), variableName & " " & Format(grainClassIndex + 1, ""), river, reach, lengunits)
            End If
            plt.Model.Title = "Profile Plot"

        ElseIf rbXS.Checked Then
            If GeomNode.Level = 0 Then Return "Select Individual Reach for Time Series"
            Dim river As String = GeomNode.Parent.Text
            Dim reach As String = GeomNode.Text
            Dim titleadd As String = ""
            ' Each selected river station contributes its sections, one for each selected
            ' lstStationsPlotXS entry, through LoadXS.
            For Each i As Integer In GetLVRSandProfilesSelectedIndices()
                Dim RSs As String = Me.lstRSandProfiles.Items(i).Text
                If titleadd = "" Then titleadd = RSs Else titleadd &= "," & RSs
                Dim xsIndex As Integer = 0
                Dim xsRow As DataRow = _results.Geometry.XS.GetXSRow(river, reach, RSs, xsIndex)
                If xsRow Is Nothing Then Return "Select XS Location"
                _results.Geometry.XS.AddSelected(xsIndex)
                LoadXS(xsIndex, RSs)
                variableName = "Elevation"
                lengunits = _lengthUnits


            Next
            plt.Model.Title = river & "-" & reach & "  RS:" & titleadd
            'Sediment plot in x-sec mode
        End If
        ' Reached only on success; the early Return paths above leave the previous Y title in
        ' place.
        plt.SetYAxisTitle(variableName, lengunits)
        Return ""
    End Function

    ''' <summary>
    ''' Order matters. Axis limits are computed from the new series before the plot is invalidated
    ''' and drawn, and the forced Y rounding is applied after that first draw and then redrawn.
    ''' lstSeries is refilled in series order, so its index i is series i of plt.Model.Series, which
    ''' the table code depends on.
    ''' </summary>
    Private Sub CompletePlot()
        ' During animation the plot does not take focus, leaving it on the list the timer is
        ' driving.
        If _isAnimating = False Then plt.Focus()
        plt.UpdateAxisLimits()
        plt.Model.InvalidatePlot(True)
        plt.Refresh()
        plt.ForcePrimaryYAxisRoundingSet()

        plt.Refresh()
        lstSeries.Items.Clear()
        For Each s As Series In plt.Model.Series
            lstSeries.Items.Add(s.Title)
        Next

        ' Runs after LoadPlotData has cleared and re-marked the geometry selection with
        ' AddSelected.
        SharedData.RASMapperReplot(Nothing)

    End Sub
    ''' <summary>
    ''' For one river station (xsIndex, labelled RS), draws the section shape read by ReadSedXS for
    ''' each selected lstStationsPlotXS entry. It adds a water-surface line, bank toe markers and
    ''' movable-boundary markers when their data exist and their boxes allow. Dataset paths come
    ''' from the unsteady sediment tree or the quasi-unsteady sediment tree, tested in that order.
    ''' </summary>
    Private Sub LoadXS(xsIndex As Integer, RS As String)
        Dim XSs As Single(,) = Nothing

        Dim data As Single(,) = Nothing

        Dim RightToeElev As Single(,) = Nothing
        Dim LeftToeElev As Single(,) = Nothing
        Dim RightToeSta As Single(,) = Nothing
        Dim LeftToeSta As Single(,) = Nothing
        Dim WSESeriesStr As String = "Water Surface"
        Dim RightMovableElev As Single(,) = Nothing
        Dim LeftMovableElev As Single(,) = Nothing
        Dim RightMovableStation As Single(,) = Nothing
        Dim LeftMovableStation As Single(,) = Nothing
        Dim k As Integer = 0
        ' Each entry's text is passed to ReadSedXS as the name of the section to read, and its
        ' list index picks the row of the per-station time-series arrays read below.
        For Each item As Integer In GetLVXSSelectedIndices()
            Dim XSStr As String = lstStationsPlotXS.Items(item).Text
            k = k + k
            If Me._results.UnsteadySediment Then 'Read Unsteady Sediment XSs

                Dim dsetXSProfile As String = "Results/Unsteady/Output/Output Blocks/Sediment SE/Sediment Time Series/Cross Section SE"

                Me._results.ReadSedXS(dsetXSProfile, xsIndex, XSStr, XSs)
            ElseIf Me._results.QuasiUnsteadyHydraulics Then

                Dim dsetXSProfile As String = "Results/Sediment/Output Blocks/Sediment SE/Sediment Time Series/Cross Section SE"

                Me._results.ReadSedXS(dsetXSProfile, xsIndex, XSStr, XSs)
            End If

            ' Water surface is read as a time series at this station; row item of data is the
            ' value used for the selected entry.
            If Me._results.UnsteadySediment Then 'do unsteady sediment ws
                Dim wsdset As String = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & WSESeriesStr
                Me._results.ReadUnsteadyTimeSeries(wsdset, xsIndex, data, False)
            ElseIf Me._results.QuasiUnsteadyHydraulics Then
                Dim wsdset As String = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & WSESeriesStr
                Me._results.ReadUnsteadyTimeSeries(wsdset, xsIndex, data, False)
            End If

            Dim dset As String = ""

            ' BSTEM toe positions, one time series each for left and right elevation and station.
            ' dset keeps the right-toe elevation path, and CheckDatasetExists tests it before the
            ' toes are drawn.
            If Me._results.UnsteadySediment Then 'do unsteady sediment right toe elevation
                dset = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "BSTEM R Toe Elevation"
                Me._results.ReadUnsteadyTimeSeries(dset, xsIndex, RightToeElev, False)
                Dim dset1 As String = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "BSTEM L Toe Elevation"
                Me._results.ReadUnsteadyTimeSeries(dset1, xsIndex, LeftToeElev, False)
                Dim dset2 As String = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "BSTEM R Toe Station"
                Me._results.ReadUnsteadyTimeSeries(dset2, xsIndex, RightToeSta, False)
                Dim dset3 As String = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "BSTEM L Toe Station"
                Me._results.ReadUnsteadyTimeSeries(dset3, xsIndex, LeftToeSta, False)

            ElseIf Me._results.QuasiUnsteadyHydraulics Then
                dset = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "BSTEM R Toe Elevation"
                Me._results.ReadUnsteadyTimeSeries(dset, xsIndex, RightToeElev, False)
                Dim dset1 As String = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "BSTEM L Toe Elevation"
                Me._results.ReadUnsteadyTimeSeries(dset1, xsIndex, LeftToeElev, False)
                Dim dset2 As String = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "BSTEM R Toe Station"
                Me._results.ReadUnsteadyTimeSeries(dset2, xsIndex, RightToeSta, False)
                Dim dset3 As String = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "BSTEM L Toe Station"
                Me._results.ReadUnsteadyTimeSeries(dset3, xsIndex, LeftToeSta, False)
            End If


            Dim dset4 As String = ""
            ' Movable-boundary limits, read the same way. dset4 is the path whose existence gates
            ' the MB Limits markers.
            If Me._results.UnsteadySediment Then 'do unsteady sediment Movable Boundary Limits
                dset4 = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "Moveable Elv R"
                Me._results.ReadUnsteadyTimeSeries(dset4, xsIndex, RightMovableElev, False)
                Dim dset5 As String = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "Moveable Elv L"
                Me._results.ReadUnsteadyTimeSeries(dset5, xsIndex, LeftMovableElev, False)
                Dim dset6 As String = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "Moveable Sta R"
                Me._results.ReadUnsteadyTimeSeries(dset6, xsIndex, RightMovableStation, False)
                Dim dset7 As String = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "Moveable Sta L"
                Me._results.ReadUnsteadyTimeSeries(dset7, xsIndex, LeftMovableStation, False)

            ElseIf Me._results.QuasiUnsteadyHydraulics Then
                dset4 = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "Moveable Elv R"
                Me._results.ReadUnsteadyTimeSeries(dset4, xsIndex, RightMovableElev, False)
                Dim dset5 As String = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "Moveable Elv L"
                Me._results.ReadUnsteadyTimeSeries(dset5, xsIndex, LeftMovableElev, False)
                Dim dset6 As String = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "Moveable Sta R"
                Me._results.ReadUnsteadyTimeSeries(dset6, xsIndex, RightMovableStation, False)
                Dim dset7 As String = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & "Moveable Sta L"
                Me._results.ReadUnsteadyTimeSeries(dset7, xsIndex, LeftMovableStation, False)
            End If


            Dim xValuesss() As Single
            Dim yValuesss() As Single
            ReDim Preserve xValuesss(0)
            ReDim Preserve yValuesss(0)
            Dim xValuesmb(1) As Single
            Dim yValuesmb(1) As Single
            Dim weValues(1) As Single
            Dim j As Long = 0
            Dim hue As Double = 0.5
            ' Copies station (column 0) and elevation (column 1) pairs. For a 10-row, 2-column XSs
            ' the array Length is 20, so i runs 0, 2, ..., 18 and j reaches 10, one point per row.
            ' ReDim Preserve grows the arrays one element at a time.
            For i As Long = 0 To XSs.Length - 2 Step 2
                ReDim Preserve xValuesss(j)
                ReDim Preserve yValuesss(j)

                xValuesss(j) = XSs(j, 0)
                yValuesss(j) = XSs(j, 1)
                j += 1
            Next

            ' The section line is named with both the entry and the river station, so series stay
            ' distinct across stations.
            AddRowSeriesXY(XSStr & " - " & RS, xValuesss, yValuesss)

            ' The WSE line needs the WSE box checked, data read and a nonzero entry index. It
            ' spans between the two points where the water surface meets the section, both at the
            ' same elevation.
            If item <> 0 And data IsNot Nothing And ckWSE.CheckState = CheckState.Checked Then 'Add water surface to time series plot
                Dim wse As Single = data(item, 0) 'Value of the wse at specified time slice
                yValuesmb(0) = wse
                yValuesmb(1) = wse
                xValuesmb(0) = xValuesss(0)
                xValuesmb(1) = xValuesss(j - 1)

                ' Clip_WSE_to_XS writes into weValues through the array reference, giving the left
                ' and right wet-edge stations.
                Clip_WSE_to_XS(wse, xValuesss, yValuesss, weValues)
                Dim sWSE As LineSeries = CreateSeries("WSE - " & XSStr & " - " & RS)
                For i As Integer = 0 To 1
                    sWSE.Points.Add(New DataPoint(weValues(i), yValuesmb(i)))
                Next
                sWSE.Color = OxyColor.FromHsv(hue, 0.5, 0.5)
                hue += 0.04

            End If
            ' A toe elevation of 0 counts as absent: only nonzero sides get a marker, and the
            ' series is skipped when both are 0. Markers only, with no connecting line.
            If _results.CheckDatasetExists(dset) AndAlso (LeftToeElev(item, 0) <> 0 Or RightToeElev(item, 0) <> 0) Then 'Add toe of slope to X-S plot
                Dim sToe As LineSeries = CreateSeries("Toe - " & XSStr & " - " & RS)
                If LeftToeElev(item, 0) <> 0 Then
                    sToe.Points.Add(New DataPoint(LeftToeSta(item, 0), LeftToeElev(item, 0)))
                End If
                If RightToeElev(item, 0) <> 0 Then
                    sToe.Points.Add(New DataPoint(RightToeSta(item, 0), RightToeElev(item, 0)))
                End If
                sToe.LineStyle = LineStyle.None
                sToe.MarkerType = MarkerType.Circle
            End If

            ' Same zero-means-absent rule for the movable limits, drawn only when the MB Limits
            ' box is checked.
            If Me._results.CheckDatasetExists(dset4) And ckMBLimits.CheckState = CheckState.Checked AndAlso (LeftMovableElev(item, 0) <> 0 Or RightMovableElev(item, 0) <> 0) Then 'Add movable boundary conditions to X-S plot
                Dim lb As LineSeries = CreateSeries("MB Limits")
                If LeftMovableElev(item, 0) <> 0 Then
                    lb.Points.Add(New DataPoint(LeftMovableStation(item, 0), LeftMovableElev(item, 0)))
                End If
                If RightMovableElev(item, 0) <> 0 Then
                    lb.Points.Add(New DataPoint(RightMovableStation(item, 0), RightMovableElev(item, 0)))
                End If
                lb.LineStyle = LineStyle.None
                lb.MarkerType = MarkerType.Circle
            End If
        Next
    End Sub
    ''' <summary>
    ''' Finds where a level water surface at WSE meets the section given by stations XSstations and
    ''' elevations WSEs, writing the left and right stations into ReturnClipStations(0) and (1).
    ''' Example traced below: stations 0, 10, 20 with elevations 10, 4, 10 and WSE 6 give 6.67 and
    ''' 13.33.
    ''' </summary>
    Private Sub Clip_WSE_to_XS(WSE As Single,
                               XSstations() As Single,
                               WSEs() As Single,
                               ReturnClipStations() As Single)
        'This series returns left and right stations of where the water surface intersects the
        'cross section to be used in the cross section plot

        'Find Left Hand Side Clip Point
        Dim rightNodeOnLeft = 0
        ' Counts leading points at or above the water, stopping at the first point below it. In
        ' the example, 10 is not below 6 and 4 is, so rightNodeOnLeft is 1.
        For i As Integer = 0 To WSEs.Length - 1

            If WSEs(i) < WSE Then Exit For
            rightNodeOnLeft += 1
        Next

        'Interpolate left side clip location
        If rightNodeOnLeft = 0 Then

            'The WSE is above the banks, just plot a vertical line going up
            ReturnClipStations(0) = XSstations(0)

        ElseIf rightNodeOnLeft = XSstations.Length Then

            'The WSE is below the XS, this should never occur
            ReturnClipStations(0) = WSEs(XSstations.Length - 1)

            'Not found somewhere in the middle
        Else
            'In this case, interpolate linearly
            ReturnClipStations(0) = (WSEs(rightNodeOnLeft - 1) - WSE) / (WSEs(rightNodeOnLeft - 1) - WSEs(rightNodeOnLeft)) * (XSstations(rightNodeOnLeft) - XSstations(rightNodeOnLeft - 1)) + XSstations(rightNodeOnLeft - 1)

        End If

        'Find Right hand side clip point
        Dim leftNodeOnRight As Integer = 0
        ' The left station above interpolates between the last dry point and the first wet one:
        ' (10 - 6) / (10 - 4) * (10 - 0) + 0 = 6.67. This scan runs from the right end to the last
        ' point below the water, here index 1, since 10 is not below 6.
        For i As Integer = XSstations.Length - 1 To 0 Step -1

            If WSEs(i) < WSE Then
                leftNodeOnRight = i
                Exit For
            End If

        Next

        ' Interpolates between that wet point and the next point to its right: (6 - 4) / (10 - 4)
        ' * (20 - 10) + 10 = 13.33. When the last point is itself below the water, the section's
        ' last station is used.
        If leftNodeOnRight + 1 < XSstations.Count Then
            ReturnClipStations(1) = (WSE - WSEs(leftNodeOnRight)) / (WSEs(leftNodeOnRight + 1) - WSEs(leftNodeOnRight)) * (XSstations(leftNodeOnRight + 1) - XSstations(leftNodeOnRight)) + XSstations(leftNodeOnRight)
        Else
            ReturnClipStations(1) = XSstations(XSstations.Count - 1)
        End If

    End Sub
    ''' <summary>
    ''' Reads one variable's time series at cross section xsIndex from whichever sediment results
    ''' tree applies, and sets units from the dataset's Units attribute. With neither flag set,
    ''' nothing is read and units keeps its value; no data means no series.
    ''' </summary>
    Private Sub LoadTimeSeries(variable As String, seriesName As String, xsIndex As Integer, ByRef units As String)
        Dim data As Single(,) = Nothing

        If _results.UnsteadySediment Then
            Dim dataset As String = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & variable
            Me._results.ReadUnsteadyTimeSeries(dataset, xsIndex, data, False)
            units = _results.ReadStringAttribute(dataset, "Units")
        ElseIf Me._results.QuasiUnsteadyHydraulics Then
            Dim dataset As String = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & variable
            Me._results.ReadUnsteadyTimeSeries(dataset, xsIndex, data, False)
            units = _results.ReadStringAttribute(dataset, "Units")
        End If

        ' X values are the shared SedimentProfiles.ProfileDates, the same for every station.
        If data IsNot Nothing Then AddColSeriesXY(seriesName, _results.SedimentProfiles.ProfileDates, data)

    End Sub

    ''' <summary>
    ''' Draws one line along the reach per selected output entry. Stations come from
    ''' ComputeXSStation over all cross sections, and values from row 0 of the profile data; both
    ''' are indexed by reach position plus FirstXS, so FirstXS 12 with 3 sections uses entries 12,
    ''' 13 and 14. Throws when the results are neither unsteady nor quasi-unsteady sediment.
    ''' </summary>
    Private Sub LoadProfiles(variable As String, seriesName As String, river As String, reach As String, ByRef units As String)
        Dim dataset As String
        If _results.UnsteadySediment Then
            dataset = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & variable
        ElseIf _results.QuasiUnsteadyHydraulics Then
            dataset = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/Cross Sections/" & variable
        Else
            Throw New Exception("The file is neither quasi unteady nor unsteady sediment")
        End If

        Dim geom As RASGeometry = _results.Geometry
        Dim reachXSData As RASXS.RiverReachXSData = geom.XS.GetRiverReachXSData(river, reach)
        Dim XSsta() As Single = geom.XS.ComputeXSStation

        Dim xValues(reachXSData.Count - 1) As Single
        Dim yValues(reachXSData.Count - 1) As Single
        Dim reaHydData As Single(,) = Nothing
        For i As Integer = 0 To reachXSData.Count - 1
            Dim rsiGeo As Integer = i + reachXSData.FirstXS
            xValues(i) = XSsta(rsiGeo)
        Next

        ' List row i corresponds to profile i + 1, the same offset SupplyVirtualItems uses for
        ' ProfileSedNames, so the data and the series label come from one entry.
        For Each i As Integer In GetLVRSandProfilesSelectedIndices()
            _results.ReadProfileData(dataset, i + 1, reaHydData)
            units = _results.ReadStringAttribute(dataset, "Units")
            If reaHydData IsNot Nothing Then
                For j As Integer = 0 To reachXSData.Count - 1
                    Dim rsiREsult As Integer = j + reachXSData.FirstXS
                    ' yValues is refilled for each profile. AddRowSeriesXY copies the numbers into
                    ' new DataPoints, so reusing the array leaves earlier series unchanged.
                    yValues(j) = reaHydData(0, rsiREsult)
                Next
                AddRowSeriesXY(seriesName & " " & _results.ProfileSedNames(i + 1), xValues, yValues)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the series to plt before any points exist. Callers then fill the returned series, which
    ''' is the same object the plot holds.
    ''' </summary>
    Private Function CreateSeries(seriesName As String) As LineSeries
        Dim s As New LineSeries
        s.Title = seriesName
        plt.AddSeries(s)
        Return s
    End Function
    ''' <summary>
    ''' Pairs timeSeries(i) with y(i, 0), starting at i = 1, so the first time entry and first row
    ''' are left out. Points are added only when y has more than one row, and y needs at least as
    ''' many rows as timeSeries has entries.
    ''' </summary>
    Public Sub AddColSeriesXY(seriesName As String, timeSeries As Double(), y As Single(,))

        Dim xSeries As LineSeries
        xSeries = CreateSeries(seriesName)
        'add minimum data that is greater than 0.
        Dim absMn As Double = Double.MaxValue
        For i As Integer = 1 To timeSeries.Count - 1
            If y.GetLength(0) > 1 Then
                xSeries.Points.Add(New DataPoint(timeSeries(i), CDbl(y(i, 0))))
            End If
            Dim ay As Double = Math.Abs(y(i, 0))
            If ay < absMn Then absMn = ay
        Next
    End Sub
    ''' <summary>
    ''' Builds a format string with enough decimals for a small value. Values of 0.1 and above give
    ''' "0.00"; for 0.005, -log10 is 2.30, rounded up to 3, plus 1 gives 4 zeros, ".0000".
    ''' </summary>
    Private Function GetSigFigs(absMin As Double) As String
        If absMin >= 0.1 Then
            Return "0.00"
        Else
            Dim nZeros As Integer = Math.Ceiling(Math.Log(absMin, 10) * -1) + 1
            Dim s As String = "."
            For Z As Integer = 0 To nZeros - 1
                s &= "0"
            Next
            Return s
        End If
    End Function
    ''' <summary>
    ''' One point per element of x, so y must be at least as long as x.
    ''' </summary>
    Public Sub AddRowSeriesXY(seriesName As String, x As Single(), y As Single())
        Dim stationSeries As LineSeries
        stationSeries = CreateSeries(seriesName)
        For i As Integer = 0 To x.Count - 1

            stationSeries.Points.Add(New DataPoint(CDbl(x(i)), CDbl(y(i))))
        Next
    End Sub

    ''' <summary>
    ''' Maps the magnitude left in yMin to rounding digits for a table column: the smaller it is,
    ''' the more digits, from 3 above 0.01 up to 10 at 0.00000001 or below. A yMin of 0.005 falls in
    ''' the second band and gives 4.
    ''' </summary>
    Private Sub GetTableSigFig(series As OxyPlot.Series.LineSeries, ByRef ndigit As Integer)
        Dim yMin As Single
        For i As Integer = 0 To series.Points.Count - 1
            If yMin < Math.Abs(series.Points(i).Y) And series.Points(i).Y <> 0 Then
                yMin = Math.Abs(series.Points(i).Y)
            End If
        Next

        If yMin > 0.01 Then
            ndigit = 3
        ElseIf yMin > 0.001 Then
            ndigit = 4
        ElseIf yMin > 0.0001 Then
            ndigit = 5
        ElseIf yMin > 0.00001 Then
            ndigit = 6
        ElseIf yMin > 0.000001 Then
            ndigit = 7
        ElseIf yMin > 0.0000001 Then
            ndigit = 8
        ElseIf yMin > 0.00000001 Then
            ndigit = 9
        Else
            ndigit = 10
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the table from the series selected in lstSeries, matching lstSeries indices to
    ''' plt.Model.Series indices. Outside cross-section mode the layout is a row number, one shared
    ''' X column and one Y column per series. In cross-section mode each series gets its own station
    ''' and elevation columns.
    ''' </summary>
    Private Sub lstSeries_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstSeries.SelectedIndexChanged

        dgv.SuspendLayout()
        dgv.DataSource = Nothing
        _dt.Columns.Clear()
        _dt.Rows.Clear()

        'add first column for series selection values
        If rbXS.Checked = False Then


            _dt.Columns.Add(New DataColumn(" ", GetType(Integer)))

            'add time column
            If _dateAxis = True Then
                ' Column titles and units come from axis 0 for X and axis 1 for Y, the order in
                ' which ModeChanged adds them.
                _dt.Columns.Add(New DataColumn(plt.Model.Axes(0).Title, GetType(DateTime)))
            Else
                _dt.Columns.Add(New DataColumn(plt.Model.Axes(0).Title & " (" & plt.Model.Axes(0).Unit & ")", GetType(Double)))
            End If
            Dim ndigit As Integer = 5
            For iseries As Integer = 0 To plt.Model.Series.Count - 1
                If Me.lstSeries.SelectedIndices.Contains(iseries) Then
                    Dim series As OxyPlot.Series.LineSeries = CType(plt.Model.Series(iseries), OxyPlot.Series.LineSeries)

                    GetTableSigFig(series, ndigit)

                    Dim icol As Integer = _dt.Columns.Count

                    _dt.Columns.Add(New DataColumn(series.Title & " (" & plt.Model.Axes(1).Unit & ")", GetType(Double)))


                    For idataPoint As Integer = 0 To series.Points.Count - 1
                        Dim dR As DataRow
                        ' Rows are created only while the first series column is being filled
                        ' (three columns so far), and X values come from that series. Later series
                        ' write into those rows by point index, so they must have no more points
                        ' than the first.
                        If _dt.Columns.Count = 3 Then

                            'create a single row
                            dR = _dt.NewRow()
                            _dt.Rows.Add(dR)
                            dR(0) = idataPoint + 1
                            If _dateAxis = True Then
                                dR(1) = OxyPlot.Axes.DateTimeAxis.ToDateTime(series.Points(idataPoint).X)
                            Else
                                dR(1) = Math.Round(series.Points(idataPoint).X, 3)
                            End If
                        Else
                            dR = _dt.Rows(idataPoint)
                        End If
                        ' Y values are rounded to the digits GetTableSigFig chose for this series.
                        dR(icol) = Math.Round(series.Points(idataPoint).Y, ndigit)

                    Next

                End If

            Next

            dgv.DataSource = _dt
            dgv.RowHeadersWidth = 20
            dgv.Columns(0).Width = 40
            dgv.Columns(1).Width = 100
            For i As Integer = 2 To dgv.Columns.Count - 1
                dgv.Columns(2).Width = 100
            Next
            ' Custom format: two-digit day, abbreviated month, four-digit year, then 24-hour time
            ' with seconds.
            If _dateAxis = True Then dgv.Columns(1).DefaultCellStyle.Format = "ddMMMyyyy HH:mm:ss"
            dgv.ResumeLayout()

        Else


            _dt.Columns.Add(New DataColumn(" ", GetType(Integer)))

            Dim ndigit As Integer = 5

            ' Cross-section tables round both station and elevation to 3 digits for SI units and 5
            ' otherwise.
            If SharedData.Units = SharedData.EnumUnits.SIUnits Then
                ndigit = 3
            End If
            Dim maxRows As Integer

            For iseries As Integer = 0 To plt.Model.Series.Count - 1
                If Me.lstSeries.SelectedIndices.Contains(iseries) Then

                    Dim series As OxyPlot.Series.LineSeries = CType(plt.Model.Series(iseries), OxyPlot.Series.LineSeries)


                    Dim icol As Integer = _dt.Columns.Count

                    _dt.Columns.Add(New DataColumn("Sta-" & series.Title, GetType(Double)))
                    _dt.Columns.Add(New DataColumn("Elev-" & series.Title, GetType(Double)))


                    For idataPoint As Integer = 0 To series.Points.Count - 1
                        Dim dR As DataRow
                        ' Rows are added on demand, so series of different lengths fit; cells past
                        ' the end of a shorter series stay empty.
                        If idataPoint >= _dt.Rows.Count Then
                            dR = _dt.NewRow()
                            _dt.Rows.Add(dR)
                        Else
                            dR = _dt.Rows(idataPoint)
                        End If
                        ' The two newest columns are this series' station and elevation.
                        dR(_dt.Columns.Count - 2) = Math.Round(series.Points(idataPoint).X, ndigit)
                        dR(_dt.Columns.Count - 1) = Math.Round(series.Points(idataPoint).Y, ndigit)
                        If maxRows < _dt.Rows.Count Then maxRows = _dt.Rows.Count
                    Next

                    'add row numbers
                    For iRow As Integer = 0 To maxRows - 1
                        ' Row numbers are rewritten after each series, up to the largest row count
                        ' seen so far.
                        Dim dR As DataRow = _dt.Rows(iRow)
                        dR(0) = iRow + 1
                    Next

                End If

            Next

            dgv.DataSource = _dt
            dgv.RowHeadersWidth = 20
            dgv.Columns(0).Width = 40
            ' Column 1 is there only when a selected series was written to the table.
            If dgv.Columns.Count > 1 Then dgv.Columns(1).Width = 100
            For i As Integer = 2 To dgv.Columns.Count - 1
                dgv.Columns(2).Width = 100
            Next
            If _dateAxis = True AndAlso dgv.Columns.Count > 1 Then dgv.Columns(1).DefaultCellStyle.Format = "ddMMMyyyy HH:mm:ss"
            dgv.ResumeLayout()

        End If
    End Sub

    ''' <summary>
    ''' Tab 1 shows the table. Choosing the first series when none is selected raises
    ''' lstSeries_SelectedIndexChanged, so the table is not empty.
    ''' </summary>
    Private Sub tabcntrl_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabcntrl.SelectedIndexChanged
        If tabcntrl.SelectedIndex = 1 Then
            If lstSeries.SelectedIndex = -1 AndAlso lstSeries.Items.Count > 0 Then
                lstSeries.SelectedIndex = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the current mode, reach, variable or grain class and list selections as a named
    ''' favorite. Type 1 is a time series with RSs; Type 2 is a profile with entry names in
    ''' Profiles; Type 3 is a cross section with river stations in RSs and lstStationsPlotXS entry
    ''' names in Profiles. Entries are stored as list text, which the restore code matches with
    ''' FindString.
    ''' </summary>
    Private Sub cmdAddFavorite_Click(sender As Object, e As EventArgs) Handles cmdAddFavorite.Click
        Dim favorite As New FavoriteSedSettings
        Dim Name As String = InputBox("Name Favorite Plot", "Plot Favorites")
        ' InputBox returns an empty string both for a blank name and for Cancel, so either one
        ' aborts.
        If Name = "" Then
            MsgBox("Name Required for Favorite Plot")
            Exit Sub
        End If
        ' Names must be unique, because the combo and the restore code look favorites up by name.
        For Each sf As FavoriteSedSettings In Favorites
            If sf.Name = Name Then
                MsgBox("A Favorite Plot with that name already exists.")
                Exit Sub
            End If
        Next
        Dim fav As New FavoriteSedSettings
        fav.Name = Name

        Dim VariableNode As TreeNode = Me.tvwVariables.SelectedNode

        Dim variableName As String = Nothing
        Dim grainClassIndex As Integer
        Dim grainclass As String = Nothing

        If rbXS.Checked = False Then
            If VariableNode Is Nothing Then Exit Sub
            ' A grain class is stored both as its tree position and as its text; restore looks the
            ' child up by the key position + 1.
            If VariableNode.Level = 0 Then
                variableName = VariableNode.Text
                grainClassIndex = -1
            Else
                variableName = VariableNode.Parent.Text
                grainClassIndex = VariableNode.Index
                grainclass = VariableNode.Text
            End If
        End If

        Dim GeomNode As TreeNode = Me.tvwGeometry.SelectedNode

        If GeomNode.Level = 0 Then
            MsgBox("Select A Location for Result to Store as Favorite")
            Exit Sub
        End If

        If GeomNode.Level = 0 Then
            MsgBox("Select Reach for Result to Store as Favorite")
            Exit Sub
        End If

        Dim river As String = GeomNode.Parent.Text
        Dim reach As String = GeomNode.Text
        If rbTimeSeries.Checked Then
            fav.Type = 1
            fav.River = river
            fav.Reach = reach
            Dim RSs As String = ""
            Dim xsIndex As Integer = 0
            For Each Index As Integer In GetLVRSandProfilesSelectedIndices()

                Dim RSstr As String = Me.lstRSandProfiles.Items(Index).Text
                If RSs = "" Then RSs = RSstr Else RSs &= "," & RSstr
                ' Each river station must still resolve in the reach; one that does not aborts
                ' without storing the favorite.
                Dim xsRow As DataRow = _results.Geometry.XS.GetXSRow(river, reach, RSstr, 0)

                If xsRow Is Nothing Then
                    MsgBox("Select XS to Store Result as Favorite")
                    Exit Sub
                End If
                fav.RSs.Add(RSstr)
                fav.GrainClassIndex = grainClassIndex
                If grainClassIndex = -1 Then
                    fav.Variable = variableName

                Else
                    fav.Variable = variableName
                    fav.GrainClass = grainclass
                End If
                xsIndex = xsIndex + 1

            Next
        ElseIf rbProfile.Checked Then
            fav.Type = 2

            Dim listOfSelectedIndices = GetLVRSandProfilesSelectedIndices()

            If listOfSelectedIndices.Count = 0 Then
                MsgBox("Select time step(s) for this profile plot")

            End If
            fav.River = river
            fav.Reach = reach

            fav.GrainClassIndex = grainClassIndex
            fav.GrainClass = grainclass
            fav.Variable = variableName

            For Each Index As Integer In listOfSelectedIndices
                Dim RSstr As String = Me.lstRSandProfiles.Items(Index).Text
                fav.Profiles.Add(RSstr)
            Next
        ElseIf rbXS.Checked Then
            fav.Type = 3

            Dim listOfSelectedIndices = GetLVRSandProfilesSelectedIndices()

            If listOfSelectedIndices.Count = 0 Then
                MsgBox("Select time step(s) for this profile plot")

            End If
            fav.River = river
            fav.Reach = reach
            Dim RSs As String = ""

            For Each Index As Integer In listOfSelectedIndices

                Dim RSstr As String = Me.lstRSandProfiles.Items(Index).Text
                If RSs = "" Then RSs = RSstr Else RSs &= "," & RSstr
                Dim xsRow As DataRow = _results.Geometry.XS.GetXSRow(river, reach, RSstr, 0)

                If xsRow Is Nothing Then
                    MsgBox("Select XS to Store Result as Favorite")
                    Exit Sub
                End If
                fav.RSs.Add(RSstr)
                fav.GrainClassIndex = grainClassIndex
                If grainClassIndex = -1 Then
                    fav.Variable = variableName

                Else
                    fav.Variable = variableName
                    fav.GrainClass = grainclass
                End If
            Next

            fav.GrainClassIndex = grainClassIndex
            fav.GrainClass = grainclass
            fav.Variable = variableName

            ' Reads SelectedIndices of lstStationsPlotXS directly for the entries to store.
            For Each Index As Integer In lstStationsPlotXS.SelectedIndices
                Dim RSstr As String = Me.lstStationsPlotXS.Items(Index).Text
                fav.Profiles.Add(RSstr)
            Next

        End If
        ' Added to the shared list and the combo only; it reaches the file when the form closes.
        Favorites.Add(fav)
        Me.cboSedPlotFavorites.Items.Add(fav.Name)
    End Sub
    ''' <summary>
    ''' Linear search by item text, returning the first matching index or -1. In virtual mode each
    ''' Items(i) read asks the list's RetrieveVirtualItem handler for that row, so the list's mode
    ''' and size must already match the favorite.
    ''' </summary>
    Private Function FindString(lstView As ListView, match As String) As Integer
        For i As Integer = 0 To lstView.Items.Count - 1
            If lstView.Items(i).Text = match Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Restores a favorite by name: selects its reach, clears the list selection, checks the mode's
    ''' radio button and reselects the stored entries by text. Each step raises the same events a
    ''' user click would, so the plot is rebuilt along the way and ends up showing the favorite.
    ''' </summary>
    Private Sub cboSedPlotFavorites_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSedPlotFavorites.SelectedIndexChanged
        Dim fav As FavoriteSedSettings = Nothing
        For Each favcheck As FavoriteSedSettings In Favorites
            If favcheck.Name = Me.cboSedPlotFavorites.SelectedItem.ToString Then
                fav = favcheck
                Exit For
            End If
        Next
        If fav Is Nothing Then
            MsgBox("Did not Find Favorite")
            Exit Sub
        End If

        ' TreeNodeCollection.Find matches node Name keys, not Text, so this relies on the geometry
        ' tree keying river and reach nodes by name. With no match the form is left unchanged.
        Dim nodesr As TreeNode() = Me.tvwGeometry.Nodes.Find(fav.River, False)
        If nodesr.Length = 0 Then Exit Sub
        Dim noderch As TreeNode() = nodesr(0).Nodes.Find(fav.Reach, False)
        If noderch.Length = 0 Then Exit Sub


        ' Selecting the reach raises tvwGeometry_AfterSelect, which sizes the lists for this reach
        ' before entries are matched.
        Me.tvwGeometry.SelectedNode = noderch(0)

        'select RSs
        'remove all selections
        For Each i As Integer In GetLVRSandProfilesSelectedIndices()

            Me.lstRSandProfiles.Items(i).Selected = False

        Next

        ' Checking the radio button raises ModeChanged only when the mode actually changes; for
        ' type 1 the list already holds this reach's stations either way.
        If fav.Type = 1 Then ' timeseries mode
            Me.rbTimeSeries.Checked = True

            For Each RS As String In fav.RSs
                Dim index As Integer = FindString(Me.lstRSandProfiles, RS)
                If index <> -1 Then
                    lstRSandProfiles.Items(index).Selected = True
                End If
            Next
            Dim noder2 As TreeNode() = Me.tvwVariables.Nodes.Find(fav.Variable, False)
            If noder2.Length = 0 Then Exit Sub
            If fav.GrainClassIndex = -1 Then
                tvwVariables.SelectedNode = noder2(0)
            Else
                Dim grainClassNumber As Integer = fav.GrainClassIndex + 1
                ' Grain-class children are found by a key equal to the stored index plus 1, so
                ' index 0 looks for key "1".
                Dim noderGrainClass As TreeNode() = noder2(0).Nodes.Find(grainClassNumber.ToString, False)
                If noderGrainClass.Length <> 0 Then
                    tvwVariables.SelectedNode = noderGrainClass(0)
                End If
            End If
        ElseIf fav.Type = 2 Then 'Profile mode
            Me.rbProfile.Checked = True

            'pick the variable
            Dim noder2 As TreeNode() = Me.tvwVariables.Nodes.Find(fav.Variable, False)
            If noder2.Length <> 0 Then
                If fav.GrainClassIndex = -1 Then
                    tvwVariables.SelectedNode = noder2(0)
                Else
                    Dim grainClassNumber As Integer = fav.GrainClassIndex + 1
                    Dim noderGrainClass As TreeNode() = noder2(0).Nodes.Find(grainClassNumber.ToString, False)
                    If noderGrainClass.Length = 0 Then Exit Sub
                    tvwVariables.SelectedNode = noderGrainClass(0)

                End If
                'select profiles
                For Each prof As String In fav.Profiles
                    Dim index As Integer = FindString(Me.lstRSandProfiles, prof)
                    If index <> -1 Then
                        lstRSandProfiles.Items(index).Selected = True
                    End If
                Next
            End If
        ElseIf fav.Type = 3 Then ' xs mode
            ' Cross-section favorites select the lstStationsPlotXS entries first, then the river
            ' stations. Each selection change replots through the list handlers.
            Me.rbXS.Checked = True
            For Each prof As String In fav.Profiles
                Dim index As Integer = FindString(Me.lstStationsPlotXS, prof)
                If index <> -1 Then
                    lstStationsPlotXS.Items(index).Selected = True
                End If
            Next
            For Each RS As String In fav.RSs
                Dim index As Integer = FindString(Me.lstRSandProfiles, RS)
                If index <> -1 Then
                    lstRSandProfiles.Items(index).Selected = True
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Only the in-memory list and the combo are emptied. SaveFavorites writes nothing for an empty
    ''' list, so the file on disk keeps its entries.
    ''' </summary>
    Private Sub cmdClearFavorites_Click(sender As Object, e As EventArgs) Handles cmdClearFavorites.Click
        Favorites.Clear()
        Me.cboSedPlotFavorites.Items.Clear()

    End Sub


    Private Sub SedimentPlot_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

    End Sub

    ''' <summary>
    ''' Toggles animation in cross-section and profile modes only. Play creates a new Forms timer
    ''' whose interval is 1000 / rate milliseconds, so the default rate of 5 gives 200 ms per step.
    ''' Pause only clears _isAnimating, and the running timer stops itself on its next tick.
    ''' </summary>
    Private Sub CmdPlay_Click(sender As Object, e As EventArgs) Handles CmdPlay.Click

        If Me.rbXS.Checked = True Or Me.rbProfile.Checked = True Then
            If _isAnimating = False Then

                Dim playTimer As New Windows.Forms.Timer
                _isAnimating = True
                CmdPlay.Text = "Pause"

                ' txtPlayRate must hold a number; Convert.ToSingle throws otherwise.
                playTimer.Interval = 1000 / System.Convert.ToSingle(txtPlayRate.Text)
                AddHandler playTimer.Tick, AddressOf timerTick
                playTimer.Start()
            Else
                _isAnimating = False
                CmdPlay.Text = "Play"

            End If
        End If



    End Sub

    ''' <summary>
    ''' Advances the selection one row per tick: the first selected row is deselected, the next row
    ''' is selected, and PlotData redraws. With nothing selected, it moves from row 0 to row 1. On
    ''' the last row the timer stops and animation ends; other selected rows are left as they are.
    ''' </summary>
    Private Sub timerTick(ByVal myObject As Object,
    ByVal myEventArgs As EventArgs)
        Dim TmrObj As Windows.Forms.Timer = CType(myObject, Windows.Forms.Timer)

        If Me._isAnimating = False Then
            ' This is how Pause ends a timer created by an earlier Play.
            TmrObj.Stop()
            Exit Sub
        End If
        If rbXS.Checked Then
            Dim selected As List(Of Integer) = GetLVXSSelectedIndices()
            Dim ind As Integer
            If selected.Count = 0 Then ind = 0 Else ind = selected.First
            If ind = lstStationsPlotXS.Items.Count - 1 Then
                TmrObj.Stop()
                Me._isAnimating = False
                Exit Sub
            End If
            If ind = -1 Then ind = 0
            lstStationsPlotXS.Items(ind).Selected = False
            lstStationsPlotXS.Items(ind + 1).Selected = True
            PlotData()
        ElseIf rbProfile.Checked Then
            Dim selected As List(Of Integer) = GetLVRSandProfilesSelectedIndices()
            Dim ind As Integer
            If selected.Count = 0 Then ind = 0 Else ind = selected.First
            If ind = lstRSandProfiles.Items.Count - 1 Then
                TmrObj.Stop()
                Me._isAnimating = False
                Exit Sub
            End If
            If ind = -1 Then ind = 0
            lstRSandProfiles.Items(ind).Selected = False
            lstRSandProfiles.Items(ind + 1).Selected = True

            PlotData()
        End If

    End Sub


    Private Sub BindingNavigatorMoveNextItem_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub txtPlayRate_TextChanged(sender As Object, e As EventArgs) Handles txtPlayRate.TextChanged

    End Sub

    ''' <summary>
    ''' Toggling the water-surface box rebuilds the whole plot, since LoadXS reads ckWSE while
    ''' adding series.
    ''' </summary>
    Private Sub ckWSE_CheckedChanged(sender As Object, e As EventArgs) Handles ckWSE.CheckedChanged
        PlotData()
    End Sub
#End Region
End Class
