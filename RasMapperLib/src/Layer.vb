Imports System.ComponentModel
Imports System.IO
Imports System.Xml

''' <summary>
''' Base of every map layer. A layer is a TreeNode of the RAS Mapper tree: it carries its context
''' menu (Zoom to Layer, Edit Layer/Stop Editing, Properties, Export, Remove), its symbology and
''' properties window, its place in the .rasmap XML (XMLSave/XMLLoad and the shared loaders that
''' rebuild layers from a .rasmap), the factory that makes a layer for a file (FromFiles), and the
''' edit session (StartEditing/StopEditing).
''' </summary>
Public MustInherit Class Layer
    Inherits TreeNode

#Region " Fields "

    Protected Const XMLLayerTag As String = "Layer"
    Protected Const XMLLayerNameAttr As String = "Name"
    Protected Const XMLLayerTypeAttr As String = "Type"
    Protected Const XMLFilenameAttr As String = "Filename"
    Protected Const XMLCheckedAttr As String = "Checked"
    Protected Const XMLExpandedAttr As String = "Expanded"
    Protected Const XMLPlotOptionsTag As String = "PlotOptions"
    Protected Const XMLPlotOptionTag As String = "PlotOption"

    Public Const SourceFileDoesntExistMessage As String = "Source file does not exist."

    ''' <summary>
    ''' Extent in the project projection. Nothing means not computed yet; the Extent getters of the
    ''' subclasses fill it on demand.
    ''' </summary>
    Protected _extent As Extent = Nothing
    Protected _nativeExtent As Extent = Nothing
    Protected _projectedLocalExtent As Extent = Nothing
    Protected _lastKnownExtent As Extent = Nothing

    ''' <summary>
    ''' The Export and Properties items of the context menu, rebuilt each time the menu opens, so
    ''' that subclasses can add to them or rename them in LoadContextMenuItems.
    ''' </summary>
    Protected _mnuExport As ToolStripMenuItem
    Protected _mnuPropertiesTSI As ToolStripMenuItem

    Protected _frmProperties As LayerProperties = Nothing

    Private _sourceFilename As String = ""
    Private _errorMessage As String = ""
    Private _symbology As Symbology = Nothing
    Private _isEditing As Boolean = False
    Private _availablePlotOptions As PlotOptionCollection = Nothing
    Private _selectedPlotOptions As PlotOptionCollection = Nothing
    Private _drawNodeTextSize As Size = Size.Empty

#End Region

#Region " Constructors "

    Public Sub New()
        Me.New("")
    End Sub

    Public Sub New(name As String)
        MyBase.New()
        InitializeLayer(name)
    End Sub

    ''' <summary>
    ''' The filename is stored without raising OnSourceFilenameChanged, because the subclass is not
    ''' constructed yet.
    ''' </summary>
    Public Sub New(name As String, filename As String)
        MyBase.New()
        If filename IsNot Nothing Then _sourceFilename = filename
        InitializeLayer(name)
    End Sub

    Private Sub InitializeLayer(name As String)
        If name Is Nothing Then name = ""
        Me.Name = name
        Me.Text = name
        If _canMakeMenus.Value Then
            Me.ContextMenuStrip = New ContextMenuStrip
            AddHandler Me.ContextMenuStrip.Opening, AddressOf LoadContextMenuItems
        End If
    End Sub

    ''' <summary>
    ''' Layers are also made by programs without a window (RasProcess commands, FiaTools), where
    ''' Windows Forms controls cannot be created (no display under Mono); such layers get no
    ''' context menu. Tried once per process.
    ''' </summary>
    Private Shared ReadOnly _canMakeMenus As New Lazy(Of Boolean)(
        Function()
            Try
                Using cms As New ContextMenuStrip
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function)

#End Region

#Region " Names "

    ''' <summary>
    ''' The tree keeps Name and Text equal, so lookups by key follow the shown label.
    ''' </summary>
    Public Sub SetDisplayName(name As String)
        Me.Name = name
        Me.Text = name
    End Sub

    ''' <summary>
    ''' Names of the nodes above the layer, nearest first, joined by "|" ("" at the top). With the
    ''' layer's name it tells apart layers of the same name in different places of the tree.
    ''' </summary>
    Public Overridable Function GetParentIdentifiers() As String
        Dim names As New List(Of String)
        Dim par As TreeNode = Me.Parent
        While par IsNot Nothing
            names.Add(par.Name)
            par = par.Parent
        End While
        Return String.Join("|", names)
    End Function

    Public ReadOnly Property LayerName As String
        Get
            Return Me.Name
        End Get
    End Property

    ''' <summary>
    ''' Name given to a layer of this kind when none is known (for example in the .rasmap).
    ''' </summary>
    Public Overridable ReadOnly Property DefaultLayerName As String
        Get
            Return "Layer"
        End Get
    End Property

    ''' <summary>
    ''' Asks for the name of a new layer under parent, proposing defaultName (made unique). False
    ''' when cancelled; a name that a sibling already has is asked again. An empty name is
    ''' returned as given.
    ''' </summary>
    Public Shared Function TryNamePrompt(parent As TreeNode, defaultName As String, ByRef newName As String) As Boolean
        Dim name As String = GetDefaultNonDuplicateName(parent, defaultName)
        Do
            Dim fInput As New ShowGetInput
            fInput.Text = "Layer Name"
            fInput.lblMessage.Text = "Provide a unique name for the new layer"
            fInput.txtInput.Text = name
            fInput.ShowDialog()
            If Not fInput._result Then Return False
            name = fInput.txtInput.Text.Trim
            If String.IsNullOrEmpty(name) OrElse parent Is Nothing OrElse Not NameExistsUnder(parent.Nodes, name, Nothing) Then
                newName = name
                Return True
            End If
            MessageBox.Show("A layer named '" & name & "' already exists.", "Layer Name", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Loop
    End Function

    ''' <summary>
    ''' Returns name itself when no child of parent (other than exclude) has it, otherwise the first
    ''' free "name (1)", "name (2)" ...
    ''' </summary>
    Public Shared Function GetDefaultNonDuplicateName(parent As TreeNode, name As String, Optional exclude As TreeNode = Nothing) As String
        If parent Is Nothing Then Return name
        If Not NameExistsUnder(parent.Nodes, name, exclude) Then Return name
        Dim i As Integer = 1
        Do While NameExistsUnder(parent.Nodes, name & " (" & i.ToString & ")", exclude)
            i += 1
        Loop
        Return name & " (" & i.ToString & ")"
    End Function

    Private Shared Function NameExistsUnder(nodes As TreeNodeCollection, name As String, exclude As TreeNode) As Boolean
        For Each n As TreeNode In nodes
            If n Is exclude Then Continue For
            If String.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

#End Region

#Region " Capabilities (overridable) "

    ''' <summary>
    ''' The top-level group a new layer of this kind goes into (see RASMapper.AddFiles).
    ''' </summary>
    Public Overridable ReadOnly Property BaseGroupType As Type
        Get
            Return GetType(MapLayersGroup)
        End Get
    End Property

    Public Overridable ReadOnly Property AllowEditing As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property CanEdit As Boolean
        Get
            Return AllowEditing
        End Get
    End Property

    Public Overridable ReadOnly Property AllowNameToChange As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property CanRename As Boolean
        Get
            Return AllowNameToChange
        End Get
    End Property

    Public Overridable ReadOnly Property AllowRemove As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property CanRemove As Boolean
        Get
            Return AllowRemove
        End Get
    End Property

    Public Overridable ReadOnly Property AllowMoveToAnotherLevel As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            Return AllowMoveToAnotherLevel
        End Get
    End Property

    Public Overridable ReadOnly Property CanMoveWithinLevel As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property CanChangeCheck As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property CanZoomToLayer As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property AllowZoomToLayerMenuOption As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' True for layers that are parts of a bigger layer (a geometry, a structure): Edit Layer and
    ''' Stop Editing on such a layer act on its parent.
    ''' </summary>
    Public Overridable ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True for layers whose data lives in the parent's file; their filename is not saved in the
    ''' .rasmap.
    ''' </summary>
    Public Overridable ReadOnly Property UsesParentSourceFilename As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property RefreshOnNodeSelection As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property CanExportAsShapefile As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property CanExportAsPoints As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property CanLabelFeatures As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property CanRenderWithSiblings As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Text of the Properties item of the context menu.
    ''' </summary>
    Public Overridable ReadOnly Property LayerPropertiesText As String
        Get
            Return "Layer Properties ..."
        End Get
    End Property

    Public Overridable ReadOnly Property ShowRasterSourcesPropertyTab As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property AutoUpdateOnSourceFileChange As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A layer made by a debug tool; debug-only menu items are offered on it.
    ''' </summary>
    Public Property IsDebugLayer As Boolean = False

    ''' <summary>
    ''' Layers that set this are painted first, beneath every other layer (see RASMapper).
    ''' </summary>
    Public Property PaintAtBottomHack As Boolean = False

#End Region

#Region " Source file "

    Public Property ErrorMessage As String
        Get
            Return _errorMessage
        End Get
        Set(value As String)
            _errorMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Full path of the file the layer shows. Setting a different name raises
    ''' OnSourceFilenameChanged with the old one. A layer that UsesParentSourceFilename and has no
    ''' name of its own gives its parent layer's file.
    ''' </summary>
    Public Overridable Property SourceFilename As String
        Get
            If String.IsNullOrEmpty(_sourceFilename) AndAlso UsesParentSourceFilename AndAlso TypeOf Me.Parent Is Layer Then Return DirectCast(Me.Parent, Layer).SourceFilename
            Return _sourceFilename
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            Dim oldName As String = _sourceFilename
            _sourceFilename = value
            If Not String.Equals(oldName, value, StringComparison.OrdinalIgnoreCase) Then
                OnSourceFilenameChanged(oldName)
            End If
        End Set
    End Property

    Protected Overridable Sub OnSourceFilenameChanged(oldName As String)
        _extent = Nothing
        _nativeExtent = Nothing
        _projectedLocalExtent = Nothing
    End Sub

    Public Function SourceFileExists() As Boolean
        If String.IsNullOrEmpty(SourceFilename) Then Return False
        Return File.Exists(SourceFilename)
    End Function

    ''' <summary>
    ''' Last write time of the source file, Date.MinValue when there is none.
    ''' </summary>
    Public ReadOnly Property SourceFileDate As Date
        Get
            If Not SourceFileExists() Then Return Date.MinValue
            Return File.GetLastWriteTime(SourceFilename)
        End Get
    End Property

    Public Overridable Function DateLastModified() As DateTime
        Return SourceFileDate
    End Function

    ''' <summary>
    ''' DateLastModified in the DSS date format stored in HDF5 files, "" when there is no date.
    ''' </summary>
    Public ReadOnly Property DateLastModifiedString As String
        Get
            Dim dt As Date = DateLastModified()
            If dt = Date.MinValue Then Return ""
            Return Global.RasMapperLib.Utility.DSS.ConvertToDSSDateTime(dt)
        End Get
    End Property

    ''' <summary>
    ''' SourceFileDate in the DSS date format stored in HDF5 files, "" when there is no file.
    ''' </summary>
    Public ReadOnly Property SourceFileDateString As String
        Get
            Dim dt As Date = SourceFileDate
            If dt = Date.MinValue Then Return ""
            Return Global.RasMapperLib.Utility.DSS.ConvertToDSSDateTime(dt)
        End Get
    End Property

    ''' <summary>
    ''' Every file the layer is built from (its own source file by default).
    ''' </summary>
    Public Overridable Function GetAllSourceFiles() As List(Of String)
        Dim files As New List(Of String)
        If Not String.IsNullOrEmpty(SourceFilename) Then files.Add(SourceFilename)
        Return files
    End Function

    Public Overridable Function GetAllAvailableSourceFiles() As List(Of String)
        Return GetAllSourceFiles().Where(Function(f) File.Exists(f)).ToList
    End Function

    ''' <summary>
    ''' Files (such as .vrt) that only point at other files.
    ''' </summary>
    Public Overridable Function GetAllVirtualizingFiles() As List(Of String)
        Return New List(Of String)
    End Function

    Public Overridable Function AllSourceFilesExist() As Boolean
        Return GetAllSourceFiles().All(Function(f) File.Exists(f))
    End Function

    Public Overridable Function GetLayersThatDependOnMe() As List(Of Layer)
        Return New List(Of Layer)
    End Function

    ''' <summary>
    ''' True when the layer has data that can be imported or stored: data in the given HDF5 file,
    ''' or an existing source file.
    ''' </summary>
    Public Overridable Function LayerHasData(Optional hr As H5Assist.H5Reader = Nothing) As Boolean
        If hr IsNot Nothing Then Return True
        Return SourceFileExists()
    End Function

    ''' <summary>
    ''' Opens the folder of the source file in the file explorer.
    ''' </summary>
    Public Sub mnuOpenFolderInWindowsExplorer()
        If String.IsNullOrEmpty(SourceFilename) Then Return
        Dim folder As String = Path.GetDirectoryName(SourceFilename)
        If Not Directory.Exists(folder) Then Return
        Try
            Process.Start(folder)
        Catch ex As Exception
            MessageBox.Show("Could not open " & folder & ": " & ex.Message)
        End Try
    End Sub

#End Region

#Region " Extents "

    ''' <summary>
    ''' Extent of the layer in the project projection; Nothing when unknown.
    ''' </summary>
    Public Overridable ReadOnly Property Extent As Extent
        Get
            Return _extent
        End Get
    End Property

    Public Overridable ReadOnly Property NativeExtent As Extent
        Get
            If _nativeExtent Is Nothing Then Return Extent
            Return _nativeExtent
        End Get
    End Property

    Public Overridable ReadOnly Property NativeProjection As Geospatial.GDALAssist.Projection
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region " Symbology and plot options "

    ''' <summary>
    ''' The user's default symbology for this layer type until one is set.
    ''' </summary>
    Public Overridable Property Symbology As Symbology
        Get
            If _symbology Is Nothing Then
                _symbology = Symbology.GetUserDefinedSymbology(Me)
            End If
            Return _symbology
        End Get
        Set(value As Symbology)
            _symbology = value
            OnSymbologyChanged()
        End Set
    End Property

    Protected Overridable Sub OnSymbologyChanged()
        ResetBitmap = True
    End Sub

    Public Overridable Property SurfaceFill As ISurfaceFill
        Get
            Return Symbology?.SurfaceFill
        End Get
        Set(value As ISurfaceFill)
            Symbology = Symbology.GetModified(value)
        End Set
    End Property

    Public Property ContourProperties As ContourProperties
        Get
            Return Symbology.ContourProperties
        End Get
        Set(value As ContourProperties)
            Symbology = Symbology.GetModified(value)
        End Set
    End Property

    Public Property HillshadeProperties As HillshadeProperties
        Get
            Return Symbology.HillshadeProperties
        End Get
        Set(value As HillshadeProperties)
            Symbology = Symbology.GetModified(value)
        End Set
    End Property

    Public Sub ChangeSymbology(newPointSymbol As PointSymbol)
        Symbology = Symbology.GetModified(newPointSymbol)
    End Sub

    Public Sub ChangeSymbology(newPen As Pen)
        Symbology = Symbology.GetModified(newPen)
    End Sub

    Public Overridable Sub ResetDefaultSymbology()
        Symbology = Symbology.GetDefaultSymbology(Me.GetType())
    End Sub

    ''' <summary>
    ''' False shows the layer in the tree by its name alone, without the parameters that describe
    ''' it (as the options' tree of default fills does).
    ''' </summary>
    Public Property UseParameters As Boolean = True

    Public Overridable ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property UsesPen As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property UsesBrush As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property UsesPointSymbol As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Set when the symbology or the data changed, so that a cached picture of the layer must be
    ''' drawn again.
    ''' </summary>
    Public Property ResetBitmap As Boolean = True

    ''' <summary>
    ''' Options this kind of layer can draw, shown as check boxes in the properties window.
    ''' </summary>
    Public Overridable Function GetStaticPlotOptions() As List(Of PlotOption)
        Return New List(Of PlotOption)
    End Function

    ''' <summary>
    ''' Options switched on for a new layer.
    ''' </summary>
    Public Overridable Function GetDefaultPlotOptions() As List(Of PlotOption)
        Return New List(Of PlotOption)
    End Function

    Public Property AvailablePlotOptions As PlotOptionCollection
        Get
            If _availablePlotOptions Is Nothing Then
                _availablePlotOptions = New PlotOptionCollection
                Dim opts As List(Of PlotOption) = GetStaticPlotOptions()
                If opts IsNot Nothing Then
                    For Each po In opts
                        _availablePlotOptions.Add(po)
                    Next
                End If
            End If
            Return _availablePlotOptions
        End Get
        Set(value As PlotOptionCollection)
            _availablePlotOptions = value
        End Set
    End Property

    Public Property SelectedPlotOptions As PlotOptionCollection
        Get
            If _selectedPlotOptions Is Nothing Then
                _selectedPlotOptions = New PlotOptionCollection
                Dim opts As List(Of PlotOption) = GetDefaultPlotOptions()
                If opts IsNot Nothing Then
                    For Each po In opts
                        _selectedPlotOptions.Add(po)
                    Next
                End If
            End If
            Return _selectedPlotOptions
        End Get
        Set(value As PlotOptionCollection)
            _selectedPlotOptions = value
        End Set
    End Property

    ''' <summary>
    ''' Lets the user change the symbology in a dialog; True when it changed. The base edits the
    ''' surface fill of layers that use one, and opens the properties window for the others.
    ''' </summary>
    Public Overridable Function ModifySymbologyShowDialog(Optional ownerForm As Form = Nothing) As Boolean
        If UsesSurfaceFill AndAlso SurfaceFill IsNot Nothing Then Return ShowDialogSurfaceFillWindow(ownerForm)
        ShowPropertiesWindow(LayerProperties.LayerPropertyTab.SymbologyTab)
        Return False
    End Function

    ''' <summary>
    ''' Edits the surface fill in the surface fill dialog; True when the user pressed OK.
    ''' </summary>
    Public Function ShowDialogSurfaceFillWindow(Optional ownerForm As Form = Nothing) As Boolean
        If ownerForm Is Nothing Then ownerForm = SharedData.RasMapper
        If SurfaceFill Is Nothing Then Return False
        Dim dlg As New SetSurfaceFill(SurfaceFill, False)
        If ownerForm IsNot Nothing Then Global.RasMapperLib.Utilities.Form.PositionDialog(ownerForm, dlg)
        If DialogResult.OK = dlg.ShowDialog(ownerForm) Then
            SurfaceFill = dlg.GetSurfaceFill
            Return True
        End If
        Return False
    End Function

#End Region

#Region " Rendering "

    ''' <summary>
    ''' Draws the layer on the map. The map draws with a Graphics, while some layers are written
    ''' against the IGraphics surface: each overload hands on to the other one when only that one
    ''' is overridden below Layer (never back again). The base draws nothing (container layers).
    ''' </summary>
    Public Overridable Sub PlotLayer(plot As Plot, g As Graphics)
        If _handingOn = 0 AndAlso OverridesBelowLayer("PlotLayer", GetType(Geospatial.Rendering.IGraphics)) Then
            _handingOn += 1
            Try
                PlotLayer(plot, Geospatial.Rendering.IGraphics.ConvertGraphics(g))
            Finally
                _handingOn -= 1
            End Try
        End If
    End Sub

    Public Overridable Sub PlotLayer(plot As Plot, g As Geospatial.Rendering.IGraphics)
        If g Is Nothing Then Return
        If _handingOn = 0 AndAlso OverridesBelowLayer("PlotLayer", GetType(Graphics)) Then
            _handingOn += 1
            Try
                PlotLayer(plot, g.Graphics)
            Finally
                _handingOn -= 1
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Above zero while a call is handed on from one drawing overload to the other, so that the
    ''' base of the other overload (reached through MyBase) does not hand it back.
    ''' </summary>
    Private _handingOn As Integer = 0

    Private Shared ReadOnly _overridesBelowLayer As New Concurrent.ConcurrentDictionary(Of String, Boolean)

    ''' <summary>
    ''' True when the layer's class, or one of its bases below Layer, overrides the overload of the
    ''' named member whose second parameter has the given type.
    ''' </summary>
    Private Function OverridesBelowLayer(memberName As String, secondParameterType As Type) As Boolean
        Dim t As Type = Me.GetType()
        Return _overridesBelowLayer.GetOrAdd(t.FullName & "|" & memberName & "|" & secondParameterType.Name,
            Function(key)
                For Each m In t.GetMethods(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
                    If m.Name <> memberName OrElse m.DeclaringType Is GetType(Layer) Then Continue For
                    Dim ps = m.GetParameters()
                    If ps.Length > 1 AndAlso ps(1).ParameterType Is secondParameterType Then Return True
                Next
                Return False
            End Function)
    End Function

    ''' <summary>
    ''' Return True when the layer has drawn its children itself, so the tree walk skips them.
    ''' </summary>
    Public Overridable Function PlotChildrenOverride(plot As Plot, g As Graphics) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Called as the mouse moves over the map; True when the layer wants HighlightPaint to run.
    ''' </summary>
    Public Overridable Function HighlightMouseMove(row As Integer, col As Integer, point As PointM, nearDistance As Double) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Draws the highlight of what is under the mouse; True when something was drawn. Hands on to
    ''' the IGraphics overload like PlotLayer.
    ''' </summary>
    Public Overridable Function HighlightPaint(plot As Plot, g As Graphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        If _handingOn = 0 AndAlso OverridesBelowLayer("HighlightPaint", GetType(Geospatial.Rendering.IGraphics)) Then
            _handingOn += 1
            Try
                Return HighlightPaint(plot, Geospatial.Rendering.IGraphics.ConvertGraphics(g), row, col, point, nearDistance, balloonText)
            Finally
                _handingOn -= 1
            End Try
        End If
        Return False
    End Function

    Public Overridable Function HighlightPaint(plot As Plot, g As Geospatial.Rendering.IGraphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        If g Is Nothing Then Return False
        If _handingOn = 0 AndAlso OverridesBelowLayer("HighlightPaint", GetType(Graphics)) Then
            _handingOn += 1
            Try
                Return HighlightPaint(plot, g.Graphics, row, col, point, nearDistance, balloonText)
            Finally
                _handingOn -= 1
            End Try
        End If
        Return False
    End Function

    Public Overridable Function GetBalloonText(row As Integer, col As Integer, point As PointM, nearDistance As Double) As String
        Return ""
    End Function

    ''' <summary>
    ''' Adds this layer's items to the map's right-click menu at a point.
    ''' </summary>
    Public Overridable Sub RightClickContextMenuStripItems(row As Integer, col As Integer, point As PointM, nearDistance As Double, cms As ContextMenuStrip)
    End Sub

    Public Overridable Function SetSelection(pointM As PointM, nearDistance As Double, selectionMode As SelectionMode, ByRef layerNeedsRedraw As Boolean) As Boolean
        layerNeedsRedraw = False
        Return False
    End Function

    Public Overridable Function SetSelection(ext As Extent, selectionMode As SelectionMode, selectionRange As SelectionRange, ByRef layerNeedsRedraw As Boolean) As Boolean
        layerNeedsRedraw = False
        Return False
    End Function

#End Region

#Region " Tree node drawing "

    ''' <summary>
    ''' Size of the text drawn by the last DrawNodeText, so that icons can be placed after it.
    ''' </summary>
    Public ReadOnly Property DrawNodeTextSize As Size
        Get
            Return _drawNodeTextSize
        End Get
    End Property

    ''' <summary>
    ''' Draws the node in the tree. With no Graphics (a redraw asked by code), it draws on the tree
    ''' view itself.
    ''' </summary>
    Public Sub DrawNode(Optional g As Graphics = Nothing)
        If Me.TreeView Is Nothing OrElse Not Me.TreeView.IsHandleCreated Then Return
        If g Is Nothing Then
            Using gTree As Graphics = Me.TreeView.CreateGraphics()
                Dim b As Rectangle = Me.Bounds
                Using br As New SolidBrush(Me.TreeView.BackColor)
                    gTree.FillRectangle(br, b.Left, b.Top, Me.TreeView.ClientSize.Width - b.Left, b.Height)
                End Using
                DrawNodeInternal(gTree)
            End Using
        Else
            DrawNodeInternal(g)
        End If
    End Sub

    ''' <summary>
    ''' The base draws the name, an editing pencil while editing, and the symbology of a node
    ''' whose parents are all checked.
    ''' </summary>
    Protected Overridable Sub DrawNodeInternal(g As Graphics)
        If Not Me.IsVisible Then Return
        DrawNodeText(g, Me.Text)
        If NodeAndAllParentsChecked() Then DrawNodeSymbology(g)
        If _isEditing Then DrawEditingPencil(g)
    End Sub

    ''' <summary>
    ''' Draws text on the node's row (highlighted when selected) and records its size.
    ''' </summary>
    Protected Sub DrawNodeText(g As Graphics, text As String)
        If g Is Nothing OrElse Me.TreeView Is Nothing Then Return
        Dim tv As TreeView = Me.TreeView
        Dim font As Font = If(Me.NodeFont, tv.Font)
        Dim sz As Size = TextRenderer.MeasureText(g, text, font)
        Dim b As Rectangle = Me.Bounds
        Dim r As New Rectangle(b.Left, b.Top, sz.Width, b.Height)
        Dim selected As Boolean = (tv.SelectedNode Is Me)
        Dim back As Color = If(selected, SystemColors.Highlight, tv.BackColor)
        Dim fore As Color = If(selected, SystemColors.HighlightText, If(Me.ForeColor.IsEmpty, tv.ForeColor, Me.ForeColor))
        If Not String.IsNullOrEmpty(ErrorMessage) AndAlso Not selected Then fore = Color.Red
        Using br As New SolidBrush(back)
            g.FillRectangle(br, r)
        End Using
        TextRenderer.DrawText(g, text, font, r, fore, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.NoPadding)
        _drawNodeTextSize = sz
    End Sub

    ''' <summary>
    ''' The box right of the node text where the symbology (legend) is drawn.
    ''' </summary>
    Public Function GetNodeSymbologyRectangle() As Rectangle
        Dim b As Rectangle = Me.Bounds
        Dim textWidth As Integer = _drawNodeTextSize.Width
        If textWidth = 0 AndAlso Me.TreeView IsNot Nothing Then
            textWidth = TextRenderer.MeasureText(Me.Text, If(Me.NodeFont, Me.TreeView.Font)).Width
        End If
        Dim height As Integer = Math.Max(b.Height - 4, 4)
        Return New Rectangle(b.Left + textWidth + 4, b.Top + 2, 40, height)
    End Function

    ''' <summary>
    ''' Legend of the surface fill, or a sample of the brush, pen and point symbol.
    ''' </summary>
    Protected Sub DrawNodeSymbology(g As Graphics)
        If g Is Nothing Then Return
        Dim sym As Symbology = Me.Symbology
        If sym Is Nothing Then Return
        Dim r As Rectangle = GetNodeSymbologyRectangle()
        If UsesSurfaceFill Then
            If SurfaceFill IsNot Nothing Then SurfaceFill.PlotLegend(g, r, True, True, False)
            Return
        End If
        If UsesBrush AndAlso sym.PolygonBrush IsNot Nothing Then
            Dim box As New Rectangle(r.Left, r.Top, Math.Min(r.Width, 20), r.Height - 1)
            g.FillRectangle(sym.PolygonBrush, box)
            If UsesPen AndAlso sym.Pen IsNot Nothing Then g.DrawRectangle(sym.Pen, box)
        ElseIf UsesPen AndAlso sym.Pen IsNot Nothing Then
            Dim y As Integer = r.Top + r.Height \ 2
            g.DrawLine(sym.Pen, r.Left, y, r.Left + Math.Min(r.Width, 20), y)
        End If
        If UsesPointSymbol AndAlso sym.PointSymbol IsNot Nothing Then
            sym.PointSymbol.Plot(g, New Rectangle(r.Left, r.Top, Math.Min(r.Width, 20), r.Height))
        End If
    End Sub

    ''' <summary>
    ''' Pencil icon after the symbology box, shown while the layer is being edited.
    ''' </summary>
    Protected Sub DrawEditingPencil(g As Graphics)
        If g Is Nothing Then Return
        Dim r As Rectangle = GetNodeSymbologyRectangle()
        Using icon As Bitmap = My.Resources.edit_xy
            If icon Is Nothing Then Return
            g.DrawImage(icon, New Rectangle(r.Right + 2, r.Top, r.Height, r.Height))
        End Using
    End Sub

    ''' <summary>
    ''' Checks this node and every node above it.
    ''' </summary>
    Public Sub CheckAllTheWayUp()
        Dim n As TreeNode = Me
        While n IsNot Nothing
            If Not n.Checked Then n.Checked = True
            n = n.Parent
        End While
    End Sub

    ''' <summary>
    ''' Draws text in a yellow box with a border on the map, its upper-left corner at (x, y) and
    ''' kept inside the drawing surface when it would run off the right or bottom edge.
    ''' </summary>
    Public Shared Sub DrawBalloonText(g As Graphics, y As Integer, x As Integer, text As String)
        If g Is Nothing OrElse String.IsNullOrEmpty(text) Then Return
        Using font As New Font(FontFamily.GenericSansSerif, 8.25F)
            Dim sz As SizeF = g.MeasureString(text, font)
            Dim w As Integer = CInt(Math.Ceiling(sz.Width)) + 6
            Dim h As Integer = CInt(Math.Ceiling(sz.Height)) + 4
            Dim left As Integer = x + 12
            Dim top As Integer = y + 12
            Dim bounds As RectangleF = g.VisibleClipBounds
            If left + w > bounds.Right Then left = CInt(bounds.Right) - w - 1
            If top + h > bounds.Bottom Then top = CInt(bounds.Bottom) - h - 1
            If left < 0 Then left = 0
            If top < 0 Then top = 0
            Dim r As New Rectangle(left, top, w, h)
            Using br As New SolidBrush(Color.FromArgb(240, 255, 255, 225))
                g.FillRectangle(br, r)
            End Using
            g.DrawRectangle(Pens.DimGray, r)
            g.DrawString(text, font, Brushes.Black, left + 3, top + 2)
        End Using
    End Sub

    ''' <summary>
    ''' True when this node and every node above it are checked.
    ''' </summary>
    Public Function NodeAndAllParentsChecked() As Boolean
        Return TreenodeExtensionMethods.CheckedAllTheWayUp(Me)
    End Function

    ''' <summary>
    ''' Called by the tree after the user ticked or unticked the box of this layer.
    ''' </summary>
    Public Sub NotifyLayerCheckChanged()
        OnLayerCheckChanged()
    End Sub

    Protected Overridable Sub OnLayerCheckChanged()
    End Sub

    ''' <summary>
    ''' The checked layers below this one, depth first, each before its children; the children of
    ''' an unchecked node are left out, as they are not drawn.
    ''' </summary>
    Public Function FlattenCheckedChildrenDFS() As List(Of Layer)
        Dim list As New List(Of Layer)
        AddCheckedChildren(Me, list)
        Return list
    End Function

    Private Shared Sub AddCheckedChildren(node As TreeNode, list As List(Of Layer))
        For Each n As TreeNode In node.Nodes
            If Not n.Checked Then Continue For
            Dim lyr As Layer = TryCast(n, Layer)
            If lyr IsNot Nothing Then list.Add(lyr)
            AddCheckedChildren(n, list)
        Next
    End Sub

    ''' <summary>
    ''' Direct children of the given type.
    ''' </summary>
    Public Function ChildrenOfType(Of T As Class)() As IEnumerable(Of T)
        Return Me.Nodes.OfType(Of T)().ToList
    End Function

#End Region

#Region " Context menu "

    ''' <summary>Text of the context menu item that zooms to the layer; subclasses find the item by it.</summary>
    Public Const sZoomToLayer As String = "Zoom To Layer"

    ''' <summary>
    ''' Fills the node's context menu each time it opens. Subclasses call this first and then add
    ''' or insert their own items. The order is: Zoom to Layer, Edit Layer/Stop Editing, Properties,
    ''' a separator, Export, Remove Layer.
    ''' </summary>
    Protected Overridable Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        Dim cms As ContextMenuStrip = Me.ContextMenuStrip
        cms.Items.Clear()
        e.Cancel = False

        Dim mnuZoom As New ToolStripMenuItem(sZoomToLayer, Nothing, Sub(ob, ev) ZoomToLayer())
        mnuZoom.Visible = AllowZoomToLayerMenuOption AndAlso CanZoomToLayer
        cms.Items.Add(mnuZoom)

        Dim editTarget As Layer = GetEditTarget()
        Dim mnuEdit As ToolStripMenuItem
        If editTarget.IsEditingData Then
            mnuEdit = New ToolStripMenuItem("Stop Editing", My.Resources.Edit_table_16, Sub(ob, ev) editTarget.StopEditingPrompt())
        Else
            mnuEdit = New ToolStripMenuItem(editTarget.GetEditContextMenuTitle(), My.Resources.Edit_table_16, Sub(ob, ev) editTarget.StartEditing())
        End If
        mnuEdit.Visible = editTarget.CanEdit
        cms.Items.Add(mnuEdit)

        _mnuPropertiesTSI = New ToolStripMenuItem(LayerPropertiesText, Nothing, Sub(ob, ev) ShowPropertiesWindow(LayerProperties.LayerPropertyTab.SymbologyTab))
        cms.Items.Add(_mnuPropertiesTSI)

        cms.Items.Add(New ToolStripSeparator)

        _mnuExport = New ToolStripMenuItem("Export Layer")
        AddHandler _mnuExport.Click, AddressOf mnuSaveAs_Click
        cms.Items.Add(_mnuExport)

        Dim mnuRemove As New ToolStripMenuItem("Remove Layer", My.Resources.Delete_16, Sub(ob, ev) RemoveLayerPrompt())
        mnuRemove.Visible = CanRemove
        cms.Items.Add(mnuRemove)
    End Sub

    ''' <summary>
    ''' Text of the Edit item when the layer is not being edited.
    ''' </summary>
    Protected Overridable Function GetEditContextMenuTitle() As String
        Return "Edit Layer"
    End Function

    ''' <summary>
    ''' The layer that edit requests go to: this one, or the nearest parent layer that does not
    ''' forward them.
    ''' </summary>
    Private Function GetEditTarget() As Layer
        Dim target As Layer = Me
        Do While target.ForwardEditRequestsToParent AndAlso TypeOf target.Parent Is Layer
            target = DirectCast(target.Parent, Layer)
        Loop
        Return target
    End Function

    ''' <summary>
    ''' Handler of the Export item: without sub-items it saves a copy of the source file (and of
    ''' the files beside it with the same name, such as .dbf/.shx/.prj) where the user picks.
    ''' Layers that export otherwise take it off with UnsubscribeToMenuClick.
    ''' </summary>
    Protected Sub mnuSaveAs_Click(sender As Object, e As EventArgs)
        If _mnuExport IsNot Nothing AndAlso _mnuExport.HasDropDownItems Then Return
        If Not SourceFileExists() Then
            MessageBox.Show("The source file of layer '" & Name & "' was not found.", "Export Layer")
            Return
        End If
        Dim ext As String = Path.GetExtension(SourceFilename)
        Dim dest As String = GetExportFilename("Export " & Name, ext.TrimStart("."c).ToUpperInvariant & " (*" & ext & ")|*" & ext, Path.GetFileName(SourceFilename))
        If String.IsNullOrEmpty(dest) Then Return
        If String.Equals(Path.GetFullPath(dest), Path.GetFullPath(SourceFilename), StringComparison.OrdinalIgnoreCase) Then Return
        Try
            Dim srcBase As String = Path.Combine(Path.GetDirectoryName(SourceFilename), Path.GetFileNameWithoutExtension(SourceFilename))
            Dim destBase As String = Path.Combine(Path.GetDirectoryName(dest), Path.GetFileNameWithoutExtension(dest))
            For Each f In Directory.GetFiles(Path.GetDirectoryName(SourceFilename), Path.GetFileNameWithoutExtension(SourceFilename) & ".*")
                If Not String.Equals(Path.Combine(Path.GetDirectoryName(f), Path.GetFileNameWithoutExtension(f)), srcBase, StringComparison.OrdinalIgnoreCase) Then Continue For
                File.Copy(f, destBase & Path.GetExtension(f), True)
            Next
        Catch ex As Exception
            MessageBox.Show("Error exporting layer: " & ex.Message, "Export Layer")
        End Try
    End Sub

    Protected Shared Sub UnsubscribeToMenuClick(item As ToolStripItem, handler As EventHandler)
        If item Is Nothing Then Return
        RemoveHandler item.Click, handler
    End Sub

    ''' <summary>
    ''' Asks for a file to write; "" when cancelled.
    ''' </summary>
    Public Shared Function GetExportFilename(title As String, filter As String, Optional initialFilename As String = "") As String
        Using dlg As New SaveFileDialog
            dlg.Title = title
            dlg.Filter = filter
            dlg.OverwritePrompt = True
            dlg.AddExtension = True
            Try
                If Not String.IsNullOrEmpty(initialFilename) Then
                    If Path.IsPathRooted(initialFilename) Then
                        dlg.InitialDirectory = Path.GetDirectoryName(initialFilename)
                    ElseIf Directory.Exists(SharedData.RasMapFolder) Then
                        dlg.InitialDirectory = SharedData.RasMapFolder
                    End If
                    dlg.FileName = Path.GetFileName(initialFilename)
                ElseIf Directory.Exists(SharedData.RasMapFolder) Then
                    dlg.InitialDirectory = SharedData.RasMapFolder
                End If
            Catch ex As Exception
            End Try
            If dlg.ShowDialog() <> DialogResult.OK Then Return ""
            Return dlg.FileName
        End Using
    End Function

    ''' <summary>
    ''' Zooms the map to the layer's extent.
    ''' </summary>
    Public Sub ZoomToLayer()
        Dim ext As Extent = Me.Extent
        If ext Is Nothing OrElse ext.HasNullValues() Then
            MessageBox.Show("The extent of layer '" & Name & "' is not known.", "Zoom To Layer")
            Return
        End If
        If SharedData.RasMapper IsNot Nothing AndAlso ext.MaxDeltaXY < SharedData.RasMapper.MinZoomToWdHt Then
            Dim minDist As Double = SharedData.RasMapper.MinZoomToWdHt
            ext = New Extent(ext.CenterPointM(), minDist, minDist)
        End If
        SharedData.RASMapperZoom(ext.Ratio(1.1), 1)
    End Sub

    Private Sub RemoveLayerPrompt()
        If MessageBox.Show("Remove layer '" & Name & "' from the map?", "Remove Layer", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        RemoveLayer()
    End Sub

    ''' <summary>
    ''' Takes the layer out of the tree (its files stay) and redraws the map. A layer being edited
    ''' is asked to stop first.
    ''' </summary>
    Public Sub RemoveLayer()
        If IsEditingData Then
            StopEditingPrompt()
            If IsEditingData Then Return
        End If
        If _frmProperties IsNot Nothing AndAlso Not _frmProperties.IsDisposed Then _frmProperties.Close()
        Me.Remove()
        SharedData.RASMapperReplot()
    End Sub

#End Region

#Region " Properties window "

    ''' <summary>
    ''' Opens (or brings back) the layer's properties window on the given tab.
    ''' </summary>
    Public Overridable Sub ShowPropertiesWindow(Optional layerTab As LayerProperties.LayerPropertyTab = LayerProperties.LayerPropertyTab.SymbologyTab)
        If _frmProperties Is Nothing OrElse _frmProperties.IsDisposed Then
            _frmProperties = New LayerProperties(Me, SharedData.RasMapper)
        End If
        _frmProperties.Show()
        _frmProperties.WindowState = FormWindowState.Normal
        _frmProperties.GotoTab(layerTab)
        _frmProperties.BringToFront()
    End Sub

#End Region

#Region " Editing "

    ''' <summary>
    ''' True while this layer is in an edit session.
    ''' </summary>
    Public ReadOnly Property IsEditing As Boolean
        Get
            Return _isEditing
        End Get
    End Property

    ''' <summary>
    ''' True while the layer's data is being edited; layers made of other layers override this.
    ''' </summary>
    Public Overridable ReadOnly Property IsEditingData As Boolean
        Get
            Return _isEditing
        End Get
    End Property

    Public Overridable Sub StartEditing()
        OnStartEditSession()
        DrawNode(Nothing)
    End Sub

    ''' <summary>
    ''' Marks the start of an edit session.
    ''' </summary>
    Public Overridable Sub OnStartEditSession()
        _isEditing = True
    End Sub

    ''' <summary>
    ''' Saves (save = True) or drops the edits. The session is ended by AfterStoppedEditing.
    ''' </summary>
    Public Overridable Sub StopEditing(save As Boolean)
    End Sub

    ''' <summary>
    ''' Marks the end of the edit session.
    ''' </summary>
    Public Overridable Sub OnStopEditing()
        _isEditing = False
    End Sub

    ''' <summary>
    ''' Ends the session after StopEditing and tells the map.
    ''' </summary>
    Public Overridable Sub AfterStoppedEditing()
        OnStopEditing()
        DrawNode(Nothing)
        SharedData.RasMapper?.NotifyStopEditSession()
    End Sub

    ''' <summary>
    ''' Asks whether to save the edits (Yes/No/Cancel) and stops editing unless cancelled.
    ''' </summary>
    Public Sub StopEditingPrompt()
        If Not IsEditingData Then Return
        Dim answer = MessageBox.Show("Save edits to '" & Name & "'?", "Stop Editing", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If answer = DialogResult.Cancel Then Return
        StopEditing(answer = DialogResult.Yes)
        AfterStoppedEditing()
    End Sub

#End Region

#Region " XML save and load "

    ''' <summary>
    ''' The layer as a "Layer" element (Name, Type, Checked, Expanded, Filename, symbology, plot
    ''' options), with its child layers when includeChildren.
    ''' </summary>
    Public Function XMLSave(doc As XmlDocument, includeChildren As Boolean) As XmlElement
        Dim xmlEl As XmlElement = doc.CreateElement(XMLLayerTag)
        XMLSaveMetadata(doc, xmlEl)
        If includeChildren Then XMLSaveChildren(doc, xmlEl)
        Return xmlEl
    End Function

    Protected Overridable Sub XMLSaveMetadata(doc As XmlDocument, xmlLayer As XmlElement)
        xmlLayer.SetAttribute(XMLLayerNameAttr, Me.Name)
        xmlLayer.SetAttribute(XMLLayerTypeAttr, Me.GetType().Name)
        xmlLayer.SetAttribute(XMLCheckedAttr, Me.Checked.ToString)
        If Me.Nodes.Count > 0 Then xmlLayer.SetAttribute(XMLExpandedAttr, Me.IsExpanded.ToString)
        If Not UsesParentSourceFilename AndAlso Not String.IsNullOrEmpty(SourceFilename) Then
            xmlLayer.SetAttribute(XMLFilenameAttr, RelativeToProject(SourceFilename))
        End If
        If _symbology IsNot Nothing Then
            Dim xmlSym As XmlElement = _symbology.XMLSaveCompareDefault(doc, Me)
            If xmlSym IsNot Nothing Then xmlLayer.AppendChild(xmlSym)
        End If
        If _selectedPlotOptions IsNot Nothing Then
            Dim xmlOpts As XmlElement = doc.CreateElement(XMLPlotOptionsTag)
            For Each po As PlotOption In _selectedPlotOptions
                Dim xmlOpt As XmlElement = doc.CreateElement(XMLPlotOptionTag)
                xmlOpt.SetAttribute(XMLLayerNameAttr, po.Name)
                xmlOpts.AppendChild(xmlOpt)
            Next
            xmlLayer.AppendChild(xmlOpts)
        End If
    End Sub

    Protected Overridable Sub XMLSaveChildren(doc As XmlDocument, xmlEl As XmlElement)
        For Each n As TreeNode In Me.Nodes
            Dim lyr As Layer = TryCast(n, Layer)
            If lyr Is Nothing Then Continue For
            Dim xmlChild As XmlElement = lyr.XMLSave(doc, True)
            If xmlChild IsNot Nothing Then xmlEl.AppendChild(xmlChild)
        Next
    End Sub

    ''' <summary>
    ''' Reads the layer's settings from its element, then its children.
    ''' </summary>
    Public Sub XMLLoad(xmlLayer As XmlElement)
        If xmlLayer Is Nothing Then Return
        XMLLoadMetadata(xmlLayer)
        XMLLoadChildren(xmlLayer)
        If Global.RasMapperLib.Utilities.XML.BooleanAttribute(xmlLayer, XMLExpandedAttr, False) Then Me.Expand()
    End Sub

    Protected Overridable Sub XMLLoadMetadata(xmlLayer As XmlElement)
        Dim name As String = GetLayerNameFromXML(xmlLayer)
        If Not String.IsNullOrEmpty(name) Then SetDisplayName(name)
        Me.Checked = Global.RasMapperLib.Utilities.XML.BooleanAttribute(xmlLayer, XMLCheckedAttr, Me.Checked)
        If Not UsesParentSourceFilename Then
            Dim filename As String = XMLLoadFilename(xmlLayer, "")
            If Not String.IsNullOrEmpty(filename) Then SourceFilename = filename
        End If
        If xmlLayer.SelectSingleNode("Symbology") IsNot Nothing Then
            Me.Symbology = Symbology.XMLLoad(xmlLayer, Me)
        End If
        Dim xmlOpts As XmlNode = xmlLayer.SelectSingleNode(XMLPlotOptionsTag)
        If xmlOpts IsNot Nothing Then
            Dim opts As New PlotOptionCollection
            For Each xmlOpt As XmlNode In xmlOpts.SelectNodes(XMLPlotOptionTag)
                Dim optName As String = Global.RasMapperLib.Utilities.XML.StringAttribute(xmlOpt, XMLLayerNameAttr, "")
                If String.IsNullOrEmpty(optName) Then Continue For
                Dim known = AvailablePlotOptions.FirstOrDefault(Function(po) po = New PlotOption(optName))
                opts.Add(If(known, New PlotOption(optName)))
            Next
            SelectedPlotOptions = opts
        End If
    End Sub

    ''' <summary>
    ''' Loads every child "Layer" element: XMLLoadChild first, then (when it did not handle it)
    ''' the layer factory, adding the new layer under this one.
    ''' </summary>
    Protected Overridable Sub XMLLoadChildren(xmlEl As XmlElement)
        For Each childEl As XmlNode In GetSubLayerList(xmlEl)
            Try
                If XMLLoadChild(childEl) Then Continue For
                Dim lyr As Layer = LoadLayerNew(childEl)
                If lyr IsNot Nothing Then Me.Nodes.Add(lyr)
            Catch ex As Exception
                ErrorMessage = "Error loading child layer: " & ex.Message
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Return True when the child element was handled (for example applied to a child that the
    ''' layer makes itself).
    ''' </summary>
    Protected Overridable Function XMLLoadChild(xmlEl As XmlElement) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Applies a child "Layer" element to the child node this layer already made with the same
    ''' name (or of the same type, when matchByType). An element with no such node is skipped.
    ''' </summary>
    Protected Sub LoadXmlIntoExistingNodes(xmlEl As XmlElement, matchByType As Boolean)
        If xmlEl Is Nothing Then Return
        Dim elName As String = GetLayerNameFromXML(xmlEl)
        Dim elType As String = GetTypeNameFromXML(xmlEl)
        For Each lyr As Layer In Me.Nodes.OfType(Of Layer)()
            Dim matches As Boolean
            If matchByType Then
                matches = String.Equals(lyr.GetType().Name, elType, StringComparison.OrdinalIgnoreCase)
            Else
                matches = String.Equals(lyr.Name, elName, StringComparison.OrdinalIgnoreCase)
            End If
            If matches Then
                lyr.XMLLoad(xmlEl)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' The child "Layer" elements of a layer's element.
    ''' </summary>
    Protected Shared Function GetSubLayerList(xmlEl As XmlNode) As XmlNodeList
        Return xmlEl.SelectNodes(XMLLayerTag)
    End Function

    Public Shared Function GetTypeNameFromXML(xmlLayer As XmlNode) As String
        Return Global.RasMapperLib.Utilities.XML.StringAttribute(xmlLayer, XMLLayerTypeAttr, "")
    End Function

    Public Shared Function GetLayerNameFromXML(xmlLayer As XmlNode) As String
        Return Global.RasMapperLib.Utilities.XML.StringAttribute(xmlLayer, XMLLayerNameAttr, "")
    End Function

    ''' <summary>
    ''' The Filename attribute as written (relative to the .rasmap).
    ''' </summary>
    Public Shared Function GetRelativeFilenameFromXML(xmlLayer As XmlNode) As String
        Return Global.RasMapperLib.Utilities.XML.StringAttribute(xmlLayer, XMLFilenameAttr, "")
    End Function

    ''' <summary>
    ''' The Filename attribute as a full path (relative names are taken from the .rasmap folder),
    ''' or defaultValue when there is none.
    ''' </summary>
    Public Shared Function XMLLoadFilename(xmlLayer As XmlNode, defaultValue As String) As String
        Dim rel As String = GetRelativeFilenameFromXML(xmlLayer)
        If String.IsNullOrEmpty(rel) Then Return defaultValue
        Return AbsoluteFromProject(rel)
    End Function

    Private Shared Function RelativeToProject(filename As String) As String
        Dim rasmap As String = SharedData.RasMapFilename
        If String.IsNullOrEmpty(rasmap) Then Return filename
        Return Global.RasMapperLib.Utilities.Path.MakeRelative(filename, rasmap)
    End Function

    Private Shared Function AbsoluteFromProject(filename As String) As String
        Dim rasmap As String = SharedData.RasMapFilename
        If String.IsNullOrEmpty(rasmap) OrElse Path.IsPathRooted(filename) AndAlso Not filename.StartsWith(".") Then Return filename
        Return Global.RasMapperLib.Utilities.Path.MakeAbsolute(filename, rasmap)
    End Function

    ''' <summary>
    ''' Rebuilds the layers of every "Layer" element under groupNode; elements that fail are
    ''' skipped.
    ''' </summary>
    Public Shared Function LoadLayersNew(groupNode As XmlNode) As List(Of Layer)
        Dim layers As New List(Of Layer)
        If groupNode Is Nothing Then Return layers
        For Each el As XmlNode In groupNode.SelectNodes(XMLLayerTag)
            Try
                Dim lyr As Layer = LoadLayerNew(el)
                If lyr IsNot Nothing Then layers.Add(lyr)
            Catch ex As Exception
            End Try
        Next
        Return layers
    End Function

    ''' <summary>
    ''' Makes the layer named by the element's Type (a class of this library) and loads it from the
    ''' element. An unknown type gives an UnknownLayer that keeps the element as it was.
    ''' </summary>
    Public Shared Function LoadLayerNew(xmlLayer As XmlNode) As Layer
        Dim el As XmlElement = TryCast(xmlLayer, XmlElement)
        If el Is Nothing Then Return Nothing
        Dim typeName As String = GetTypeNameFromXML(el)
        Dim filename As String = XMLLoadFilename(el, "")
        Dim lyr As Layer = CreateLayerOfType(typeName, GetLayerNameFromXML(el), filename)
        If lyr Is Nothing Then lyr = New UnknownLayer(GetLayerNameFromXML(el), filename)
        lyr.XMLLoad(el)
        Return lyr
    End Function

    Private Shared Function CreateLayerOfType(typeName As String, name As String, filename As String) As Layer
        If String.IsNullOrEmpty(typeName) Then Return Nothing
        Dim t As Type = GetType(Layer).Assembly.GetTypes().FirstOrDefault(
            Function(ty) GetType(Layer).IsAssignableFrom(ty) AndAlso Not ty.IsAbstract AndAlso Not ty.IsGenericTypeDefinition AndAlso
                         String.Equals(ty.Name, typeName, StringComparison.OrdinalIgnoreCase))
        If t Is Nothing OrElse t Is GetType(UnknownLayer) Then Return Nothing
        Dim ctor = t.GetConstructor(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic, Nothing, Type.EmptyTypes, Nothing)
        If ctor IsNot Nothing Then Return DirectCast(ctor.Invoke(Nothing), Layer)
        ctor = t.GetConstructor(New Type() {GetType(String), GetType(String)})
        If ctor IsNot Nothing Then Return DirectCast(ctor.Invoke(New Object() {name, filename}), Layer)
        ctor = t.GetConstructor(New Type() {GetType(String)})
        If ctor IsNot Nothing Then Return DirectCast(ctor.Invoke(New Object() {filename}), Layer)
        Return Nothing
    End Function

#End Region

#Region " Layers from files "

    Public Shared Function FromFile(filename As String) As Layer
        Return FromFiles(New String() {filename}).FirstOrDefault
    End Function

    ''' <summary>
    ''' Makes a layer for each file by its kind: shapefiles (point, multipoint, polyline or polygon
    ''' layer by shape type), GML (a feature layer per feature group), RAS geometry (.g##.hdf),
    ''' plan results (.p##.hdf), terrain and land cover HDF5, DSS, raster calculator scripts
    ''' (.rasscript), GDAL images (ImageLayer) and other GDAL rasters (InterpolatedLayer). Files
    ''' that do not exist or cannot be read are skipped with a message.
    ''' </summary>
    Public Shared Function FromFiles(filenames As IEnumerable(Of String)) As List(Of Layer)
        Dim layers As New List(Of Layer)
        If filenames Is Nothing Then Return layers
        Dim errors As New List(Of String)
        For Each fn As String In filenames
            If String.IsNullOrEmpty(fn) Then Continue For
            Try
                If Not File.Exists(fn) Then
                    errors.Add(fn & ": file not found")
                    Continue For
                End If
                Dim made As List(Of Layer) = LayersFromFile(fn)
                If made.Count = 0 Then errors.Add(fn & ": unknown file type")
                layers.AddRange(made)
            Catch ex As Exception
                errors.Add(fn & ": " & ex.Message)
            End Try
        Next
        If errors.Count > 0 AndAlso Not SharedData.IsTestingUtility Then
            MessageBox.Show("Some files could not be added:" & vbCrLf & String.Join(vbCrLf, errors), "Add Layers", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Return layers
    End Function

    Private Shared Function LayersFromFile(fn As String) As List(Of Layer)
        Dim result As New List(Of Layer)
        Dim ext As String = Path.GetExtension(fn).ToLowerInvariant
        Dim name As String = Path.GetFileNameWithoutExtension(fn)
        Select Case ext
            Case ".shp"
                result.Add(ShapefileStorage.LoadFeatureLayerShell(fn))
            Case ".gml"
                result.AddRange(LayersFromGML(fn))
            Case ".dss"
                result.Add(New DSSLayer(fn))
            Case ".rasscript"
                ' A script file holds only the code; its inputs are chosen afterwards (Edit Script).
                result.Add(New CalculatedLayer(fn, New List(Of RasterMapDefinition), New List(Of String), New List(Of String), File.ReadAllText(fn)))
            Case ".hdf", ".h5"
                Dim lyr As Layer = LayerFromHDF(fn)
                If lyr IsNot Nothing Then result.Add(lyr)
            Case Else
                ' Images (three or more bands: RGB, RGBA) are shown as pictures, other rasters as
                ' values with a surface fill.
                Dim bands As Integer = GDALRasterBandCount(fn)
                If bands >= 3 Then
                    result.Add(New ImageLayer(name, fn))
                ElseIf bands > 0 Then
                    result.Add(New InterpolatedLayer(name, fn))
                End If
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Geometry and plan files by their RAS names (.g01.hdf, .p01.hdf), then terrain, results,
    ''' geometry and land cover files by their content; Nothing for other HDF5 files.
    ''' </summary>
    Private Shared Function LayerFromHDF(fn As String) As Layer
        Dim baseName As String = Path.GetFileNameWithoutExtension(fn)
        Dim rasExt As String = Path.GetExtension(baseName).ToLowerInvariant
        If System.Text.RegularExpressions.Regex.IsMatch(rasExt, "^\.g\d\d$") Then Return New RASGeometry(fn)
        If System.Text.RegularExpressions.Regex.IsMatch(rasExt, "^\.p\d\d$") Then Return New RASResults(fn)
        Using hr As New H5Assist.H5Reader(fn)
            If hr.ExistsAsGroup("Terrain") Then Return New TerrainLayer(baseName, fn)
            If hr.ExistsAsGroup("Results") Then Return New RASResults(fn)
            If hr.ExistsAsGroup("Geometry") Then Return New RASGeometry(fn)
            If hr.ExistsAsDataset(LandCoverLayer.sVariableDataset) Then Return New LandCoverLayer(baseName, fn)
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Number of bands when GDAL can open the file as a raster, 0 otherwise.
    ''' </summary>
    Private Shared Function GDALRasterBandCount(fn As String) As Integer
        Try
            Using gr As New Geospatial.GDALAssist.GDALRaster(fn)
                Return gr.GetBandCount
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' One layer per feature group of a GML file. The features are read into the layer (line
    ''' strings into a polyline layer, polygons into a polygon layer); the layer has no file of its
    ''' own until it is exported.
    ''' </summary>
    Private Shared Function LayersFromGML(fn As String) As List(Of Layer)
        Dim result As New List(Of Layer)
        Dim doc As New XmlDocument
        doc.Load(fn)
        Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
        nsmgr.AddNamespace("gml", "http://www.opengis.net/gml")
        For Each groupName As String In SourceGML.GetGroupnames(doc)
            Dim lines As New List(Of Feature)
            Dim polys As New List(Of Feature)
            For Each member As XmlNode In doc.DocumentElement.SelectNodes("gml:featureMember", nsmgr)
                For Each child As XmlNode In member.ChildNodes
                    If child.Name <> groupName Then Continue For
                    Dim geom As XmlNode = child.SelectSingleNode(".//gml:LineString | .//gml:Polygon", nsmgr)
                    If geom Is Nothing Then Continue For
                    Dim coords As XmlNode = geom.SelectSingleNode(".//gml:coordinates", nsmgr)
                    If coords Is Nothing OrElse String.IsNullOrEmpty(coords.InnerText) Then Continue For
                    Dim pnts As PointMs = GMLCoordinates(coords.InnerText)
                    If geom.LocalName = "LineString" Then
                        If pnts.Count >= 2 Then lines.Add(RasMapperLib.Polyline.FromBuffers(pnts))
                    Else
                        If pnts.Count >= 3 Then polys.Add(RasMapperLib.Polygon.FromBuffers(pnts))
                    End If
                Next
            Next
            Dim lyrName As String = groupName.Substring(groupName.IndexOf(":"c) + 1)
            If lines.Count > 0 Then
                Dim lyr As New PolylineFeatureLayer(lyrName)
                For Each f In lines
                    lyr.AddFeature(f)
                Next
                result.Add(lyr)
            End If
            If polys.Count > 0 Then
                Dim lyr As New PolygonFeatureLayer(lyrName)
                For Each f In polys
                    lyr.AddFeature(f)
                Next
                result.Add(lyr)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reads GML coordinates text: "x,y[,z] x,y[,z] ..." with "." decimals.
    ''' </summary>
    Friend Shared Function GMLCoordinates(text As String) As PointMs
        Dim pnts As New PointMs
        Dim inv = Globalization.CultureInfo.InvariantCulture
        For Each tuple As String In text.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts() As String = tuple.Split(","c)
            If parts.Length < 2 Then Continue For
            Dim x, y As Double
            If Double.TryParse(parts(0), Globalization.NumberStyles.Float, inv, x) AndAlso
               Double.TryParse(parts(1), Globalization.NumberStyles.Float, inv, y) Then
                pnts.Add(x, y)
            End If
        Next
        Return pnts
    End Function

#End Region

End Class
