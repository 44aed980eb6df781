' Keeps a layer's point, line, polygon, TIN and mesh features in a DataTable, one row per feature,
' where the row position is the feature index (FID) that every other method uses. The first
' FeatureTable call builds an empty table with FID and Feature columns, fills it from a shapefile
' or HDF source, and starts a FileSystemWatcher; the watcher only marks the data stale, and a
' later FeatureTable call reloads it. Insert, set and delete calls go through
' FeatureChangedInternal, which drops the cached extent and spatial index, bumps the change
' counter and raises FeatureChanged unless a suppression counter is positive. Plotting, mouse
' highlighting, selection, labels, clipboard copies, shapefile and KML export, and XML persistence
' all read features by row index through Feature(i) and FeatureRow(i).
Imports System.IO
Imports System.ComponentModel
Imports System.Data.OleDb
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Oxy
Imports RasMapperLib.Utility
Imports RasMapperLib.Utility.Drawing
''' <summary>
''' This class is the base class for Polygon layers, Polyline layers, and Point layers.
''' </summary>
''' <remarks></remarks>
Public Class FeatureLayer
    Inherits Layer
    Implements IFeatureLayer

#Region "Variables"
    ''' <summary>
    ''' Raised by FeatureChangedInternal and ForceFeatureChange after OnFeatureChanged has updated
    ''' this layer's caches. Handlers therefore see a cleared or grown extent and no spatial index.
    ''' AddAutoNameColumn subscribes to it to name newly added features.
    ''' </summary>
    Public Event FeatureChanged As EventHandler(Of FeatureChangedEventArgs)
    ''' <summary>
    ''' Raised after a table is loaded through FeatureTable's empty-table branch. That includes
    ''' reloads after the watched source file changes, because those clear the table first. Virtual
    ''' layers that adopt a source layer's table through LoadFeatureTableFrom do not raise it.
    ''' </summary>
    Public Event FeatureTableLoaded As EventHandler

    ''' <summary>
    ''' Shared by every instance and returned by reference from AvailableFeatureTypes. Any change a
    ''' caller makes to the returned list is seen by every layer that does not override that method.
    ''' With this list, UsesPointSymbol, UsesPen, UsesBrush and UsesSurfaceFill are all True for a
    ''' base FeatureLayer.
    ''' </summary>
    Private Shared _typeList As List(Of Type) = New List(Of Type)({
        GetType(Point), GetType(Points), GetType(Polyline), GetType(Polygon), GetType(Tin), GetType(MeshFV2D)
    })

    ''' <summary>
    ''' Nothing means "not loaded", and FeatureTable then loads it on demand. Several members
    ''' (SetFeatureEventless, the Delete methods, ColumnNames, FeatureLabelColumnIndexes) use this
    ''' field directly, so they need the table to have been loaded first.
    ''' </summary>
    Private _dt As DataTable = Nothing
    ''' <summary>
    ''' Set to Date.Now by OnFeatureChanged and ClearFeatureTable. FeaturesTime forces a load before
    ''' returning it.
    ''' </summary>
    Private _featureTime As DateTime 'used to check when the features change so that the polygon bounds reflect the current file
    ''' <summary>
    ''' Taken from SourceFileDate at the start of each load, before any rows are read.
    ''' ClearFeatureTable resets it to Date.MinValue.
    ''' </summary>
    Private _sourceFileTimestampOnLoad As DateTime
    ''' <summary>
    ''' Incremented with Interlocked on every processed change and on every clear, and never reset.
    ''' A caller can store the value and compare it later to detect any change, including a reload.
    ''' </summary>
    Private _featureChangedCount As Long = 0

    ''' <summary>
    ''' The FID column value is written only by InsertFeatureInternal and SetFeatureEventless.
    ''' Inserting in the middle or deleting rows shifts later rows without rewriting their stored
    ''' FID. Methods in this class index by row position, not by this stored value.
    ''' </summary>
    Public Const sFeatureID As String = "FID"
    Public Const sName As String = "Name"
    Public Const ALLOW_DISABLE_RENDERING As Boolean = False

    ''' <summary>
    ''' XMLLoadMetadata writes each loaded feature's name into this column. That write fails for
    ''' tables that lack it.
    ''' </summary>
    Protected Const DTNameColumn As String = "Name"
    Protected Const sIsDefaultName As String = "IsDefaultName"

    ''' <summary>
    ''' Grid of column names shown around each feature label. It goes to DrawStringCheckOverlap as a
    ''' row-by-column layout, so a 1x2 grid puts two values side by side. Nothing until first read;
    ''' the LabelFeatureColumnNames getter then fills in a 1x1 grid holding "FID".
    ''' </summary>
    Private _labelFeaturesColumns As String(,) = Nothing
    ''' <summary>
    ''' Column ordinals parallel to _labelFeaturesColumns, built lazily by
    ''' FeatureLabelColumnIndexes. Integer.MinValue marks an "FID" cell, which is printed as the row
    ''' index. -1 marks a name not found in the table. Only the LabelFeatureColumnNames setter
    ''' clears this cache. A direct assignment to _labelFeaturesColumns, as XMLLoadMetadata makes,
    ''' leaves an already-built cache in place.
    ''' </summary>
    Private _featureLabelColumnIndexes As Integer(,) = Nothing
    ''' <summary>
    ''' Nesting count changed by SuppressTableReload. While it is above zero,
    ''' ShouldFeatureTableReload returns False, so FeatureTable keeps the current rows even if the
    ''' watched file changed.
    ''' </summary>
    Private _suppressTableReloadCount As Integer = 0
    ''' <summary>
    ''' Nesting count changed by SuppressFeatureChanged. FeatureChangedInternal processes changes
    ''' only while it is zero or below. Suppressed changes are discarded, not queued.
    ''' </summary>
    Private _suppressFeatureChanged As Integer = 0

    ''' <summary>
    ''' The feature under the mouse, set by HighlightMouseMove and drawn by HighlightPaint. When a
    ''' Points feature is open, this is a new Point at the hit vertex rather than a stored feature.
    ''' </summary>
    Protected _hightlightFeature As Feature = Nothing
    ''' <summary>
    ''' Row of the highlighted feature, or -1 for none. HighlightPaint range-checks it because
    ''' deletions can leave it past the end.
    ''' </summary>
    Protected _hightlightFeatureRow As Integer = -1

    ''' <summary>
    ''' Re-created on every load from source and disposed before the next load. Its events only mark
    ''' the data stale.
    ''' </summary>
    Private _watcher As FileSystemWatcher
    ''' <summary>
    ''' False after the watched file changes; True after a load, a clear or a save.
    ''' ShouldFeatureTableReload checks it first. A new instance starts at False, but layers without
    ''' a source filename still never reload.
    ''' </summary>
    Private _fileUpToDate As Boolean

    ''' <summary>
    ''' Actions per column name, run by FeatureAttributeChanged when a value in that column changes.
    ''' The dictionary uses the default string comparer, so names match exactly and are
    ''' case-sensitive.
    ''' </summary>
    Private _columnChangedActions As New Dictionary(Of String, List(Of Action(Of DataRow)))

    ''' <summary>
    ''' The name of the column on each row that holds the RAS_Math point objects.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const sFeature As String = "Feature"

    ''' <summary>
    ''' Maps table columns to their HDF dataset column names for ReadManagedColumns and
    ''' WriteManagedColumns. ClearFeatureTable replaces it with an empty manager, so managed columns
    ''' have to be registered again after a clear or reload.
    ''' </summary>
    Private _dtManager As New DatatableLoadManager

    Private _CanFeaturesBeCopied As Boolean
    Private _DefaultLayerName As String
    Private _AllowExportAsShapefile As Boolean
    Private _AllowExportAsPoints As Boolean
    Private _AllowLabelFeatures As Boolean

    ''' <summary>
    ''' Group given to the Feature column by LoadDefaultAttributeColumns. It is passed as visible
    ''' and is returned by GetUniqueColumnGroups.
    ''' </summary>
    Protected _featureColumnGroup As New DataColumnGroup("Feature Parameters", True)
#End Region

#Region " Constructors "
    ''' <summary>
    ''' The three constructors set the same defaults: copying, exporting and labelling allowed;
    ''' labels off, black, left-placed; mouse highlight on. Generated names use "Feature" as their
    ''' prefix, as in "Feature 1". None of them loads data.
    ''' </summary>
    Public Sub New(ByVal name As String)
        MyBase.New(name)
        _CanFeaturesBeCopied = True
        _DefaultLayerName = "Feature Layer"
        SelectedFeatures = New SelectedFeatureCollection
        LabelFeatures = False
        LabelFeaturesColor = Color.Black
        LabelFeatureCenter = False
        LabelFeaturePosition = StringPosition.Left
        _AllowExportAsShapefile = True
        _AllowExportAsPoints = True
        _AllowLabelFeatures = True
        EnableMouseHighlight = True
        SimpleFeatureTypeName = sFeature
    End Sub

    ''' <summary>
    ''' The source filename is handed to the base class only. Features are read on the first
    ''' FeatureTable call.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal filename As String)
        MyBase.New(name, filename)
        _CanFeaturesBeCopied = True
        _DefaultLayerName = "Feature Layer"
        SelectedFeatures = New SelectedFeatureCollection
        LabelFeatures = False
        LabelFeaturesColor = Color.Black
        LabelFeatureCenter = False
        LabelFeaturePosition = StringPosition.Left
        _AllowExportAsShapefile = True
        _AllowExportAsPoints = True
        _AllowLabelFeatures = True
        EnableMouseHighlight = True
        SimpleFeatureTypeName = sFeature
    End Sub

    ''' <summary>
    ''' Uses the given DataTable as the feature table. Because _dt is already set, FeatureTable
    ''' never takes its load branch. So no watcher is started, FeatureTableLoaded is not raised, and
    ''' no ColumnChanged handler is attached. With no source filename, ShouldFeatureTableReload
    ''' returns False and the table is kept. Its columns are not checked for FID or Feature.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal useFeatureTable As DataTable)
        MyBase.New(name)
        _CanFeaturesBeCopied = True
        _DefaultLayerName = "Feature Layer"
        SelectedFeatures = New SelectedFeatureCollection
        LabelFeatures = False
        LabelFeaturesColor = Color.Black
        LabelFeatureCenter = False
        LabelFeaturePosition = StringPosition.Left
        _AllowExportAsShapefile = True
        _AllowExportAsPoints = True
        _AllowLabelFeatures = True
        EnableMouseHighlight = True
        SimpleFeatureTypeName = sFeature

        _dt = useFeatureTable
    End Sub

#End Region

    Public Overridable ReadOnly Property CanFeaturesBeCopied As Boolean
        Get
            Return _CanFeaturesBeCopied
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return _DefaultLayerName
        End Get
    End Property

#Region " Selection helper methods "
    ''' <summary>
    ''' Drops selection entries above the last valid index; for example, after deletions leave 3
    ''' features the bound is 2. Entries that are still in range keep their old index even when rows
    ''' before them were removed.
    ''' </summary>
    Public Sub ValidateSelectedFeatures()
        SelectedFeatures.RemoveIfGreaterThan(FeatureCount() - 1)
    End Sub
#End Region

#Region " Selected Features "
    ''' <summary>
    ''' There could potentially be multiple selected features of the same type (as subfeatures) that are both open and closed. This list stores them.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SelectedFeatures As SelectedFeatureCollection
#End Region

#Region " Layer Overloads "

    Public Overrides ReadOnly Property Extent As Extent
        Get
            ' Computed lazily. OnFeatureChanged and ClearFeatureTable set _extent to Nothing, and
            ' the next read here rebuilds it from every feature.
            If _extent Is Nothing Then ComputeExtent()
            Return _extent
        End Get
    End Property

#End Region

#Region " Editing "
    Public ReadOnly Property IsActiveEditSession() As Boolean
        Get
            ' The null-conditional lets this run with no mapper, returning False. The comparison
            ' is by reference, so only this layer instance counts as the active edit layer.
            Return SharedData.RasMapper?.Editor IsNot Nothing AndAlso SharedData.RasMapper.Editor.ActiveLayer Is Me
        End Get
    End Property

    Public ReadOnly Property FeatureEditor As FeatureEditor
        Get
            ' Set by StartEditing from GetFeatureEditor, which returns Nothing in this class, and
            ' cleared by OnStopEditing.
            Return _editor
        End Get
    End Property

    Public Overrides ReadOnly Property UsesPointSymbol As Boolean
        Get
            ' This and the other Uses* properties decide only by membership in
            ' AvailableFeatureTypes, not by the features actually stored. A subclass changes them
            ' by overriding that list.
            Return (AvailableFeatureTypes.Contains(GetType(Points)) OrElse AvailableFeatureTypes.Contains(GetType(Point)))
        End Get
    End Property

    Public Overrides ReadOnly Property UsesPen As Boolean
        Get
            ' PolylineEditable and PolygonEditable are not in the base type list. They matter only
            ' for subclasses whose AvailableFeatureTypes includes them.
            Return (AvailableFeatureTypes.Contains(GetType(Polyline)) OrElse
                    AvailableFeatureTypes.Contains(GetType(PolylineEditable)) OrElse
                    AvailableFeatureTypes.Contains(GetType(Polygon)) OrElse
                    AvailableFeatureTypes.Contains(GetType(PolygonEditable)) OrElse
                    AvailableFeatureTypes.Contains(GetType(MeshFV2D)) OrElse
                    AvailableFeatureTypes.Contains(GetType(Tin))
                   )
        End Get
    End Property

    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return AvailableFeatureTypes.Contains(GetType(Polygon))
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return AvailableFeatureTypes.Contains(GetType(Tin))
        End Get
    End Property

    Public Property LabelFeatures As Boolean

    Public Property LabelFeaturesColor As Color
    ''' <summary>
    ''' Left may actually mean anchored on the center of the labelled feature
    ''' if LabelFeatureCenter = True
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LabelFeatureCenter As Boolean
    Public Property LabelFeaturePosition As StringPosition

    Public Property LabelFeatureColumnNames As String(,)
        Get
            ' First read of an unset grid creates a default 1x1 grid showing the FID. After that,
            ' _labelFeaturesColumns is no longer Nothing, so XMLSaveMetadata writes a label block.
            If _labelFeaturesColumns Is Nothing Then
                _labelFeaturesColumns = New String(0, 0) {}
                _labelFeaturesColumns(0, 0) = sFeatureID
            End If
            Return _labelFeaturesColumns
        End Get
        Set(ByVal value As String(,))
            ' Replacing the grid drops the cached ordinals, so the next PlotLabelFeatures resolves
            ' the new names against the table.
            _labelFeaturesColumns = value
            _featureLabelColumnIndexes = Nothing
        End Set
    End Property

    Public Sub SetLabelFeatures(Optional ByVal colName As String = "Name")
        ' Single-cell grid holding one column name; the default column is "Name". Labelling is
        ' switched on as well.
        Dim arr(0, 0) As String
        arr(0, 0) = colName
        LabelFeatureColumnNames = arr
        LabelFeatures = True
    End Sub

    Public Sub SetLabelFeatures(ByVal colName1 As String, ByVal colName2 As String)
        ' A 1-row, 2-column grid, so each feature gets two labels side by side.
        Dim arr(0, 1) As String
        arr(0, 0) = colName1
        arr(0, 1) = colName2
        LabelFeatureColumnNames = arr
        LabelFeatures = True
    End Sub


    Public Overridable ReadOnly Property AllowExportAsShapefile As Boolean
        Get
            Return _AllowExportAsShapefile
        End Get
    End Property

    Public Overridable ReadOnly Property AllowExportAsPoints As Boolean
        Get
            Return _AllowExportAsPoints
        End Get
    End Property

    Public Overridable ReadOnly Property AllowLabelFeatures As Boolean
        Get
            Return _AllowLabelFeatures
        End Get
    End Property

    Public Overrides ReadOnly Property AllowEditing As Boolean
        Get
            ' Geometry layers can be edited only when their geometry is not a results file. All
            ' other feature layers can always be edited.
            If TypeOf Me Is IGeometryLayer Then
                Return (Not CType(Me, IGeometryLayer).Geometry.IsResultFile)
            End If
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AllowMoveToAnotherLevel As Boolean
        Get
            ' Geometry layers are tied to their geometry. They cannot change level, be renamed
            ' (below) or be removed; other feature layers can.
            If TypeOf Me Is IGeometryLayer Then Return False
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AllowNameToChange As Boolean
        Get
            Return (Not TypeOf Me Is IGeometryLayer)
        End Get
    End Property

    Public Overrides ReadOnly Property AllowRemove As Boolean
        Get
            Return (Not TypeOf Me Is IGeometryLayer)
        End Get
    End Property

    ''' <summary>
    ''' When False, HighlightMouseMove and HighlightPaint return False at once, so nothing is
    ''' highlighted.
    ''' </summary>
    Protected Property EnableMouseHighlight As Boolean
    Public Overridable Property SimpleFeatureTypeName As String

    ''' <summary>
    ''' When True, pasted names are made unique within the layer (see EnsureValidName).
    ''' </summary>
    Public Overridable Property FeaturesRequireUniqueNames As Boolean = False

    ''' <summary>
    ''' Columns whose values are never pasted onto this layer's features.
    ''' </summary>
    Public Overridable ReadOnly Property PasteAttributeBlackList As New List(Of String)

#End Region

#Region "Load/Save Features"

    'Please make sure to implement LoadFeatureTable in derived classes.  Don't call FeatureTable.
    Public Overridable Function FeatureTable() As DataTable Implements IFeatureLayer.FeatureTable
        ' A virtual layer never loads from its own file. It shares its source layer's table,
        ' adopting it again whenever the source's table object changes.
        If TypeOf Me Is IVirtualFeatureLayer Then
            Return GetFeatureTableVirtual()
        End If

        ' Lazy load. The order is: record the file date, build an empty table with default
        ' columns, let LoadFeatureTable fill it, replace the watcher, compute the extent, then
        ' mark it up to date.
        If _dt Is Nothing Then
            Using New FeatureChangedSuppressor(Me)
                ' AddFeature and similar calls made while loading come back into FeatureTable with
                ' _dt already set. On a first load _fileUpToDate is still False, so reload
                ' suppression is what stops ShouldFeatureTableReload from clearing the half-filled
                ' table.
                Using New FeatureTableReloadSuppressor(Me)
                    _sourceFileTimestampOnLoad = SourceFileDate

                    InitializeEmptyFeatureTable()

                    Try
                        LoadFeatureTable()
                    Catch ex As Exception
                        ' A failed read only sets ErrorMessage. The table keeps any rows read
                        ' before the failure, and the code below still runs. So the layer counts
                        ' as up to date and is not retried until the file changes again.
                        ErrorMessage = "Could not read features from '" & SourceFilename & "' - " & ex.Message
                    End Try
                    ' The old watcher is unhooked and disposed before a new one is created.
                    ' Without this, each reload would stack another watcher and another set of
                    ' handlers.
                    If _watcher IsNot Nothing Then
                        RemoveHandler _watcher.Changed, AddressOf OnSourceFileChanged
                        RemoveHandler _watcher.Created, AddressOf OnSourceFileChanged
                        RemoveHandler _watcher.Deleted, AddressOf OnSourceFileChanged
                        _watcher.Dispose()
                        _watcher = Nothing
                    End If
                    ' A watcher is created only for an existing file and when
                    ' SharedData.ListenForSourceFileChanges is set. The filter is the file's own
                    ' name, so changes to other files in the folder are ignored.
                    If Not String.IsNullOrEmpty(SourceFilename) AndAlso SourceFileExists AndAlso SharedData.ListenForSourceFileChanges Then
                        _watcher = New FileSystemWatcher
                        _watcher.Path = Path.GetDirectoryName(SourceFilename)
                        _watcher.Filter = Path.GetFileName(SourceFilename)
                        _watcher.EnableRaisingEvents = True
                        AddHandler _watcher.Changed, AddressOf OnSourceFileChanged
                        AddHandler _watcher.Created, AddressOf OnSourceFileChanged
                        AddHandler _watcher.Deleted, AddressOf OnSourceFileChanged
                    End If

                    ' The extent is computed eagerly here, inside the suppressors, so the first
                    ' Extent read after a load costs nothing.
                    ComputeExtent()
                    _fileUpToDate = True
                End Using
            End Using

            ' Runs outside both suppressors, so OnFeatureTableLoaded overrides and
            ' FeatureTableLoaded handlers raise FeatureChanged as usual.
            FeatureTableLoadedInternal()
        Else
            ' An already-loaded table is returned as is, unless the watcher has flagged the file
            ' and ShouldFeatureTableReload allows a reload.
            ReloadFeatureTableIfNecessary()
        End If

        Return _dt
    End Function

    Protected Overrides Sub OnSourceFilenameChanged(oldName As String)
        MyBase.OnSourceFilenameChanged(oldName)
    End Sub

    ''' <summary>
    ''' When you turn this off, it can be turned back on when you call it a second time.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Sub SuppressTableReload(value As Boolean)
        ' Calls must be paired. True, True, False leaves the count at 1, which still suppresses.
        ' An extra False makes it negative, and then one more True is needed before suppression
        ' starts again.
        If value Then
            _suppressTableReloadCount += 1
        Else
            _suppressTableReloadCount -= 1
        End If
    End Sub

    Public Sub SuppressFeatureChanged(value As Boolean)
        ' Same pairing rule as SuppressTableReload. A negative count still lets changes through,
        ' because FeatureChangedInternal tests for zero or below.
        If value Then
            _suppressFeatureChanged += 1
        Else
            _suppressFeatureChanged -= 1
        End If
    End Sub

    Private Function GetFeatureTableVirtual() As DataTable
        ' Reading the source's FeatureTable runs the source layer's own lazy load or reload. When
        ' the source holds the same table object, nothing else happens.
        Dim vl = CType(Me, IVirtualFeatureLayer).SourceLayer
        If vl.FeatureTable Is _dt Then Return _dt
        ' The source has a new table object, for example after it reloaded, so this layer adopts
        ' it again.
        LoadFeatureTableFrom(vl)
        Return _dt
    End Function

    Private Sub OnSourceFileChanged(src As Object, e As FileSystemEventArgs)
        ' Runs on the watcher's thread and only clears the flag. The reload itself happens on
        ' whichever thread next calls FeatureTable.
        _fileUpToDate = False
    End Sub

    Private Sub FeatureTableLoadedInternal()
        ' Order matters. OnFeatureTableLoaded and the event handlers run before the ColumnChanged
        ' handler is attached, so attribute actions do not fire for values they set. Each load
        ' creates a new DataTable, so the handler is attached to that new table.
        OnFeatureTableLoaded()
        RaiseEvent FeatureTableLoaded(Me, New EventArgs)

        AddHandler FeatureTable().ColumnChanged, AddressOf FeatureAttributeChanged
    End Sub

    Protected Overridable Sub OnFeatureTableLoaded()
        ' Runs ResetFeatureAttributes once per row, in row order. That is a no-op here; it is a
        ' hook for subclasses.
        For i As Integer = 0 To FeatureCount() - 1
            ResetFeatureAttributes(i)
        Next
    End Sub

    Public Sub RegisterAttributeChangedAction(columnName As String, action As Action(Of DataRow))
        ' Several actions can be registered for one column. They run in registration order, and
        ' the same action can be added twice. No method here removes them.
        If Not _columnChangedActions.ContainsKey(columnName) Then _columnChangedActions(columnName) = New List(Of Action(Of DataRow))
        _columnChangedActions(columnName).Add(action)
    End Sub

    Private Sub FeatureAttributeChanged(ob As Object, ev As DataColumnChangeEventArgs)
        Dim actionList As List(Of Action(Of DataRow)) = Nothing
        ' Fires for every value change in the column, including changes made by code in this class
        ' such as SetFeatureName. It fires only for the table that was current when
        ' FeatureTableLoadedInternal ran.
        If _columnChangedActions.TryGetValue(ev.Column.ColumnName, actionList) Then
            For Each action In actionList
                action(ev.Row)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Removes all features from the feature table.  Does not delete the source file.
    ''' There are better ways to do this, but many things depend on it.  This is
    ''' public because every feature layer should have its own way of doing this.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetFeatureTable()
        ' Unlike ClearFeatureTable alone, this leaves an empty, non-Nothing table. The next
        ' FeatureTable call therefore returns the empty table instead of reading the source file
        ' again.
        ClearFeatureTable()
        InitializeEmptyFeatureTable()
    End Sub

    Protected Sub InitializeEmptyFeatureTable()
        ' The new table replaces the old one without raising FeatureChanged. Callers in this class
        ' call it only from a load or a reset.
        _dt = New DataTable

        ' Loading default columns can cause the SuppressFeatureChanged to get reset for some reason...
        Using New FeatureTableReloadSuppressor(Me)
            LoadDefaultAttributeColumns()
        End Using
    End Sub

    Protected Overridable Sub LoadDefaultAttributeColumns()
        ' Both columns are created through the shared AddAttributeColumn, which returns the
        ' existing ordinal when a name is already present. Running this on a table that already
        ' has them, as LoadFeatureTableFrom does, adds nothing.
        AddAttributeColumn(_dt, sFeatureID, GetType(Integer), Nothing, DataColumnViewState.GrayedOut)
        AddAttributeColumn(_dt, sFeature, GetType(Feature), _featureColumnGroup, DataColumnViewState.GrayedOut)
    End Sub

    ''' <summary>
    ''' Override this if you have a specific format (e.g. shp, dbf) for the features. This gets called when
    ''' the feature table is first initialized like when you set the source filename, or just call FeatureCount();
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub LoadFeatureTable()
        ' With no source filename the table stays empty, holding only its default columns. A
        ' missing file records an error message instead of throwing.
        If Not String.IsNullOrEmpty(SourceFilename) Then
            If Not IO.File.Exists(SourceFilename) Then
                ErrorMessage = SourceFileDoesntExistMessage
                Return
            End If

            ' Loading is chosen by lowercase extension. ".shp" works for any layer; ".hdf" and
            ' ".h5" are read only by IGeometryLayer layers. Any other extension leaves the table
            ' empty without an error.
            Dim ext As String = Path.GetExtension(SourceFilename).ToLowerInvariant
            If ext = ".shp" Then Call ShapefileStorage.LoadFeatureTable(SourceFilename, Me) : Return
            If TypeOf Me Is IGeometryLayer Then
                If ext = ".hdf" OrElse ext = ".h5" Then
                    ' The reader is disposed as soon as the geometry layer has read its tables.
                    Using hr As New H5Assist.H5Reader(SourceFilename)
                        CType(Me, IGeometryLayer).HDFLoadFeatureTable(hr)
                    End Using
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does not delete the source file.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Function SaveFeatureTable() As Boolean
        ' The up-to-date flag and ErrorMessage are reset whatever the internal save returns, so
        ' callers must check the returned Boolean.
        Dim b As Boolean = SaveFeatureTableInternal()
        _fileUpToDate = True
        ErrorMessage = ""
        Return b
    End Function

    ''' <summary>
    ''' Override this if you have a specific format (e.g. shp, dbf) for the features.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Function SaveFeatureTableInternal() As Boolean
        ' An unloaded table has nothing to write, so the result is False rather than writing an
        ' empty file.
        If Not IsFeatureTableLoaded() Then Return False
        If String.IsNullOrEmpty(SourceFilename) Then Return False
        Dim ext As String = Path.GetExtension(SourceFilename).ToLower
        ' Writing can call FeatureTable. Suppressing reloads here keeps a watcher event raised by
        ' this write from reloading the table in the middle of it.
        Using New FeatureTableReloadSuppressor(Me)
            If ext = ".shp" Then Return ShapefileStorage.WriteShapefile(Me, SourceFilename, "")
            If TypeOf Me Is IGeometryLayer Then
                If ext = ".hdf" OrElse ext = ".h5" Then
                    Using hw As New H5Assist.H5Writer(SourceFilename, True, False)
                        CType(Me, IGeometryLayer).HDFSaveFeatureTable(hw)
                    End Using
                    Return True
                End If
            End If
        End Using

        ' Reached for extensions that are neither ".shp" nor an HDF extension on a geometry layer;
        ' nothing is written.
        Return False
    End Function

    ''' <summary>
    ''' Removes all features from the feature table.  Does not delete the source file.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearFeatureTable()
        ' Drops the table and every cache built from it. The next FeatureTable call then reads the
        ' source again. The change counter is bumped, but FeatureChanged is not raised.
        _dt = Nothing
        _dtManager = New DatatableLoadManager
        _featureTime = Date.Now
        _featureSpatialIndex = Nothing
        System.Threading.Interlocked.Increment(_featureChangedCount)
        _sourceFileTimestampOnLoad = Date.MinValue
        _fileUpToDate = True
        _extent = Nothing
        ErrorMessage = ""
        ' Selected FIDs pointed at the dropped rows, so the selection is emptied too.
        ClearSelection()

        ' The base override clears the same extent and index again. Subclasses override it to drop
        ' caches of their own.
        OnFeatureTableCleared() 'call the overridable method
    End Sub

    Public Function IsFeatureTableLoaded() As Boolean
        ' Checks only the field, without triggering a load.
        If _dt Is Nothing Then Return False
        Return True
    End Function

    Private Sub LoadExternalFeatureTable(ByVal sender As Object, ByVal ev As EventArgs)
        Dim source As FeatureLayer = TryCast(sender, FeatureLayer)
        ' Ignores senders that are not feature layers.
        If source Is Nothing Then Return
        LoadFeatureTableFrom(source)
    End Sub

    Private Sub LoadFeatureTableFrom(flyr As FeatureLayer)
        ' Shares the source layer's DataTable object, not a copy. Columns added below are
        ' therefore added to the source layer's table as well. LoadFeatureTable then runs with
        ' this layer's own SourceFilename.
        _dt = flyr.FeatureTable()
        Using New FeatureTableReloadSuppressor(Me)
            LoadDefaultAttributeColumns()
            LoadFeatureTable()
        End Using
    End Sub

    Protected Overridable Sub ReloadFeatureTableIfNecessary()
        ' Clearing comes first because FeatureTable loads only when _dt is Nothing.
        If ShouldFeatureTableReload() Then
            ClearFeatureTable()
            FeatureTable()
        End If
    End Sub

    Protected Overridable Function ShouldFeatureTableReload() As Boolean
        ' A reload needs all of the following: the watcher flagged a change, no reload
        ' suppression, not a virtual layer, a source filename, and no edit in progress. Edits in
        ' memory therefore survive changes to the file on disk.
        If _fileUpToDate Then Return False
        If _suppressTableReloadCount > 0 Then Return False
        If TypeOf Me Is IVirtualFeatureLayer Then Return False
        If String.IsNullOrEmpty(SourceFilename) Then Return False
        If IsEditingData Then Return False
        Return True
    End Function

    Protected Overridable Sub OnFeatureTableCleared()
        _extent = Nothing
        _featureSpatialIndex = Nothing
    End Sub

    ''' <summary>
    ''' Indexed by row position. OnFeatureChanged, ClearFeatureTable and OnFeatureTableCleared set
    ''' it to Nothing.
    ''' </summary>
    Private _featureSpatialIndex As SpatialIndex(Of Integer)
    ''' <summary>
    ''' Feature indices filed by each feature's extent, built on first use and dropped on any
    ''' feature change.
    ''' </summary>
    Public Function EnsureSpatialIndex() As SpatialIndex(Of Integer)
        ' The field is read once into a local so that the check and the return see the same
        ' object.
        Dim spIdx = _featureSpatialIndex
        If spIdx IsNot Nothing Then Return spIdx
        ' An empty layer, or one without an extent, gets a default index that is not cached. So
        ' the next call checks again and builds a real index once features exist.
        If FeatureCount() = 0 OrElse Me.Extent Is Nothing Then Return SpatialIndex(Of Integer).DefaultSpatialIndex(Of Integer)()
        spIdx = New SpatialIndex(Of Integer)(Me.Extent)
        For fid = 0 To FeatureCount() - 1
            Dim ft As Feature = Feature(fid)
            ' Rows without a feature are left out, so an index query never returns their FIDs.
            If ft IsNot Nothing Then spIdx.Add(ft.GetExtent, fid)
        Next
        _featureSpatialIndex = spIdx
        Return spIdx
    End Function

#End Region

#Region " File IO Commands "

    Public Function Save() As Boolean
        Return SaveFeatureTable()
    End Function

#End Region

#Region " Layer gets "

    Public Sub AddManagedAttributeColumn(ByVal columnName As String, ByVal diskColumnName As String,
                                         ByVal columnType As Type, Optional group As DataColumnGroup = Nothing,
                                         Optional viewState As DataColumnViewState = DataColumnViewState.FreeRange,
                                         Optional readOnlyColumn As Boolean = False)
        ' An existing column of that name is reused, and it is still marked read-only when
        ' requested. Registering the column with the manager is what makes ReadManagedColumns and
        ' WriteManagedColumns include it under diskColumnName.
        Dim idx As Integer = AddAttributeColumn(columnName, columnType, group, viewState)
        If readOnlyColumn Then FeatureTable().Columns(idx).ReadOnly = True
        _dtManager.Add(columnName, diskColumnName, columnType, group, viewState)
    End Sub

    Protected Sub AddManagedWriteOnlyAttributeColumn(Of T As Structure)(ByVal diskColumnName As String, ByVal writeValue As Func(Of Integer, T))
        ' This column exists only on disk: no table column is created. Its values come from
        ' writeValue when the manager writes.
        _dtManager.AddWriteOnly(Of T)(diskColumnName, writeValue)
    End Sub

    Public ReadOnly Property DatatableManager As DatatableLoadManager
        Get
            Return _dtManager
        End Get
    End Property

    Protected Sub ReadManagedColumns(hr As H5Assist.H5Reader, datasetName As String)
        ' Forces a load before reading, so the managed columns are filled into the current table.
        DatatableManager.Read(hr, datasetName, FeatureTable())
    End Sub

    Protected Sub WriteManagedColumns(hw As H5Assist.H5Writer, datasetName As String)
        ' Forces a load first, so an unloaded layer writes its freshly loaded rows.
        DatatableManager.Write(hw, datasetName, FeatureTable())
    End Sub

    Public Overridable ReadOnly Property FeatureColumnName As String
        Get
            ' InsertFeatureInternal, SetFeatureEventless and Feature() use this name.
            ' LoadDefaultAttributeColumns always creates "Feature", so an override must also make
            ' sure its own column exists.
            Return sFeature
        End Get
    End Property

    Public Function AddAttributeColumn(ByVal columnName As String, ByVal columnType As Type, Optional group As DataColumnGroup = Nothing, Optional viewState As DataColumnViewState = DataColumnViewState.FreeRange) As Integer
        ' Goes through FeatureTable(), so calling it can load or reload the table.
        Return AddAttributeColumn(FeatureTable(), columnName, columnType, group, viewState)
    End Function

    Public Shared Function AddAttributeColumn(dt As DataTable, columnName As String, columnType As Type, Optional group As DataColumnGroup = Nothing, Optional viewState As DataColumnViewState = DataColumnViewState.FreeRange) As Integer
        Dim idx As Integer = dt.Columns.IndexOf(columnName)
        ' Returns the existing ordinal without checking that the column's type matches columnType.
        If idx <> -1 Then Return idx

        ' The column carries its view state and group for the attribute table. After Add, its
        ' Ordinal is the new last index.
        Dim dc As New CustomDataColumn(columnName, columnType, viewState, group)
        dt.Columns.Add(dc)
        Return dc.Ordinal
    End Function

    Public Sub AddAutoNameColumn()
        ' Features added later are renamed "<SimpleFeatureTypeName> n" from inside the
        ' FeatureAdded event, which fires before AddFeature returns. A name the caller writes to
        ' the row afterwards therefore replaces the generated one. Calling this twice subscribes
        ' twice, and no names are generated while FeatureChanged is suppressed.
        AddAttributeColumn("Name", GetType(String))
        AddHandler FeatureChanged, Sub(ob As Object, ev As FeatureChangedEventArgs)
                                       If ev.ChangeType = FeatureChangedType.FeatureAdded Then
                                           For Each i As Integer In ev.FeatureIndicesChanged
                                               SetUniqueFeatureName(i)
                                           Next
                                       End If
                                   End Sub
    End Sub

    Public Sub RemoveAttributeColumn(ByVal columnName As String)
        ' Loads the table first. The column is removed directly, without raising FeatureChanged.
        FeatureTable.Columns.Remove(columnName)
    End Sub

    Public Sub AppendFeatureTable(ByVal ftLayer As FeatureLayer)
        Dim sourceTable As DataTable = ftLayer.FeatureTable
        ' Both tables are fetched first, so lazy loads of either layer happen before any rows are
        ' added.
        Dim targetTable As DataTable = FeatureTable()

        'Get list of columns in source table that also exist in the target table
        Dim targetSrcColumns As New List(Of KeyValuePair(Of Integer, Integer))
        ' Pairs source and target ordinals for columns matched by name, writable on both sides,
        ' and of the same type or a Single/Double pair. Example: a source Double "Elev" and a
        ' target Single "Elev" are paired, and values are written into the Single column.
        For i As Integer = 0 To sourceTable.Columns.Count - 1
            If sourceTable.Columns(i).ReadOnly Then Continue For
            Dim tidx As Integer = targetTable.Columns.IndexOf(sourceTable.Columns(i).ColumnName)
            If tidx > -1 AndAlso targetTable.Columns(tidx).ReadOnly = False Then
                If targetTable.Columns(tidx).DataType Is sourceTable.Columns(i).DataType Then
                    targetSrcColumns.Add(New KeyValuePair(Of Integer, Integer)(i, tidx))
                ElseIf targetTable.Columns(tidx).DataType Is GetType(Single) AndAlso sourceTable.Columns(i).DataType Is GetType(Double) Then
                    targetSrcColumns.Add(New KeyValuePair(Of Integer, Integer)(i, tidx))
                ElseIf targetTable.Columns(tidx).DataType Is GetType(Double) AndAlso sourceTable.Columns(i).DataType Is GetType(Single) Then
                    targetSrcColumns.Add(New KeyValuePair(Of Integer, Integer)(i, tidx))
                End If
            End If
        Next

        ' FID and Feature are ordinary writable columns of matching type, so they are paired too.
        ' Each new row ends up with the source row's FID value and the same Feature object. Each
        ' AddFeature raises its own FeatureChanged before the attributes are copied.
        For i As Integer = 0 To ftLayer.FeatureCount() - 1
            Dim feature As Feature = ftLayer.Feature(i)
            Dim row As DataRow = AddFeature(feature)

            Dim srcRow As DataRow = ftLayer.FeatureRow(i)
            For Each de As KeyValuePair(Of Integer, Integer) In targetSrcColumns
                row(de.Value) = srcRow(de.Key)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Creates a duplicates of all features and all matching attributes (does not copy over data columns)
    ''' </summary>
    ''' <param name="copyFromLayer">Layer to copy from</param>
    ''' <remarks></remarks>
    Public Sub CopyFeaturesAndAttributes(ByVal copyFromLayer As FeatureLayer)
        ' Missing columns are created in this layer with the source column's type; read-only
        ' source columns are skipped. Unless a subclass overrides Feature, the feature object
        ' stored in the source row is added itself, not a copy.
        Dim sourceTable As DataTable = copyFromLayer.FeatureTable
        For i As Integer = 0 To copyFromLayer.FeatureCount() - 1
            Dim feature As Feature = copyFromLayer.Feature(i)
            Dim row As DataRow = AddFeature(feature)

            Dim sourceRow As DataRow = sourceTable.Rows(i)
            For Each col As DataColumn In sourceTable.Columns
                If col.ReadOnly Then Continue For
                ' For a column that already exists, its ordinal is reused even if its type differs
                ' from the source column's.
                Dim tcol As Integer = AddAttributeColumn(col.ColumnName, col.DataType)
                row(tcol) = sourceRow(col.Ordinal)
            Next
        Next
    End Sub

    ''' <summary>
    ''' As CopyFeaturesAndAttributes(copyFromLayer), for the features fids of copyFromLayer only.
    ''' </summary>
    Public Sub CopyFeaturesAndAttributes(fids As IEnumerable(Of Integer), copyFromLayer As FeatureLayer)
        ' Features are appended in the order fids lists them. Each source row is read by position,
        ' so every fid must be a valid index in copyFromLayer.
        Dim sourceTable As DataTable = copyFromLayer.FeatureTable
        For Each i As Integer In fids
            Dim row As DataRow = AddFeature(copyFromLayer.Feature(i))
            Dim sourceRow As DataRow = sourceTable.Rows(i)
            For Each col As DataColumn In sourceTable.Columns
                If col.ReadOnly Then Continue For
                row(AddAttributeColumn(col.ColumnName, col.DataType)) = sourceRow(col.Ordinal)
            Next
        Next
    End Sub

#End Region

#Region " Feature Layer Manipulation "

    Public Overridable Sub CopyTo(Of T As FeatureLayer)(fLayer As T)
        ' Copies the name, a copy of the table and the Symbology reference. DataTable.Copy copies
        ' rows, but object values such as features are shared between the two tables. The target's
        ' table is assigned directly, so no load event or ColumnChanged handler is set up on it.
        fLayer.Name = Name
        fLayer._dt = FeatureTable.Copy()
        fLayer.Symbology = Symbology
    End Sub

    Protected Sub OverrideFeatureTable(ByVal dt As DataTable)
        ' Swaps in the table without raising events or clearing the extent or spatial index.
        _dt = dt
    End Sub

    ''' <summary>
    ''' Override this if you are storing your feature table in other than a single
    ''' disk file. It is called when a RasMapper project is serialized, and when layers are deleted.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub DeleteSourceFiles()
        ' Does nothing when there is no filename or no file.
        If String.IsNullOrEmpty(SourceFilename) Then Return
        If Not IO.File.Exists(SourceFilename) Then Return
        Dim ext As String = Path.GetExtension(SourceFilename).ToLower

        Try
            ' ".shp" goes through ShapefileStorage. ".vrt" deletes each listed source it can,
            ' ignoring failures for each one, then the VRT itself. Any other extension deletes
            ' just the file. Any exception ends the method without reporting it, and the in-memory
            ' table is never touched.
            If ext = ".shp" Then
                Call ShapefileStorage.Delete(SourceFilename)
            ElseIf ext = ".vrt" Then
                For Each src In GDALAssist.GDALRaster.GetVRTSources(SourceFilename)
                    Try
                        If IO.File.Exists(src) Then IO.File.Delete(src)
                    Catch ex As Exception
                    End Try
                Next
                IO.File.Delete(SourceFilename)
            ElseIf IO.File.Exists(SourceFilename) Then
                IO.File.Delete(SourceFilename)
            End If
        Catch ex As Exception
            Return
        End Try
    End Sub

    Public Function ColumnNames(ParamArray types() As Type) As List(Of String)
        Dim names As New List(Of String)
        ' Reads _dt directly, so the table must already be loaded. With no types given, every
        ' column name is returned; otherwise only columns whose type is in the list.
        For Each dc As DataColumn In _dt.Columns
            If types.Count = 0 OrElse types.Contains(dc.DataType) Then
                names.Add(dc.ColumnName)
            End If
        Next
        Return names
    End Function
#End Region

    Public Overridable Function GetUniqueColumnGroups() As List(Of DataColumnGroup)
        ' Plain DataColumns and columns without a group are skipped. Each group object appears
        ' once, in the order the HashSet enumerates them.
        Dim hs As New HashSet(Of DataColumnGroup)
        For Each col As DataColumn In FeatureTable.Columns
            Dim dc As CustomDataColumn = TryCast(col, CustomDataColumn)
            If dc Is Nothing OrElse dc.Group Is Nothing Then Continue For
            hs.Add(dc.Group)
        Next
        Return hs.ToList
    End Function

    ''' <summary>
    ''' New groups with the names and visibility of GetUniqueColumnGroups, so that a caller can
    ''' change their visibility without touching this layer's columns.
    ''' </summary>
    Public Overridable Function GetUniqueColumnGroupCopies() As List(Of DataColumnGroup)
        ' The copies carry only the display name and visibility, so they are not linked back to
        ' this layer's columns.
        Return GetUniqueColumnGroups().Select(Function(grp) New DataColumnGroup(grp.DisplayName, grp.IsVisible)).ToList
    End Function

#Region " Feature Manipulation "

    Public Function AddFeature(ByVal feature As Feature) As DataRow
        ' Appends, so the new FID is the current feature count; for example, with 4 features the
        ' new one is FID 4.
        Return InsertFeature(FeatureCount, feature)
    End Function

    Public Function InsertFeature(ByVal fID As Integer, ByVal feature As Feature) As DataRow
        ' The row is in place before the event fires, so handlers can read it. Rows after fID
        ' shift up one without having their stored FID rewritten.
        Dim row As DataRow = InsertFeatureInternal(fID, feature)
        FeatureChangedInternal(New FeatureChangedEventArgs(fID, FeatureChangedType.FeatureAdded))
        Return row
    End Function

    ''' <summary>
    ''' Does a fast insert of a range of features that come after the last feature. Returns a list of the datatable rows corresponding to the newly added features.
    ''' </summary>
    ''' <param name="ftList">A list of features to add</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddFeatureRange(ftList As List(Of Feature)) As List(Of DataRow)
        ' IDs are consecutive from the current count. For example, 3 features added to 10 get FIDs
        ' 10, 11 and 12, and one FeatureAdded event covers all of them. An empty list still raises
        ' an event, with no indices.
        Dim fIndex As Integer = FeatureCount()
        Dim rows As New List(Of DataRow)
        Dim idlist As New List(Of Integer)
        For Each ft As Feature In ftList
            Dim id As Integer = fIndex + idlist.Count
            idlist.Add(id)
            rows.Add(InsertFeatureInternal(id, ft))
        Next
        FeatureChangedInternal(New FeatureChangedEventArgs(idlist, FeatureChangedType.FeatureAdded))
        Return rows
    End Function

    Private Function InsertFeatureInternal(fID As Integer, feature As Feature) As DataRow
        ' Other columns keep the table's defaults. DataRowCollection.InsertAt appends when the
        ' position is past the end.
        Dim table As DataTable = FeatureTable()
        Dim row As DataRow = table.NewRow
        row(FeatureColumnName) = feature
        row(sFeatureID) = fID
        table.Rows.InsertAt(row, fID)
        Return row
    End Function

    ''' <summary>
    ''' Values are assigned by column ordinal. Extra values beyond the column count throw, and
    ''' missing ones leave defaults. The FID column is not set here.
    ''' </summary>
    Private Function InsertRowInternal(fId As Integer, rowObjs As IList(Of Object)) As DataRow
        Dim table As DataTable = FeatureTable()
        Dim row As DataRow = table.NewRow
        For i As Integer = 0 To rowObjs.Count - 1
            row(i) = rowObjs(i)
        Next
        table.Rows.InsertAt(row, fId)
        Return row
    End Function

    Public Function InsertFeatureRange(fidFeatureMap As Dictionary(Of Integer, Feature)) As Dictionary(Of Integer, DataRow)
        ' Inserting in ascending order means each id ends up at its own position, since lower ids
        ' are placed first. For example, ids {5, 2} with 4 existing rows insert at 2 and then at
        ' 5.
        Dim ordIDs As IEnumerable(Of Integer) = (From kvp In fidFeatureMap Select kvp.Key).OrderBy(Function(f) f)
        Dim idRowMap As New Dictionary(Of Integer, DataRow)
        For Each id As Integer In ordIDs
            Dim ft As Feature = fidFeatureMap(id)
            idRowMap.Add(id, InsertFeatureInternal(id, ft))
        Next
        FeatureChangedInternal(New FeatureChangedEventArgs(ordIDs, FeatureChangedType.FeatureAdded))
        Return idRowMap
    End Function

    Public Sub InsertDatarowRange(rowMap As Dictionary(Of Integer, IList(Of Object)))
        ' Same ascending order as InsertFeatureRange, but no FeatureChanged is raised. The extent,
        ' spatial index and change count stay as they were until the caller sends a notification.
        Dim ordIDs As IEnumerable(Of Integer) = (From kvp In rowMap Select kvp.Key).OrderBy(Function(f) f)
        For Each id As Integer In ordIDs
            InsertRowInternal(id, rowMap(id))
        Next
    End Sub

    Public Function SetFeature(ByVal fID As Integer, ByVal feature As Feature) As DataRow
        ' Raises FeatureModified, which clears the cached extent because a feature can shrink.
        Dim row As DataRow = SetFeatureEventless(fID, feature)
        FeatureChangedInternal(New FeatureChangedEventArgs(fID, FeatureChangedType.FeatureModified))

        Return row
    End Function

    Private Function SetFeatureEventless(fid As Integer, ft As Feature) As DataRow
        ' Uses _dt directly, with no load or reload check. An index past the end throws. The
        ' stored FID is rewritten to the row position.
        Dim row As DataRow = _dt.Rows(fid)
        row(sFeatureID) = fid
        row(FeatureColumnName) = ft
        Return row
    End Function

    Public Sub DeleteFeature(ByVal fID As Integer)
        ' The feature is read before its row is removed so the event arguments can carry it. Later
        ' rows shift down one position.
        Dim ftr As Feature = Feature(fID)
        _dt.Rows.RemoveAt(fID)
        ValidateSelectedFeatures()
        FeatureChangedInternal(New FeatureChangedEventArgs(fID, FeatureChangedType.FeatureDeleted, ftr))
    End Sub

    Public Sub DeleteFeatureRange(ByVal fIDs As IEnumerable(Of Integer))
        ' Removing from the highest index down keeps pending indices valid. For example, {2, 5}
        ' removes 5 first, so row 2 is still the intended one.
        Dim sid As IEnumerable(Of Integer) = fIDs.OrderByDescending(Function(f) f)
        Dim delFeatures As New List(Of Feature)
        For Each id As Integer In sid
            delFeatures.Add(Feature(id))
            _dt.Rows.RemoveAt(id)
        Next
        ValidateSelectedFeatures()
        FeatureChangedInternal(New FeatureChangedEventArgs(sid, FeatureChangedType.FeatureDeleted, delFeatures))
    End Sub

    Public Sub DeleteFeatureRange(ByVal start As Integer, ByVal count As Integer)
        Dim delFeatures As New List(Of Feature)
        Dim idlist As New List(Of Integer)
        ' Counts down from the last index. For example, start 3 with count 2 removes row 4 and
        ' then row 3, and the event lists them in that order.
        For i As Integer = start + count - 1 To start Step -1
            idlist.Add(i)
            delFeatures.Add(Feature(i))
            _dt.Rows.RemoveAt(i)
        Next
        ValidateSelectedFeatures()
        FeatureChangedInternal(New FeatureChangedEventArgs(idlist, FeatureChangedType.FeatureDeleted, delFeatures))
    End Sub

    Public Sub DeleteAllFeatures()
        ' An unloaded or empty table raises no event.
        If _dt Is Nothing OrElse _dt.Rows.Count = 0 Then Return

        Dim numFeatures As Integer = FeatureCount()
        Dim delFeatures As New List(Of Feature)
        For i As Integer = 0 To numFeatures - 1
            delFeatures.Add(Feature(i))
        Next
        ' Every feature is read before any row is removed, so the event pairs indices 0 to n-1
        ' with the features that were there. Removal then runs from the end.
        For i As Integer = numFeatures - 1 To 0 Step -1
            _dt.Rows.RemoveAt(i)
        Next

        ' Nothing remains, so the selection is cleared instead of trimmed.
        ClearSelection()
        FeatureChangedInternal(New FeatureChangedEventArgs(Linq.Enumerable.Range(0, numFeatures), FeatureChangedType.FeatureDeleted, delFeatures))
    End Sub

#Region " HDFModifiable Layer Specific Calls "

    ''' <summary>
    ''' This is to comply with the HDFModifiable infrastructure. It creates an immutable view of the target feature.
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <remarks></remarks>
    Public Sub EnsureImmutableFeature(fid As Integer)
        ' BeforeFeatureSave sees the editable form before it is replaced by its saved form. The
        ' replacement raises no FeatureChanged, and features that are not editable are left as
        ' they are.
        Dim ft As Feature = Feature(fid)
        If TypeOf ft Is IEditableFeature Then
            BeforeFeatureSave(fid, DirectCast(ft, IEditableFeature))
            SetFeatureEventless(fid, DirectCast(ft, IEditableFeature).Save)
        End If
    End Sub

    Public Sub EnsureAllFeaturesImmutable()
        For i As Integer = 0 To FeatureCount() - 1
            EnsureImmutableFeature(i)
        Next
    End Sub

    Public Function EditableFeature(ByVal fid As Integer) As IEditableFeature
        ' An editable feature already in the row is returned as is. Otherwise a mutable view
        ' replaces the stored feature without an event, so later Feature(fid) calls return that
        ' view until EnsureImmutableFeature swaps it back.
        Dim ft As Feature = Feature(fid)
        If TypeOf ft Is IEditableFeature Then Return DirectCast(ft, IEditableFeature)

        Dim mutFt As IEditableFeature = ft.GetMutableView
        SetFeatureEventless(fid, DirectCast(mutFt, Feature))
        Return mutFt
    End Function

#End Region

    Public Sub NotifyFeatureModified(ByVal fID As Integer)
        ' For callers that changed a feature object in place: this runs the same cache resets and
        ' event as SetFeature.
        FeatureChangedInternal(New FeatureChangedEventArgs(fID, FeatureChangedType.FeatureModified))
    End Sub

    Public Sub NotifyFeatureModified(ByVal fIDs As IList(Of Integer))
        FeatureChangedInternal(New FeatureChangedEventArgs(fIDs, FeatureChangedType.FeatureModified))
    End Sub

    Public Sub NotifyFeatureChanged(ftce As FeatureChangedEventArgs)
        FeatureChangedInternal(ftce)
    End Sub

    ''' <summary>
    ''' Raises the change even while FeatureChanged is suppressed, and replots the map when
    ''' replot is True.
    ''' </summary>
    Public Sub ForceFeatureChange(args As FeatureChangedEventArgs, replot As Boolean)
        ' Skips the suppression check but runs the same steps as FeatureChangedInternal. A virtual
        ' layer's source is notified through its own FeatureChangedInternal, so the source's
        ' suppression still applies.
        OnFeatureChanged(args)
        RaiseEvent FeatureChanged(Me, args)
        If TypeOf Me Is IVirtualFeatureLayer Then
            CType(Me, IVirtualFeatureLayer).SourceLayer.FeatureChangedInternal(args)
        End If
        ' Replots the whole map only when asked and only when a mapper exists.
        If replot AndAlso SharedData.RasMapper IsNot Nothing Then SharedData.RasMapper.PlotLayers(Nothing)
    End Sub

    Private Sub FeatureChangedInternal(ByVal args As FeatureChangedEventArgs)
        ' While suppressed, OnFeatureChanged is skipped too. The extent, spatial index, timestamp
        ' and counter are then left stale until something clears them.
        If _suppressFeatureChanged <= 0 Then
            OnFeatureChanged(args)
            RaiseEvent FeatureChanged(Me, args)
            ' A virtual layer shares its source's table, so the same indices are valid there. The
            ' source layer resets its caches and raises its own event.
            If TypeOf Me Is IVirtualFeatureLayer Then
                CType(Me, IVirtualFeatureLayer).SourceLayer.FeatureChangedInternal(args)
            End If
        End If
    End Sub

    Protected Overridable Sub OnFeatureChanged(ByVal args As FeatureChangedEventArgs)
        ' Added features only grow an extent that was already computed. An uncomputed extent stays
        ' Nothing and is built in full later.
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            If _extent IsNot Nothing Then
                For Each i As Integer In args.FeatureIndicesChanged
                    _extent = Utilities.Vector.MaximumExtent(_extent, Feature(i), False)
                Next
            End If
        Else
            ' Modified or deleted features can shrink the extent, which cannot be worked out
            ' incrementally, so it is dropped.
            _extent = Nothing
        End If

        _featureTime = Date.Now
        _featureSpatialIndex = Nothing
        System.Threading.Interlocked.Increment(_featureChangedCount)
        ' Deleted rows are gone, so only added and modified FIDs have their attributes reset.
        If args.ChangeType <> FeatureChangedType.FeatureDeleted Then
            For Each fid In args.FeatureIndicesChanged
                ResetFeatureAttributes(fid)
            Next
        End If
    End Sub

    Protected Overridable Sub ResetFeatureAttributes(fid As Integer)
        'does nothing
    End Sub

    Public Overridable Function GetFeatureDisplayLabel(fid As Integer) As String
        'for anyone who overrides, know that this is a public method, its the name you see when you do stuff like flash out a selected feature
        Dim s As String = GetFeatureName(fid)
        ' A missing or empty name falls back to the index as text; for example, an unnamed feature
        ' 7 shows "7".
        If String.IsNullOrEmpty(s) Then Return fid.ToString
        Return s
    End Function

    Public Overridable Function GetFeatureName(fid As Integer) As String
        ' Without a "Name" column the index text is returned. With one, a DBNull or non-string
        ' value gives Nothing, so callers may get Nothing back.
        If Not FeatureTable.Columns.Contains("Name") Then Return fid.ToString
        Return TryCast(FeatureRow(fid).Item("Name"), String)
    End Function

    Public Overridable Sub SetFeatureName(fid As Integer, newName As String)
        ' Silently does nothing when the table has no "Name" column. The write raises
        ' ColumnChanged, so actions registered for "Name" run.
        If Not FeatureTable.Columns.Contains("Name") Then Return
        FeatureRow(fid).Item("Name") = newName
    End Sub

    Public Sub SetUniqueFeatureName(fid As Integer)
        ' Takes the lowest free "<SimpleFeatureTypeName> n" name.
        SetFeatureName(fid, GetUniqueFeatureName())
    End Sub

    Public Function FeatureCount() As Integer
        ' Goes through FeatureTable(), so each call can trigger a load or a reload. Loops that
        ' call it every pass also re-check for a reload every pass.
        Return FeatureTable.Rows.Count
    End Function

    ''' <summary>
    ''' A layer that shows only some rows of its table (a filtered view of a source layer) returns
    ''' the test a row must pass to belong to it. Nothing means every row belongs.
    ''' </summary>
    Public Overridable ReadOnly Property FeatureRowFilter As Predicate(Of DataRow)
        Get
            ' Nothing here, so every row counts as part of the layer.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Indices of the rows that pass FeatureRowFilter, in table order.
    ''' </summary>
    Public Function FilteredFIDS() As List(Of Integer)
        ' The filter is read once and applied to every row, in row order.
        Dim filter As Predicate(Of DataRow) = FeatureRowFilter
        Dim fids As New List(Of Integer)
        For fid As Integer = 0 To FeatureCount() - 1
            If filter Is Nothing OrElse filter(FeatureRow(fid)) Then fids.Add(fid)
        Next
        Return fids
    End Function

    Public Function FilteredFeatureCount() As Integer
        Return FilteredFIDS().Count
    End Function

    ''' <summary>
    ''' This probably creates a new deep copy every time its called. Expensive!
    ''' </summary>
    ''' <param name="fId">Index</param>
    ''' <returns>Copy of the feature.  Changes must be saved back.</returns>
    ''' <remarks></remarks>
    Public Overridable Function Feature(ByVal fId As Integer) As Feature
        ' An index past the end returns Nothing, or throws in debug mode. A negative index reaches
        ' Rows(), which throws. Values that are not features come back as Nothing.
        Dim dt As DataTable = FeatureTable()
        If fId >= dt.Rows.Count Then
            If SharedData.DebugMode Then Throw New IndexOutOfRangeException
            Return Nothing
        End If
        Return TryCast(dt.Rows(fId).Item(FeatureColumnName), Feature)
    End Function

    Public Function FeatureRow(ByVal fID As Integer) As DataRow
        Dim dt As DataTable = FeatureTable()
        ' Same bounds handling as Feature(): past the end gives Nothing, or throws in debug mode.
        If fID >= dt.Rows.Count Then
            If SharedData.DebugMode Then Throw New IndexOutOfRangeException
            Return Nothing
        End If
        Return dt.Rows(fID)
    End Function

    Public Function FeaturesTime() As DateTime
        ' Forces a load or reload first, so the time reflects the data actually held.
        FeatureTable()
        Return _featureTime
    End Function

    Public Function FeatureChangedCount() As Long
        ' Does not force a load, so an unloaded layer returns the count as it stands.
        Return _featureChangedCount
    End Function

    Public Overridable Function AvailableFeatureTypes() As List(Of Type)
        ' Returns the shared list itself, not a copy.
        Return _typeList
    End Function

    Public Function ActualFeatureTypes() As List(Of Type)
        ' Needs a feature in every row, because GetType is called on each one.
        Return Features().Select(Function(ft As Feature) ft.GetType()).Distinct().ToList()
    End Function

    ''' <summary>
    ''' Returns true if all feature types can be stored in a column of type t
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ColumnMatchesType(colIdx As Integer, t As Type) As Boolean
        ' The answer depends only on the column's type: True when it is Point2DCollection.
        Dim coltype As Type = FeatureTable.Columns(colIdx).DataType
        If coltype Is GetType(Point2DCollection) Then Return True
        Return False
    End Function

    Public Overridable Sub ComputeExtent()
        _extent = Nothing 'causes compute extent to run again
        ' An empty layer keeps a Nothing extent; the Extent property then retries on every read.
        If FeatureCount() = 0 Then Return
        ' Casts every feature to IExtent, so each row must hold a feature.
        _extent = New Extent(Features.Cast(Of IExtent).ToArray)
    End Sub

    Public Overridable Sub MD5HashAppend(hash As Utility.Hash)
        ' Loads first, then hashes features in row order, so reordering rows changes the hash.
        FeatureTable()
        For i As Integer = 0 To FeatureCount() - 1
            Feature(i).MD5HashAppend(hash)
        Next
    End Sub

    Public Function GetLayerUpdateXML(doc As Xml.XmlDocument) As Xml.XmlElement
        ' Carries only the layer name, with no feature data.
        Dim xmlLayer As Xml.XmlElement = doc.CreateElement("Layer")
        xmlLayer.SetAttribute("Name", Me.Name)
        Return xmlLayer
    End Function

    Public Sub EnsureAllFeaturesHaveUniqueNames()
        ' Compares each name with every earlier name, so n features cost about n squared over 2
        ' comparisons. The first occurrence keeps its name. For example, "Gate" then "gate"
        ' renames the second (the match ignores case) to the lowest free generated name; empty
        ' names are renamed too.
        For i As Integer = 0 To FeatureCount() - 1
            Dim name As String = GetFeatureName(i)
            If String.IsNullOrEmpty(name) Then
                SetUniqueFeatureName(i)
            Else
                For j As Integer = 0 To i - 1
                    If GetFeatureName(j).Equals(name, StringComparison.CurrentCultureIgnoreCase) Then
                        SetUniqueFeatureName(i)
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' The name after the highest numbered one: with "Pump Station 1" and "Pump Station 4" present it is "Pump Station 5".
    ''' </summary>
    ''' <param name="prefix">Nothing uses SimpleFeatureTypeName</param>
    Public Function GetSequentialFeatureName(prefix As String) As String
        ' Only names made of the prefix, one space and an integer count. For example, "Pump
        ' Station 1" and "Pump Station 4" give "Pump Station 5", and "Pump Station X" is ignored.
        ' Gaps are never reused, unlike GetUniqueFeatureName.
        If prefix Is Nothing Then prefix = SimpleFeatureTypeName
        Dim highest As Integer = 0
        For fid As Integer = 0 To FeatureCount() - 1
            Dim name As String = GetFeatureName(fid)
            Dim num As Integer
            If name IsNot Nothing AndAlso name.StartsWith(prefix & " ") AndAlso Integer.TryParse(name.Substring(prefix.Length + 1), num) Then
                highest = System.Math.Max(highest, num)
            End If
        Next
        Return prefix & " " & (highest + 1).ToString
    End Function

    Public Overridable Function GetUniqueFeatureName() As String
        ' Tries 1, 2, 3 and so on, so gaps are reused. For example, "Feature 1" and "Feature 3"
        ' give "Feature 2". Each try scans every feature name.
        Dim index As Integer = 1
        While ContainsFeatureName(SimpleFeatureTypeName & " " & index.ToString)
            index += 1
        End While
        Return SimpleFeatureTypeName & " " & index.ToString
    End Function

    Public Function ContainsFeatureName(name As String) As Boolean
        Return (GetFeatureByName(name) <> -1)
    End Function

    Public Function GetFeatureByName(name As String) As Integer
        ' Nothing never matches, while an empty string matches the first row whose name is empty
        ' or Nothing. Other names are compared after trimming and lowercasing, so " Pump " matches
        ' "pump".
        If name Is Nothing Then Return -1

        For i As Integer = 0 To FeatureCount() - 1
            If String.IsNullOrEmpty(GetFeatureName(i)) Then
                If String.IsNullOrEmpty(name) Then
                    Return i
                Else
                    Continue For 'there is nothing to compare to name
                End If
            End If
            If GetFeatureName(i).Trim.ToLower = name.Trim.ToLower Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The column's value for each feature, in feature order.
    ''' </summary>
    Public Function GetValuesFromColumn(columnName As String) As List(Of Object)
        ' Values come in row order, DBNull included. A missing column throws ArgumentException
        ' naming the column and the layer.
        Dim ft As DataTable = FeatureTable()
        Dim colIdx As Integer = ft.Columns.IndexOf(columnName)
        If colIdx = -1 Then Throw New ArgumentException("Column " & columnName & " not found in layer " & Name)
        Return (From row As DataRow In ft.Rows Select row(colIdx)).ToList()
    End Function

    ''' <summary>
    ''' Set by callers that only add features and save. This layer keeps no quad tree of its own,
    ''' so there is nothing for it to switch off.
    ''' </summary>
    Public Property DisableQuadTree As Boolean

    Public Function GetUniqueColumnStringValue(columnName As String, prefix As String) As String
        Dim ft As DataTable = FeatureTable()
        ' A missing column gives "". Otherwise the lowest free number is used; for example, prefix
        ' "Zone" with "Zone 1" present gives "Zone 2".
        Dim colIdx As Integer = FeatureTable.Columns.IndexOf(columnName)
        If colIdx = -1 Then Return ""

        Dim index As Integer = 1
        While ContainsColumnStringValue(ft, colIdx, prefix & " " & index.ToString)
            index += 1
        End While
        Return prefix & " " & index.ToString
    End Function

    Public Function ContainsColumnStringValue(colIdx As Integer, value As String) As Boolean
        ' Exposes the shared search for the current table.
        Return ColumnStringValueIndex(FeatureTable(), colIdx, value) >= 0
    End Function

    Public Function ContainsColumnStringValue(colName As String, value As String) As Boolean
        Return ColumnStringValueIndex(FeatureTable(), FeatureTable().Columns.IndexOf(colName), value) >= 0
    End Function

    Private Function ContainsColumnStringValue(dt As DataTable, colIdx As Integer, value As String) As Boolean
        Return ColumnStringValueIndex(dt, colIdx, value) >= 0
    End Function

    Private Function ColumnStringValueIndex(dt As DataTable, colIdx As Integer, value As String) As Integer
        ' Loops over FeatureCount() rows of dt, so dt must be this layer's table. An empty or
        ' Nothing value matches the first cell that is empty or not a string.
        For i As Integer = 0 To FeatureCount() - 1
            Dim val As String = TryCast(dt.Rows(i).Item(colIdx), String)
            If String.IsNullOrEmpty(val) Then
                If String.IsNullOrEmpty(value) Then Return i
                Continue For
            End If
            If val = value Then Return i
        Next
        Return -1
    End Function

    Protected Function ReadVariableUnitDataset(h5Filename As String, dset As String) As List(Of TimeSeriesVariable)
        Using h5r As New H5Assist.H5Reader(h5Filename) 'read variables and units
            Return ReadVariableUnitDataset(h5r, dset)
        End Using
    End Function

    Protected Function ReadVariableUnitDataset(h5r As H5Assist.H5Reader, dset As String) As List(Of TimeSeriesVariable)
        ' Returns Nothing when the dataset or its Variable_Unit attribute is missing, or when the
        ' shapes disagree.
        If Not h5r.ExistsAsDataset(dset) Then Return Nothing
        If Not h5r.ExistsAsAttribute(dset, "Variable_Unit") Then Return Nothing

        Dim val As Single(,) = Nothing
        h5r.ReadDataset(dset, val)

        Dim tsUnit As String(,) = Nothing
        h5r.ReadAttribute(dset, "Variable_Unit", tsUnit)
        If tsUnit Is Nothing Then Return Nothing

        ' The value array is laid out as [time step, variable], and the attribute as [variable,
        ' name or unit]. For example, values of 100x3 with a 3x2 attribute give 3 variables of 100
        ' values each.
        Dim rowCount As Integer = val.GetLength(1)
        If tsUnit.GetLength(1) <> 2 Then Return Nothing
        If tsUnit.GetLength(0) <> rowCount Then Return Nothing

        Dim existingTSVs As New List(Of TimeSeriesVariable)
        For i As Integer = 0 To rowCount - 1
            ' Copies column i of the value array into its own series.
            Dim ts As Single() = New Single(val.GetLength(0) - 1) {}
            For j As Integer = 0 To ts.Length - 1
                ts(j) = val(j, i)
            Next

            existingTSVs.Add(New TimeSeriesVariable(tsUnit(i, 0).Trim, tsUnit(i, 1).Trim, ts))
        Next
        Return existingTSVs
    End Function

    Protected Sub PlotTimeSeriesVariable(fid As Integer, dateTimes() As System.DateTime, tsv As TimeSeriesVariable)
        ' The plot title names the variable and the feature.
        Dim title As String = tsv.VariableName & " Across " & GetFeatureName(fid).InSingleQuotes

        Dim values As Single() = tsv.TimeSeries
        ' A variable with no series shows a message instead of an empty plot.
        If values Is Nothing Then
            MessageBox.Show("Could not read structure data from disk.")
            Return
        End If

        Dim plot As New PlotTimeSeries(title, SharedData.RasMapper)
        plot.SetMultiTimeSeries(New String() {GetFeatureName(fid)}, tsv.VariableName, tsv.Units, New IList(Of DateTime)() {dateTimes}, New List(Of Single())({values}))
        plot.Show()
    End Sub

    Protected Sub PlotTimeSeriesVariables(fid As Integer, dateTimes() As System.DateTime, yAxisTitle As String, tsvs As List(Of TimeSeriesVariable))
        ' The title and unit come from the first variable, even when that variable is skipped
        ' below.
        If tsvs.IsNullOrEmpty Then Return

        Dim tsv As TimeSeriesVariable = tsvs.FirstOrDefault
        Dim title As String = tsv.VariableName & " Across " & GetFeatureName(fid).InSingleQuotes

        ' Build the data lists and units hash
        Dim datasets As New List(Of Single())
        Dim dateList As New List(Of IList(Of DateTime))
        Dim units As New HashSet(Of String)
        Dim tsvNames As New List(Of String)

        For i As Integer = 0 To tsvs.Count - 1
            Dim tsVar As TimeSeriesVariable = tsvs(i)
            Dim ts As Single() = tsVar.TimeSeries
            ' Empty series are skipped, as are series whose first value is above 3.0E+38.
            If ts.IsNullOrEmpty Then Continue For
            If ts.First > 3.0E+38 Then Continue For
            datasets.Add(ts)
            dateList.Add(dateTimes)
            units.Add(tsVar.Units)
            tsvNames.Add(tsVar.VariableName)
        Next

        Dim plot As New PlotTimeSeries(title, SharedData.RasMapper)
        plot.SetMultiTimeSeries(tsvNames, yAxisTitle, tsv.Units, dateList, datasets)
        plot.Show()
    End Sub

    ''' <summary>
    ''' Usually when you plot a feature layer with a particular plot option selected it will render the feature layer
    ''' the same every time, no matter what you've selected in the plot options. This lets you override that behavior, 
    ''' since some stuff does not have that concept.
    ''' </summary>
    ''' <param name="plotOption"></param>
    ''' <param name="renderModifier"></param>
    ''' <param name="overrideType"></param>
    ''' <remarks></remarks>
    Public Sub SetRenderOverride(plotOption As String, renderModifier As RenderModifier, overrideType As RenderOverrideType)
        ' One override per plot option name; a later call replaces the earlier one.
        _renderOverrides(plotOption) = New PlotOptionRenderOverride(plotOption, renderModifier, overrideType)
    End Sub

    Private _renderOverrides As New Dictionary(Of String, PlotOptionRenderOverride)

    Private Function GetSelectedRenderOverrides() As List(Of PlotOptionRenderOverride)
        Dim plotRenderOverrides As New List(Of PlotOptionRenderOverride)
        ' Collected in SelectedPlotOptions order, which is the order they render in.
        For Each plotOption As PlotOption In SelectedPlotOptions
            If _renderOverrides.ContainsKey(plotOption.Name) Then
                plotRenderOverrides.Add(_renderOverrides(plotOption.Name))
            End If
        Next
        Return plotRenderOverrides
    End Function

    Private Class PlotOptionRenderOverride
        Public PlotOption As String
        Public RenderModifier As RenderModifier
        Public OverrideType As RenderOverrideType
        Public Sub New(po As String, rm As RenderModifier, type As RenderOverrideType)
            PlotOption = po
            RenderModifier = rm
            OverrideType = type
        End Sub
    End Class

    Public Overrides Sub PlotLayer(ByVal plot As Plot, ByVal g As Graphics)
        Dim r As RasterM = plot.Raster
        ' The table is loaded before Extent is read, so a layer whose source was just set has a
        ' real extent to test.
        FeatureTable() 'to make sure the layer gets loaded (e.g., in case the source filename is set)
        If r.Overlaps(Extent) Then
            Me.PlotRaster(plot, g)

            Dim plotRenderOverrides As List(Of PlotOptionRenderOverride) = GetSelectedRenderOverrides()

            'There can be multiple plot options selected at a time like for a computational mesh. e.g. if you can plot both velocity and wse on a mesh, picking one doesn't deselect the others.
            For Each renderOverride As PlotOptionRenderOverride In plotRenderOverrides.Where(Function(ro) ro.OverrideType = RenderOverrideType.BeforeNormalRender)
                renderOverride.RenderModifier.PlotLayer(plot, g)
            Next

            Dim suppressRender As Boolean = False
            ' Any selected "instead" override turns off normal drawing, and every one of them is
            ' drawn.
            For Each renderOverride As PlotOptionRenderOverride In plotRenderOverrides.Where(Function(ro) ro.OverrideType = RenderOverrideType.InsteadOfNormalRender)
                suppressRender = True
                renderOverride.RenderModifier.PlotLayer(plot, g)
            Next
            If Not suppressRender Then PlotFeatures(plot, g)

            For Each renderOverride As PlotOptionRenderOverride In plotRenderOverrides.Where(Function(ro) ro.OverrideType = RenderOverrideType.AfterNormalRender)
                renderOverride.RenderModifier.PlotLayer(plot, g)
            Next

            PlotLabelFeatures(plot, g)
        End If
    End Sub

    ''' <summary>
    ''' Raster corners! Geometries can look broken between tiles since display is pixel based. You can use this to plot them on top of everything
    ''' but the other geometry layers with raster corners to make them look less broken.
    ''' </summary>
    ''' <param name="plot">the plot</param>
    ''' <param name="g">the graphics where this should be drawn</param>
    ''' <remarks></remarks>
    Public Overridable Sub PlotLabelFeatures(ByVal plot As Plot, ByVal g As Graphics)
        ' The label grid array is reused for every feature. A cell whose column was not found
        ' (index -1) is not assigned, so it keeps an earlier feature's text, or Nothing for the
        ' first.
        If Not LabelFeatures Then Return
        Dim r As RasterM = plot.Raster
        Dim dt As DataTable = FeatureTable()
        Dim f As Font = SharedData.RegularFont
        ' The brush is created per call and disposed at the end; the shared font is not.
        Dim b As Brush = New SolidBrush(LabelFeaturesColor)
        Dim bufferMask() As Byte = plot.BufferMask()
        Dim labelColIdxs As Integer(,) = FeatureLabelColumnIndexes()

        Dim uBoundRow As Integer = LabelFeatureColumnNames.GetUpperBound(0)
        Dim uBoundCol As Integer = LabelFeatureColumnNames.GetUpperBound(1)
        Dim labels(uBoundRow, uBoundCol) As String
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim f2 As Feature = Feature(i)
            If f2 Is Nothing Then Continue For

            Dim pt As PointM = f2.LabelPoint(Me)
            ' Features whose label point has a NaN X, or lies outside the current raster, are not
            ' labelled. The label point is then turned into pixel column and row.
            If Double.IsNaN(pt.X) OrElse Not r.Contains(pt) Then Continue For
            Dim c As Integer = r.Col(pt.X)
            Dim rw As Integer = r.Row(pt.Y)

            For c1 As Integer = 0 To uBoundRow
                For c2 As Integer = 0 To uBoundCol
                    Dim idx As Integer = labelColIdxs(c1, c2)
                    If idx >= 0 Then
                        ' DBNull converts to an empty string through ToString.
                        labels(c1, c2) = FeatureRow(i)(idx).ToString
                    ElseIf idx = Integer.MinValue Then
                        labels(c1, c2) = i.ToString()
                    End If
                Next
            Next
            Drawing.DrawStringCheckOverlap(r, bufferMask, g, f, b, LabelFeaturePosition, c, rw, labels)
        Next
        b.Dispose()
    End Sub

    Public Overridable Sub PlotSelectedFeatures(ByVal plot As Plot, ByVal g As Graphics)
        FeatureTable()
        ' Nothing is drawn with an empty selection or when the layer is off screen. The bounds
        ' check skips selection entries left stale by deletions.
        If SelectedFeatures.Count = 0 Then Return
        Dim r As RasterM = plot.Raster
        If r.Overlaps(Extent) = False Then Return
        Dim selSymbol As Symbology = Symbology.GetSelectedSymbology()
        For Each sf As SelectedFeature In SelectedFeatures
            If sf.FID < 0 OrElse sf.FID >= FeatureCount() Then Continue For
            Dim ft As Feature = Feature(sf.FID)
            If (ft Is Nothing) Then Continue For
            ' An open feature is drawn with the edit symbology. Its selected vertices get the
            ' selection symbology and the rest get the edit symbology. Closed selections are drawn
            ' with the selection symbology.
            If sf.IsOpen Then
                ft.PlotGraphic(plot.Raster, g, SharedData.EditSymbology)

                Dim fPts As Points = TryCast(ft, Points)
                If fPts IsNot Nothing Then
                    For i As Integer = 0 To fPts.Count - 1
                        Dim pt As PointM = fPts.PointM(i)
                        If sf.Contains(i) Then
                            pt.PlotGraphic(r, g, selSymbol)
                        Else
                            pt.PlotGraphic(r, g, SharedData.EditSymbology)
                        End If
                    Next
                End If
            Else
                ft.PlotGraphic(plot.Raster, g, selSymbol)
            End If
        Next

        ' The editor adds its own drawing for the selection, if an edit is in progress.
        If FeatureEditor IsNot Nothing Then FeatureEditor.RenderSelectedFeatureOptions(r, g)
    End Sub

    Public Overridable Sub PlotRaster(plot As Plot, g As Graphics)
        Dim r As RasterM = plot.Raster
        If Me.UsesSurfaceFill Then
            ' Every surface-filling feature paints into the shared colour and value buffers. The
            ' buffers are written to the graphics once, after all features.
            Dim bufferValues() As Single = plot.BufferValues(-9999.0F)
            Dim bufferColors() As Integer = plot.BufferColors()

            For i As Integer = 0 To FeatureTable.Rows.Count - 1
                Dim f As Feature = Feature(i)
                If f Is Nothing Then Continue For
                If Not f.UsesSurfaceFill Then Continue For

                f.PlotSurface(r, Me, bufferColors, bufferValues)
            Next

            plot.WriteColorsToGraphics(g)
        End If
    End Sub

    Friend Overridable Sub PlotFeatures(ByVal plot As Plot, ByVal g As Geospatial.Rendering.IGraphics)
        Dim r As RasterM = plot.Raster
        ' The open feature is skipped here because PlotSelectedFeatures draws it with the edit
        ' symbology.
        Dim openFID As Integer = SelectedFeatures.GetFirstOpenFID
        For i As Integer = 0 To FeatureCount() - 1
            Dim f As Feature = Feature(i)
            If f Is Nothing Then Continue For
            If i = openFID Then Continue For
            f.PlotFeature(plot, g, Symbology, SelectedPlotOptions)
        Next
    End Sub

    Public Overrides Function HighlightMouseMove(ByVal row As Integer, ByVal col As Integer, ByVal point As PointM, ByVal nearDistance As Double) As Boolean
        If EnableMouseHighlight = False Then Return False

        ' The return value compares feature objects by reference, so the caller repaints only when
        ' the object changes. With an open Points feature a new Point is created on every hit, so
        ' each hit counts as a change.
        Dim oldHightlightFeature As Feature = _hightlightFeature
        _hightlightFeature = Nothing
        _hightlightFeatureRow = -1

        Dim sw As Stopwatch = Stopwatch.StartNew

        Dim openFt As SelectedFeature = SelectedFeatures.GetFirstOpenFeature()
        If openFt IsNot Nothing Then
            ' While a feature is open, only its vertices can be highlighted. A feature that is not
            ' a Points feature, or has no vertices, ends the call with the highlight already
            ' cleared.
            Dim fPts As Points = TryCast(Feature(openFt.FID), Points)
            If fPts Is Nothing OrElse fPts.Count = 0 Then Return False

            Dim spi As SpatialIndex(Of Integer) = fPts.GetPointSpatialIndex
            If spi Is Nothing Then Return False

            ' The spatial index gives candidates near the point. CloseTo then checks the real
            ' distance, and the first vertex that passes wins.
            For Each ptID As Integer In spi.GetElements(point, nearDistance, True)
                Dim ptM As PointM = fPts.PointM(ptID)
                If ptM.CloseTo(point, nearDistance) Then
                    _hightlightFeature = New Point(ptM)
                    _hightlightFeatureRow = openFt.FID
                    Exit For
                End If
            Next
        Else
            ' The first feature in row order that the point hits wins. Features outside the
            ' mapper's current raster are skipped, which requires a mapper to be present.
            For i As Integer = 0 To FeatureCount() - 1
                Dim f As Feature = Feature(i)
                If SharedData.RasMapper.Raster.Overlaps(f) = False Then Continue For

                If f.SpatialSelect(point, nearDistance) Then
                    _hightlightFeature = f
                    _hightlightFeatureRow = i
                    Exit For
                End If
            Next
        End If

        sw.Stop()

        Return (Not oldHightlightFeature Is _hightlightFeature)
    End Function

    Public Overrides Function HighlightPaint(plot As Plot, g As Graphics, row As Integer, col As Integer,
                                             point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        If EnableMouseHighlight = False Then Return False

        If _hightlightFeature Is Nothing Then Return False
        ' The stored row can be past the end after deletions; that is treated as no highlight.
        If _hightlightFeatureRow < 0 OrElse _hightlightFeatureRow >= FeatureCount() Then Return False

        _hightlightFeature.PlotHighlightedFeature(plot, g, Symbology)
        balloonText = GetBalloonText(_hightlightFeatureRow)
        Return True
    End Function

    Protected Overridable Overloads Function GetBalloonText(fid As Integer) As String
        Return GetFeatureName(fid)
    End Function

    Public Overrides Sub RightClickContextMenuStripItems(ByVal row As Integer, ByVal col As Integer, ByVal point As PointM, ByVal nearDistance As Double, ByVal cms As System.Windows.Forms.ContextMenuStrip)
        ' Only the first feature hit gets feature menu items. Layer items are always added after
        ' them.
        For i As Integer = 0 To FeatureCount() - 1
            Dim f As Feature = Feature(i)
            If f Is Nothing Then Continue For
            If f.SpatialSelect(point, nearDistance) Then
                OnFeatureRightClicked(i, point, cms)
                Exit For
            End If
        Next
        OnLayerRightClicked(point, cms)
    End Sub

    Protected Overridable Sub OnLayerRightClicked(pt As PointM, cms As System.Windows.Forms.ContextMenuStrip)
        ' Layer menu items come only from the editor, and only during this layer's edit session.
        If Not IsActiveEditSession Then Return
        FeatureEditor.OnLayerRightClicked(pt, Me, cms)
    End Sub

    Protected Overridable Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        ' The selection is updated first, so the title and the copy item describe what the user
        ' clicked.
        PotentiallyReplaceSelectedFeatures(fid, hitPt)

        cms.AddTitle(GetCMSTitle(fid))

        If IsSelected = True AndAlso SelectedFeatures.Count > 0 AndAlso CanFeaturesBeCopied Then
            Dim cnt As Integer = SelectedFeatures.Count
            Dim txt As String = "  Copy Selected Feature"
            ' With more than one feature selected, the text becomes plural and the count is
            ' appended.
            If cnt > 1 Then txt = txt & "s " & cnt.ToString.InParentheses
            Dim mnu As New ToolStripMenuItem(txt, My.Resources.Copy_16,
                                             Sub(ob, ev) CopySelectedFeaturesToSharedDataClipboard())
            mnu.ShortcutKeyDisplayString = "Ctrl+C"
            cms.Items.Add(mnu)
        End If

        If IsActiveEditSession Then FeatureEditor.OnFeatureRightClicked(fid, hitPt, cms)
    End Sub

    Public Sub OnFeatureRightClicked(fid As Integer, cms As ContextMenuStrip)
        ' Used when there is no hit point. The origin is passed, so with an open Points feature
        ' the vertex hit test runs at (0, 0).
        OnFeatureRightClicked(fid, New PointM(0, 0), cms)
    End Sub

    Public Sub CopySelectedFeaturesToSharedDataClipboard()
        ' The clipboard is emptied first, so it holds only this selection. EnsureImmutable is
        ' called on each feature before it is stored.
        SharedData.CopiedFeatures.Clear()
        For Each fid As Integer In SelectedFeatures.FIDs
            SharedData.CopiedFeatures.Add(Feature(fid).EnsureImmutable())
        Next
    End Sub

    Public Sub CopyAllFeaturesToSharedDataClipboard()
        SharedData.CopiedFeatures.Clear()
        For fid As Integer = 0 To FeatureCount() - 1
            SharedData.CopiedFeatures.Add(Feature(fid).EnsureImmutable())
        Next
    End Sub

    Private Sub PotentiallyReplaceSelectedFeatures(fid As Integer, hitPt As PointM)
        ' With an open feature, only a right-click on that feature changes anything, and only its
        ' vertex selection. A click on a vertex already selected keeps the set; another vertex
        ' replaces the set; a click on no vertex clears it. Without an open feature, a click on an
        ' already selected feature keeps a multi-selection, and otherwise the clicked feature
        ' replaces it.
        If SelectedFeatures.HasOpenedFeature Then
            If SelectedFeatures.GetFirstOpenFID = fid Then 'right clicked on an open feature, so lets see if we should set the selected subfeature
                Dim fPts As Points = TryCast(Feature(fid), Points)
                If fPts IsNot Nothing Then
                    Dim openFidOrig As SelectedFeature = SelectedFeatures.GetFirstOpenFeature()
                    Dim openFid2 As SelectedFeature = fPts.SelectPoints(hitPt, SharedData.RasMapper.HitTestTolerance, SelectionRange.SelectSingle)
                    If Not openFid2.SelectedPoints.Count = 0 Then
                        Dim fID2 As Integer = openFid2.SelectedPoints.First
                        For Each fCur As Integer In openFidOrig.SelectedPoints
                            If fCur = fID2 Then
                                Return 'the ones we just clicked on is already part of the selected set so dont change anything
                            End If
                        Next
                        openFidOrig.ClearSelection()
                        openFidOrig.SelectPoint(fID2)
                    Else
                        openFidOrig.ClearSelection()
                        Return 'there are no new points actually selected
                    End If
                End If
            End If
        Else 'otherwise just replace with the clicked feature id
            For Each fc As Integer In SelectedFeatures.FIDs
                If fc = fid Then Return
            Next
            SelectedFeatures.ClearSelection()
            SelectedFeatures.Add(fid)
        End If
    End Sub

    Protected Overridable Sub RASMapperPreferredHighlighting(fid As Integer)
        ' Sends the stored feature to the mapper's highlight.
        SharedData.RASMapperHighlight(Feature(fid))
    End Sub

    Protected Friend Overridable Function GetCMSTitle(fid As Integer) As String
        ' For example, "Feature: Culvert A". GetCMSTitleIndex searches for exactly this text, so
        ' the two must stay in step.
        Return SimpleFeatureTypeName & ": " & GetFeatureName(fid)
    End Function

    ''' <summary>
    ''' The index just below this feature's title (the label OnFeatureRightClicked adds from
    ''' GetCMSTitle), so an item inserted there heads the feature's own items. Without that title
    ''' the index is the end of the menu.
    ''' </summary>
    Protected Function GetCMSTitleIndex(fid As Integer, cms As ContextMenuStrip) As Integer
        Dim title As String = GetCMSTitle(fid)
        ' Searches from the bottom, so the last matching title wins. A title at index 0 gives
        ' index 1.
        For i As Integer = cms.Items.Count - 1 To 0 Step -1
            If TypeOf cms.Items(i) Is ToolStripStatusLabel AndAlso cms.Items(i).Text = title Then Return i + 1
        Next
        Return cms.Items.Count
    End Function

    Protected Overridable Function GetAssociatedTerrainLayer() As TerrainLayer
        ' Only geometry layers have an associated terrain; all others give Nothing.
        If TypeOf Me Is IGeometryLayer Then
            Return CType(Me, IGeometryLayer).GetAssociatedTerrainLayer()
        End If
        Return Nothing
    End Function

#End Region

#Region " Labels "
    Private Function FeatureLabelColumnIndexes() As Integer(,)
        ' Built once, from _dt, so the table must be loaded first (PlotLabelFeatures makes sure of
        ' this). Columns added later are not picked up until LabelFeatureColumnNames is set again.
        If _featureLabelColumnIndexes Is Nothing Then
            Dim uBoundRow As Integer = LabelFeatureColumnNames.GetUpperBound(0)
            Dim uBoundCol As Integer = LabelFeatureColumnNames.GetUpperBound(1)
            ReDim _featureLabelColumnIndexes(uBoundRow, uBoundCol)
            For r As Integer = 0 To uBoundRow
                For c As Integer = 0 To uBoundCol
                    Dim colName As String = LabelFeatureColumnNames(r, c)
                    ' "FID" is not looked up as a column. It is marked with Integer.MinValue so
                    ' the row index is printed instead.
                    If LabelFeatureColumnNames(r, c) = sFeatureID Then
                        _featureLabelColumnIndexes(r, c) = Integer.MinValue
                    Else
                        _featureLabelColumnIndexes(r, c) = _dt.Columns.IndexOf(colName)
                    End If
                Next
            Next
        End If

        Return _featureLabelColumnIndexes
    End Function
#End Region

#Region "Context Menu"

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As ComponentModel.CancelEventArgs)
        ' The attribute table item goes at position 1, just below the base menu's first item, and
        ' only when features exist.
        MyBase.LoadContextMenuItems(sender, e)
        If FeatureCount() > 0 Then
            ContextMenuStrip.Items.Insert(1, New ToolStripMenuItem("Open Attribute Table", My.Resources.Table, Sub(ob, ev) ShowPropertiesWindow(LayerProperties.LayerPropertyTab.FeatureTab)))
        End If

        If IsEditingData Then FeatureEditor?.OnTreeviewLayerRightClicked(ContextMenuStrip)

        If FeatureCount() > 0 Then
            ' One copy item is offered: the selection when there is one, otherwise every feature.
            If CanFeaturesBeCopied Then
                If SelectedFeatures.Count > 0 Then
                    ContextMenuStrip.Items.Add("Copy Selected Features", My.Resources.Copy_16,
                                               Sub(ob, ev) CopySelectedFeaturesToSharedDataClipboard())
                Else
                    ContextMenuStrip.Items.Add("Copy All Features", My.Resources.Copy_16,
                                               Sub(ob, ev) CopyAllFeaturesToSharedDataClipboard())
                End If
            End If

            ' Both export items are added to the base class's export submenu, and only when
            ' ShapefileStorage accepts this layer.
            If ShapefileStorage.CanExportFeatures(Me) Then
                _mnuExport.DropDownItems.Add("Save Features to Shapefile", Nothing, Sub(ob, ev) ExportAsShapefilePrompt())
                _mnuExport.DropDownItems.Add("Save Features to KML", Nothing, Sub(ob, ev) ExportAsKMLPrompt())
            End If

            If SharedData.DebugMode AndAlso IsDebugLayer Then
                ContextMenuStrip.Items.Add("Clear Feature Table (DEBUG)", Nothing, Sub(ob, ev) DeleteAllFeatures())
            End If
        End If
    End Sub

    Public Sub ExportAsShapefilePrompt()
        ' An empty filename means the user cancelled, and nothing is written.
        Dim filename As String = GetExportFilename("Enter Shapefile Name", "Shapefile (*.shp)|*.shp")
        If filename = "" Then Return
        ShapefileStorage.WriteShapefile(Me, filename, "")
    End Sub

    Public Sub ExportAsKMLPrompt()
        ' KML export needs the project's spatial reference file, so the user is stopped before
        ' choosing a filename.
        If SharedData.SRSFilenameShowStatus(False) = False Then
            MsgBox("The SRS Projection file must be set before exporting to kml. Select 'Set Projection for Project' from the tools menu.", MsgBoxStyle.Critical)
            Return
        End If

        Dim filename As String = GetExportFilename("Enter Google Earth KML Name", "KML (*.kml)|*.kml")
        If filename = "" Then Return
        ExportAsKML_FromSHP(filename)
    End Sub

    Private Sub ExportAsKML_FromSHP(ByVal kmlFilename As String)
        'save to a temporary shapefile first
        Dim shpName As String = kmlFilename & ".tmp.shp"
        ' The data goes through a temporary shapefile named after the KML file, which is deleted
        ' after conversion.
        ShapefileStorage.WriteShapefile(Me, shpName, "")

        'convert shapefile to kml
        MakeKMLInternal(shpName, kmlFilename)

        'delete the temporary shapefile
        ShapefileStorage.Delete(shpName)
    End Sub

    Private Sub MakeKMLInternal(ByVal inputFn As String, ByVal outputFn As String)
        ' Polygon output is chosen by AvailableFeatureTypes, so base-class layers, whose list
        ' includes Polygon, export as polygons. Line and fill colours come from the symbology in
        ' ABGR order.
        GDALAssist.KML.GMLToKML(inputFn, SharedData.SRSFilename,
            AvailableFeatureTypes.Contains(GetType(Polygon)), ABGRColorString(Symbology.Pen.Color), CInt(Symbology.PenWidth),
            ABGRColorString(Symbology.PolygonBrush.Color), 4, outputFn)
    End Sub

    ''' <summary>
    ''' Converts a vector file to KML with the given line and fill colours and altitude mode. If the
    ''' conversion fails, ogrInfo gets the converter's message before the error is passed on.
    ''' </summary>
    Friend Sub MakeKMLInternal(ByVal inputFn As String, ByVal outputFn As String, lineColor As Color, lineWidth As Integer, fillColor As Color,
                               isPolygon As Boolean, altitudeMode As GDALAssist.KML.AltitudeMode, ByRef ogrInfo As String)
        Try
            GDALAssist.KML.GMLToKML(inputFn, SharedData.SRSFilename, isPolygon, ABGRColorString(lineColor), lineWidth,
                ABGRColorString(fillColor), 4, outputFn, altitudeMode)
        Catch ex As Exception
            ' The converter's message is passed back through ogrInfo, then the same exception is
            ' re-thrown with its stack kept.
            ogrInfo = ex.Message
            Throw
        End Try
    End Sub

    Private Shared Function ABGRColorString(ByVal color As Color) As String
        ' Builds an alpha, blue, green, red hex string. For example, A=255, R=16, G=32, B=48 gives
        ' "FF302010".
        Return Format(color.A, "X02") & Format(color.B, "X02") & Format(color.G, "X02") & Format(color.R, "X02")
    End Function

    Private Sub mnuConvertToPointShapefile(sender As Object, e As EventArgs)
        ' A Points feature gives one point per vertex. Any other feature gives a single point at
        ' its minimum X, Y, Z and M.
        Dim filename As String = GetExportFilename("Enter Point Shapefile Name", "Shapefile (*.shp)|*.shp")
        If String.IsNullOrEmpty(filename) Then Return

        Dim newLayer As New PointFeatureLayer("Temp SHP Layer")
        For i As Integer = 0 To FeatureCount() - 1
            Dim ft As Feature = Feature(i)
            If TypeOf ft Is Points Then
                Dim pts As Points = CType(ft, Points)
                For j As Integer = 0 To pts.PointMCount - 1
                    newLayer.AddFeature(New Point(pts.PointM(j)))
                Next
            Else
                newLayer.AddFeature(New Point(ft.MinX, ft.MinY, ft.MinZ, ft.MinM))
            End If
        Next

        ShapefileStorage.WriteShapefile(newLayer, filename, "")
    End Sub

    Private Sub mnuConvertToMultiPointShapefile(sender As Object, e As EventArgs)
        ' Each feature becomes one multipoint: a Points feature's vertices, or a single point at
        ' the minimum X and Y of any other feature.
        Dim filename As String = GetExportFilename("Enter Multi-Point Shapefile Name", "Shapefile (*.shp)|*.shp")
        If String.IsNullOrEmpty(filename) Then Return

        Dim newLayer As New MultiPointFeatureLayer("Temp SHP Layer")
        For i As Integer = 0 To FeatureCount() - 1
            Dim ft As Feature = Feature(i)
            Dim pms As New PointMs
            If TypeOf ft Is Points Then
                Dim pts As Points = CType(ft, Points)
                For j As Integer = 0 To pts.PointMCount - 1
                    pms.Add(pts.PointM(j))
                Next
            Else
                pms.Add(New PointM(ft.MinX, ft.MinY))
            End If

            newLayer.AddFeature(New Points(pms))
        Next

        ShapefileStorage.WriteShapefile(newLayer, filename, "")
    End Sub
#End Region

#Region " Editing Layer "

    Private _editor As FeatureEditor
    Public Overrides Sub StartEditing()
        ' Any exception only shows a message box. The editor may then be Nothing, and
        ' FeatureEditor callers must allow for that.
        Try
            MyBase.StartEditing()
            _editor = GetFeatureEditor()

            SharedData.RasMapper?.NotifyStartEditSession()

        Catch
            MessageBox.Show("Error editing layer.")
        End Try
    End Sub

    Public Overrides Sub StopEditing(save As Boolean)
        ' Saving lets the editor write and close. Discarding clears the table first, so the next
        ' access reads the file on disk, and then closes the editor.
        If save Then
            FeatureEditor?.SaveAndClose()
        Else
            ClearFeatureTable()
            FeatureEditor?.CloseWithoutSaving()
        End If
    End Sub

    ''' <summary>
    ''' Called before an edited feature is replaced by its saved form. Derived classes can do final work on it.
    ''' </summary>
    Public Overridable Sub BeforeFeatureSave(fid As Integer, feat As IEditableFeature)
    End Sub

    Public Overridable Function GetFeatureEditor() As FeatureEditor
        ' Nothing here, so base layers have no editor and every FeatureEditor call with "?." does
        ' nothing.
        Return Nothing
    End Function

    Protected Overrides Function GetEditContextMenuTitle() As String
        ' Geometry layers get their own edit menu title; others use the base title.
        If TypeOf Me Is IGeometryLayer Then Return "Edit Geometry (BETA)"

        Return MyBase.GetEditContextMenuTitle
    End Function

    Public Overrides Sub OnStopEditing()
        ' The editor is dropped after the base class has finished stopping.
        MyBase.OnStopEditing()
        _editor = Nothing
    End Sub
#End Region

#Region " Labelling "

    Public Function PromptSetFeatureName(fid As Integer, Optional newName As String = "") As Boolean
        ' The starting name is the current one, corrected through EnsureValidName.
        If String.IsNullOrEmpty(newName) Then newName = GetFeatureName(fid)
        newName = EnsureValidName(fid, newName)

        Dim message As String = "Provide a unique name for the " & SimpleFeatureTypeName

        Dim fInput As New ShowGetInput
        fInput.Text = "Name " & SimpleFeatureTypeName
        fInput.lblMessage.Text = message
        fInput.txtInput.Text = newName
        fInput.ShowDialog()
        If Not fInput._result Then Return False

        newName = fInput.txtInput.Text
        Dim good As Boolean = False
        Dim oldName As String = newName
        newName = EnsureValidName(fid, newName)
        If oldName = newName Then good = True
        ' Shows the dialog again whenever EnsureValidName replaced the typed name. The loop ends
        ' when a name passes unchanged or the user cancels. On cancel inside the loop the
        ' corrected name is still saved and True is returned. Only a cancel of the first dialog
        ' returns False.
        While Not good
            fInput.txtInput.Text = newName
            fInput.ShowDialog()
            If Not fInput._result Then Exit While

            newName = fInput.txtInput.Text
            oldName = newName
            newName = EnsureValidName(fid, newName)
            If oldName = newName Then good = True
        End While

        SetFeatureName(fid, newName)

        Return True
    End Function

    Public Function EnsureValidName(fid As Integer, newName As String) As String
        ' An empty name, or one equal after trimming to another feature's name, is replaced by a
        ' new generated name, not by a variant of the typed name. The feature's own row is
        ' skipped, so keeping its current name is allowed.
        If String.IsNullOrEmpty(newName) Then Return GetUniqueFeatureName()
        For i As Integer = 0 To FeatureCount() - 1
            If i = fid Then Continue For
            If If(GetFeatureName(i), "").Trim = newName.Trim Then Return GetUniqueFeatureName()
        Next
        Return newName
    End Function

#End Region

#Region "Selecting"

    Public Sub AddSelected(featureID As Integer)
        ' No range check; ValidateSelectedFeatures removes out-of-range entries later.
        SelectedFeatures.Add(featureID)
    End Sub

    Public Sub ClearSelection()
        SelectedFeatures.ClearSelection()
    End Sub


    Public Overrides Function SetSelection(pointM As PointM, nearDistance As Double, selectionMode As SelectionMode, ByRef layerNeedsRedraw As Boolean) As Boolean
        ' Builds an extent from the point and nearDistance and selects at most one feature.
        Return SetSelection(New Extent(pointM, nearDistance, nearDistance), selectionMode, SelectionRange.SelectSingle, layerNeedsRedraw)
    End Function

    Public Overrides Function SetSelection(ext As Extent, selectionMode As SelectionMode,
                                           selectionRange As SelectionRange, ByRef layerNeedsRedraw As Boolean) As Boolean
        ' With an open feature, only its vertices take part in the selection; a feature that is
        ' not a Points feature gives False. Otherwise the mode decides: SelectNew, Append,
        ' Deselect and Toggle are handled, and any other mode throws.
        layerNeedsRedraw = False
        Dim openFt As SelectedFeature = SelectedFeatures.GetFirstOpenFeature()
        If openFt IsNot Nothing Then
            Dim fPts As Points = TryCast(Feature(openFt.FID), Points)
            If fPts Is Nothing Then Return False

            fPts.SelectPoints(ext, selectionMode, selectionRange, openFt)
        ElseIf selectionMode = SelectionMode.SelectNew Then
            SelectedFeatures.ClearSelection()
            Dim selInt As New List(Of Integer)
            For i As Integer = 0 To FeatureCount() - 1
                Dim ft As Feature = Feature(i)
                If ft Is Nothing Then Continue For
                If ft.Count = 0 Then Continue For
                If ft.SpatialSelect(ext) Then
                    selInt.Add(i)
                    ' With SelectSingle, only the first hit in row order is kept.
                    If selectionRange = SelectionRange.SelectSingle Then Exit For
                End If
            Next
            SelectedFeatures.AddRange(selInt)
        ElseIf selectionMode = SelectionMode.Append Then
            For i As Integer = 0 To FeatureCount() - 1
                ' Unlike SelectNew and Toggle, Append and Deselect do not skip rows without a
                ' feature or features with no points.
                If Feature(i).SpatialSelect(ext) Then SelectedFeatures.Add(i)
            Next
        ElseIf selectionMode = SelectionMode.Deselect Then
            For i As Integer = 0 To FeatureCount() - 1
                If Feature(i).SpatialSelect(ext) Then SelectedFeatures.Remove(i)
            Next
        ElseIf selectionMode = SelectionMode.Toggle Then
            For i As Integer = 0 To FeatureCount() - 1
                Dim ft As Feature = Feature(i)
                If ft Is Nothing Then Continue For
                If ft.Count = 0 Then Continue For
                If ft.SpatialSelect(ext) Then
                    If SelectedFeatures.Contains(i) Then
                        SelectedFeatures.Remove(i)
                    Else
                        SelectedFeatures.Add(i)
                    End If
                End If
            Next
        Else
            Throw New System.NotImplementedException
        End If

        ' An open attribute table is refreshed so its highlighted rows follow the new selection.
        If _frmProperties IsNot Nothing AndAlso Not _frmProperties.IsDisposed Then
            _frmProperties.UpdateDGVFromSelectedFeatures()
        End If

        Return True
    End Function


    Public Overridable Function SpatialQueryFIDs(pt As PointM, dist As Double) As List(Of Integer)
        ' Every hit, in row order; rows without a feature are not skipped here.
        Dim sf As New List(Of Integer)
        For i As Integer = 0 To FeatureCount() - 1
            If Feature(i).SpatialSelect(pt, dist) Then sf.Add(i)
        Next
        Return sf
    End Function

    Public Overridable Function SpatialQueryFIDs(ext As Extent) As List(Of Integer)
        Dim sf As New List(Of Integer)
        For i As Integer = 0 To FeatureCount() - 1
            If Feature(i).SpatialSelect(ext) Then sf.Add(i)
        Next
        Return sf
    End Function

    Public Function SpatialQueryFID(pt As PointM, dist As Double) As Integer
        ' The first hit in row order, or -1.
        For i As Integer = 0 To FeatureCount() - 1
            Dim f As Feature = Feature(i)
            If f Is Nothing Then Continue For
            If f.SpatialSelect(pt, dist) Then Return i
        Next
        Return -1
    End Function

    Public Function SpatialQueryFID(ext As Extent) As Integer
        For i As Integer = 0 To FeatureCount() - 1
            Dim f As Feature = Feature(i)
            If f Is Nothing Then Continue For
            If f.SpatialSelect(ext) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Goes within the feature to find the individual sub-features
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <param name="ext"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SpatialQuerySubfeatures(fid As Integer, ext As Extent) As List(Of Integer)
        ' Vertex indices inside the extent. Features that are not Points features give an empty
        ' list.
        Dim rv As New List(Of Integer)

        Dim pfts As Points = TryCast(Feature(fid), Points)
        If pfts Is Nothing Then Return rv

        For i As Integer = 0 To pfts.Count - 1
            If ext.Contains(pfts.PointM(i)) Then rv.Add(i)
        Next

        Return rv
    End Function

    Public Function SpatialQuerySubfeatures(fid As Integer, pt As PointM, dist As Double) As List(Of Integer)
        Dim rv As New List(Of Integer)

        Dim pfts As Points = TryCast(Feature(fid), Points)
        If pfts Is Nothing Then Return rv

        For i As Integer = 0 To pfts.Count - 1
            If pfts.PointM(i).CloseTo(pt, dist) Then rv.Add(i)
        Next

        Return rv
    End Function

    Public Function SpatialQuerySubfeature(fid As Integer, pt As PointM, dist As Double) As Integer
        ' Returns the first vertex within dist that the spatial index offers, or -1. An empty
        ' Points feature or a missing index also gives -1.
        Dim pfts As Points = TryCast(Feature(fid), Points)
        If pfts Is Nothing Then Return -1
        If pfts.Count = 0 Then Return -1
        Dim spi As SpatialIndex(Of Integer) = pfts.GetPointSpatialIndex
        If spi Is Nothing Then Return -1
        For Each fidSub As Integer In spi.GetElements(pt, dist, True)
            If pfts.PointM(fidSub).CloseTo(pt, dist) Then Return fidSub
        Next
        Return -1
    End Function


    Public Function GetSelectionExtent() As Extent
        ' Union of the selected features' extents, skipping missing ones or ones with null values.
        ' Nothing when nothing usable is selected.
        If SelectedFeatures Is Nothing Then Return Nothing
        If SelectedFeatures.Count = 0 Then Return Nothing

        Dim ext As Extent = Nothing
        For Each sf As SelectedFeature In SelectedFeatures
            Dim featureExt As Extent = Feature(sf.FID).GetExtent
            If featureExt Is Nothing Then Continue For
            If featureExt.HasNullValues Then Continue For
            If ext Is Nothing Then
                ext = featureExt
            Else
                ext = featureExt.UnionXY(ext)
            End If
        Next

        Return ext
    End Function

    Public Function ComputeCentroidSelectedFeatures() As PointM
        ' Every selected feature's centroid counts equally. With no selection the division is 0/0,
        ' which gives NaN coordinates.
        Dim sumX As Double = 0
        Dim sumY As Double = 0
        For Each fid As Integer In SelectedFeatures.FIDs
            Dim pm As PointM = Feature(fid).Centroid
            sumX += pm.X
            sumY += pm.Y
        Next
        Dim avgX As Double = sumX / SelectedFeatures.Count
        Dim avgY As Double = sumY / SelectedFeatures.Count
        Return New PointM(avgX, avgY)
    End Function

    Public Sub ZoomToSelected()
        ' The selection extent is padded through BufferZoomExtent before the map zooms.
        SharedData.RASMapperZoom(BufferZoomExtent(GetSelectionExtent), 1)
    End Sub

    Public Function BufferZoomExtent(extent As Extent) As Extent
        ' An extent smaller than the mapper's minimum zoom size becomes a square of that size at
        ' its lower-left corner. It is then held to at least 1x1, and finally passed to Ratio with
        ' 1.1.
        If extent Is Nothing Then Return Nothing
        Dim minDist As Double = SharedData.RasMapper.MinZoomToWdHt
        If extent.MaxDeltaXY < minDist Then extent = New Extent(extent.LowerLeftPoint(), minDist, minDist)
        extent = extent.EnforceMinDimensions(1, 1)
        Return extent.Ratio(1.1)
    End Function

#End Region

#Region " XML (de)Serialization "

    Protected Overrides Sub XMLSaveMetadata(doc As System.Xml.XmlDocument, xmlLayer As System.Xml.XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)
        ' Written whenever the grid is set, which includes after the LabelFeatureColumnNames
        ' getter created its default. Cells are stored as r<row>c<col> attributes; for example, a
        ' 1x2 grid writes r0c0 and r0c1.
        If (_labelFeaturesColumns IsNot Nothing) Then
            Dim xmlLabels As Xml.XmlElement = doc.CreateElement("LabelFeatures")
            xmlLayer.AppendChild(xmlLabels)
            xmlLabels.SetAttribute("Checked", LabelFeatures.ToString)
            xmlLabels.SetAttribute("Center", LabelFeatureCenter.ToString)
            xmlLabels.SetAttribute("rows", _labelFeaturesColumns.GetLength(0).ToString)
            xmlLabels.SetAttribute("cols", _labelFeaturesColumns.GetLength(1).ToString)
            For r As Integer = 0 To _labelFeaturesColumns.GetLength(0) - 1
                For c As Integer = 0 To _labelFeaturesColumns.GetLength(1) - 1
                    xmlLabels.SetAttribute("r" & Format(r) & "c" & Format(c), _labelFeaturesColumns(r, c))
                Next
            Next
            xmlLabels.SetAttribute("Position", CInt(LabelFeaturePosition).ToString)
            xmlLabels.SetAttribute("Color", LabelFeaturesColor.ToArgb.ToString)
        End If

        ' Layers implementing IRasmapFeatureLayer also store their features in the XML. Each
        ' feature becomes one element with its name, the "XY" type and FeatureToCSV text. The
        ' group element is written even when there are no features.
        If TypeOf Me Is IRasmapFeatureLayer Then
            Dim iffLayer As IRasmapFeatureLayer = CType(Me, IRasmapFeatureLayer)
            Dim xmlGroup As System.Xml.XmlElement = doc.CreateElement(iffLayer.XMLGroupName)
            xmlLayer.AppendChild(xmlGroup)
            If FeatureCount() = 0 Then Return

            For i As Integer = 0 To FeatureCount() - 1
                Dim fName As String = GetFeatureName(i)

                Dim xmlFeature As System.Xml.XmlElement = doc.CreateElement(iffLayer.XMLElementName)
                xmlGroup.AppendChild(xmlFeature)
                xmlFeature.SetAttribute(XMLNameAttr, fName)
                xmlFeature.SetAttribute(XMLTypeAttr, TypeXY)
                xmlFeature.InnerText = FeatureToCSV(i)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Type tags for the coordinate layout of a feature's text; saving here always writes XY.
    ''' </summary>
    Protected Const TypeXY As String = "XY"
    Protected Const TypeXYZ As String = "XYZ"
    Protected Const TypeXYZM As String = "XYZM"

    Protected Const XMLTypeAttr As String = "Type"
    Protected Const XMLNameAttr As String = "Name"

    Protected Overrides Sub XMLLoadMetadata(xmlLayer As System.Xml.XmlElement)
        ' Label settings are restored only when the LabelFeatures element exists. The grid is
        ' rebuilt only when both rows and cols are positive, and a missing Color becomes black.
        MyBase.XMLLoadMetadata(xmlLayer)

        Dim xmlLabels As System.Xml.XmlNode = xmlLayer.SelectSingleNode("LabelFeatures")
        If xmlLabels IsNot Nothing Then
            LabelFeatures = Utilities.XML.BooleanAttribute(xmlLabels, "Checked", False)
            LabelFeatureCenter = Utilities.XML.BooleanAttribute(xmlLabels, "Center", False)
            Dim rowCountLabel As Integer = Utilities.XML.IntegerAttribute(xmlLabels, "rows", Integer.MinValue)
            Dim colCountLabel As Integer = Utilities.XML.IntegerAttribute(xmlLabels, "cols", Integer.MinValue)
            If rowCountLabel > 0 And colCountLabel > 0 Then
                ReDim _labelFeaturesColumns(rowCountLabel - 1, colCountLabel - 1)
                For r As Integer = 0 To rowCountLabel - 1
                    For c As Integer = 0 To colCountLabel - 1
                        _labelFeaturesColumns(r, c) = Utilities.XML.StringAttribute(xmlLabels, "r" & Format(r) & "c" & Format(c), "")
                    Next
                Next
            End If
            LabelFeaturePosition = CType(Utilities.XML.IntegerAttribute(xmlLabels, "Position", Integer.MinValue), StringPosition)
            Dim intColor As Integer = Utilities.XML.IntegerAttribute(xmlLabels, "Color", Integer.MinValue)
            If intColor = Integer.MinValue Then
                LabelFeaturesColor = Color.Black
            Else
                LabelFeaturesColor = Color.FromArgb(intColor)
            End If

        End If

        ' The table is loaded before XML features are added, so they follow any features read from
        ' the source file.
        If TypeOf Me Is IRasmapFeatureLayer Then
            Dim iffLayer As IRasmapFeatureLayer = CType(Me, IRasmapFeatureLayer)
            Dim xmlGroup As System.Xml.XmlNode = xmlLayer.SelectSingleNode(iffLayer.XMLGroupName)
            FeatureTable()
            If xmlGroup Is Nothing Then Return

            For Each xmlFeature As System.Xml.XmlNode In xmlGroup.SelectNodes(iffLayer.XMLElementName)
                Try
                    Dim fName As String = xmlFeature.Attributes(XMLNameAttr).Value
                    Dim fType As String = xmlFeature.Attributes(XMLTypeAttr).Value
                    Dim fList As String = xmlFeature.InnerText

                    Dim f As Feature = CSVToFeature(fList, fType)
                    ' Elements that CSVToFeature cannot turn into a feature are skipped.
                    If f Is Nothing Then Continue For
                    Dim row As DataRow = AddFeature(f)
                    row(DTNameColumn) = fName
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    Protected Sub AddRenameMenu(fId As Integer, cms As ContextMenuStrip)
        ' InputBox returns an empty string on cancel, so the name is left unchanged. Otherwise the
        ' map is replotted to show the new name.
        cms.Items.Add("  Rename", Nothing, Sub(ob, ev)
                                               Dim nName As String = InputBox("New Feature Name?", , GetFeatureName(fId))
                                               If String.IsNullOrEmpty(nName) Then Return
                                               SetFeatureName(fId, nName)
                                               SharedData.RasMapper?.PlotLayers(Nothing)
                                           End Sub)
    End Sub

    ''' <summary>
    ''' Where a render override is drawn relative to the layer's normal drawing in PlotLayer.
    ''' </summary>
    Public Enum RenderOverrideType
        BeforeNormalRender = 0
        AfterNormalRender = 1
        InsteadOfNormalRender = 2
    End Enum

    Protected Overridable Function FeatureToCSV(fId As Integer) As String
        ' Returns empty text here, so each feature is saved with no coordinates unless a subclass
        ' overrides this.
        Return ""
    End Function

    Protected Overridable Function CSVToFeature(featureCSV As String, typeName As String) As Feature
        ' Returns Nothing here, so XMLLoadMetadata skips every stored feature unless a subclass
        ' overrides this.
        Return Nothing
    End Function

#End Region

#Region "Enumerators"


    Public Iterator Function FeatureRows() As IEnumerable(Of DataRow)
        ' The table is fetched once and the loop bound is evaluated once, so rows added or removed
        ' while iterating shift what is yielded.
        Dim dt As DataTable = FeatureTable()
        For r As Integer = 0 To dt.Rows.Count - 1
            Yield dt.Rows(r)
        Next
    End Function

    Public Iterator Function Features() As IEnumerable(Of Feature)
        ' The feature count is taken once at the start. Rows without a feature yield Nothing.
        For i As Integer = 0 To FeatureCount() - 1
            Yield Feature(i)
        Next
    End Function

    Public Iterator Function FeaturesOfType(Of T As Feature)() As IEnumerable(Of T)
        For i As Integer = 0 To FeatureCount() - 1
            Dim ft As Feature = Feature(i)
            ' Rows without a feature are skipped, since TypeOf Nothing is False. Subclasses of T
            ' are included.
            If TypeOf ft Is T Then Yield DirectCast(ft, T)
        Next
    End Function

    ''' <summary>
    ''' Unlike FeaturesOfType, returns features whose type exactly matches T regardless of subclasses etc.
    ''' </summary>
    ''' <typeparam name="T">The type the features have to be </typeparam>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Iterator Function FeaturesOfExactType(Of T As Feature)() As IEnumerable(Of T)
        For i As Integer = 0 To FeatureCount() - 1
            Dim ft As Feature = Feature(i)
            ' Calls GetType on each feature, so every row must hold a feature; subclasses of T are
            ' excluded.
            If ft.GetType() Is GetType(T) Then Yield DirectCast(ft, T)
        Next
    End Function


#End Region

End Class
