' Holds polyline features that raise or lower ground elevations along a line, building for each
' feature a ribbon-shaped TIN from a center profile, a top width, side slopes and a maximum reach.
' ObstructRaster, ObstructProfiles and ObstructPoints each get that TIN through
' EnsureGetLeveeCache and merge its elevations into caller-supplied values using the feature's
' ElevationModificationType. The center profile comes from ComputeLeveeProfile, which blends a
' stored profile, nearby elevation control points from the child ControlPoints layer, and terrain
' samples from the associated TerrainLayer. Feature edits and control point edits clear or
' invalidate the per-feature cache, and the cache is also rebuilt when any input it was built from
' differs. Features, profiles and managed attributes are stored in HDF5 under the layer's group,
' while defaults go to the XML metadata.
Imports System.Windows.Forms
Imports Geospatial.Core
Imports Geospatial.GDALAssist
Imports Geospatial.Rendering
Imports H5Assist
Imports RasMapperLib.EditLayers
Imports RasMapperLib.TinFactoryLibrary
Imports RasMapperLib.Utilities
Imports RasMapperLib.Utilities.SpatialOperations
Imports RasMapperLib.Utilities.VectorOperations
Imports Utility.Extensions

''' <summary>
''' Line-based elevation modification layer: each feature is a polyline with per-row attributes (top
''' width, slopes, max reach, elevation point tolerance, profile) and a runtime-only cached TIN. It
''' owns one child ElevationControlPointLayer whose points pin elevations along nearby lines.
''' </summary>
Public Class GroundLineModificationLayer
    Inherits PolylineFeatureLayer
    Implements IElevationModificationLayer, IContainsControlPointsLayer, IHasProfileProperties


#Region "Attributes"

    ''' <summary>
    ''' Levee and Channel decide the sign applied to slopes in ComputeDevTin; Unknown is a transient
    ''' state that LoadFeatureTable turns into Levee or Channel through ResolveUnknownSubtype.
    ''' </summary>
    Public Enum GroundlineSubmodType
        Levee
        Channel
        Unknown
    End Enum

    ''' <summary>
    ''' Column names shared by LoadDefaultAttributeColumns, the Get/Set accessors and
    ''' ResolveUnknownSubtype, so renaming one changes the stored attribute name.
    ''' </summary>
    Public Const sTopElevation As String = "Top Elevation"
    Public Const sTopWidth As String = "Top Width"
    Public Const sLeftSlope As String = "Left Slope"
    Public Const sRightSlope As String = "Right Slope"
    Public Const sLeveeCache As String = "Cached Levee Info"
    Public Const sMaxReach As String = "Max Reach"
    Public Const sElevPtTol As String = "Elev Pt Tolerance"
    Public Const sProfile As String = "Profile"
    ''' <summary>
    ''' Written to the layer's HDF group as the type attribute on every save that has content.
    ''' </summary>
    Public Const LeveeType As String = "Levee"

    ''' <summary>
    ''' Read by ComputeDevTin on every TIN build, so changing it after caches exist changes results
    ''' only once a cache is rebuilt.
    ''' </summary>
    Public SubmodType As GroundlineSubmodType = GroundlineSubmodType.Levee

    ''' <summary>
    ''' Set by LoadFeatureTable to record whether the loaded layer needed subtype resolution.
    ''' </summary>
    Private _hadUnknownSubmodeTypeOnStart As Boolean
    Public Property HadUnknownSubmodeTypeOnStart As Boolean
        Get
            Return _hadUnknownSubmodeTypeOnStart
        End Get
        Private Set(value As Boolean)
            _hadUnknownSubmodeTypeOnStart = value
        End Set
    End Property

    ''' <summary>
    ''' Terrain used for default profile end elevations and for control point lookups; the DataTable
    ''' constructor leaves it unset.
    ''' </summary>
    Friend _associatedTerrainLayer As TerrainLayer

    ''' <summary>
    ''' Elevation Type given to each newly added feature in OnFeatureChanged; persisted in XML
    ''' metadata as an integer.
    ''' </summary>
    Private _defaultModifcationType As ElevationModificationType
    Public Property DefaultModificationType As ElevationModificationType
        Get
            Return _defaultModifcationType
        End Get
        Private Set(value As ElevationModificationType)
            _defaultModifcationType = value
        End Set
    End Property

    ''' <summary>
    ''' Fallback for DefaultElevPtTol when the layer is built and when XML metadata lacks a
    ''' DefaultElevPtTol node.
    ''' </summary>
    Private Const DEFAULTDEFAULTELEVPTTOL As Integer = 50

    ''' <summary>
    ''' Copied into the Elev Pt Tolerance column of every newly added feature, where it limits how
    ''' far a control point may lie from a line and still pin its profile.
    ''' </summary>
    Private _defaultElevPtTol As Integer
    Public Property DefaultElevPtTol As Integer
        Get
            Return _defaultElevPtTol
        End Get
        Private Set(value As Integer)
            _defaultElevPtTol = value
        End Set
    End Property

    ''' <summary>
    ''' These four points are overwritten by every ComputeDevTin call with the first vertex of each
    ''' offset edge, so they reflect whichever feature was built last rather than any particular
    ''' feature.
    ''' </summary>
    Public FirstLeftBoundingPoint As PointM
    Public FirstLeftRidgePoint As PointM
    Public FirstRightRidgePoint As PointM
    Public FirstRightBoundingPoint As PointM

    ''' <summary>
    ''' Child layer of elevation control points; it is added to this layer's Nodes and its changes
    ''' are routed back through ControlPointsChanged.
    ''' </summary>
    Public ControlPoints As ElevationControlPointLayer

    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            Return _CanMoveToAnotherLevel
        End Get
    End Property
    Private _CanMoveToAnotherLevel As Boolean = False

    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean
        Get
            Return _CanMoveWithinLevel
        End Get
    End Property
    Private _CanMoveWithinLevel As Boolean = False

    ''' <summary>
    ''' Renaming is allowed only during an edit session.
    ''' </summary>
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            If Not IsEditing() Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Removal is allowed only during an edit session.
    ''' </summary>
    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            If IsEditing() Then Return True
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean
        Get
            Return _UsesParentSourceFilename
        End Get
    End Property

    Private _UsesParentSourceFilename As Boolean = True

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property
    Private _ForwardEditRequestsToParent As Boolean = True

    ''' <summary>
    ''' Root HDF5 path for this layer; polylines, profiles and attributes sit in subgroups beneath
    ''' it, keyed by the current layer name.
    ''' </summary>
    Public Overridable ReadOnly Property HDFGroup As String
        Get
            Return "/Modifications/" & LayerName
        End Get
    End Property

#End Region


#Region "Constructors"
    ''' <summary>
    ''' Builds the control point child with an HDF path taken from the layer name at this moment, a
    ''' terrain lookup delegate and a delegate that maps a control point to the lines it touches.
    ''' The handlers are attached before the child is added to Nodes so edits made through the tree
    ''' reach ControlPointsChanged and PlotCross.
    ''' </summary>
    Public Sub New(lyrName As String, terrainLayer As TerrainLayer, modSubtype As GroundlineSubmodType, Optional defaultModificationType As ElevationModificationType = ElevationModificationType.TakeHigher)
        MyBase.New(lyrName)
        _associatedTerrainLayer = terrainLayer
        Me.DefaultModificationType = defaultModificationType
        Me.DefaultElevPtTol = DEFAULTDEFAULTELEVPTTOL
        Me.SubmodType = modSubtype
        ControlPoints = New ElevationControlPointLayer("Control Points", HDFGroup & "/Control Points", True,
                                                       New Func(Of PointM, Boolean, Single)(AddressOf GetLayerValueAtPoint),
                                                       New Func(Of Integer, Dictionary(Of Integer, PointM))(AddressOf GetElevationChangingPointOnAllPerimeters), False)
        AddHandler ControlPoints.FeatureChanged, AddressOf ControlPointsChanged
        AddHandler ControlPoints.NotifyPlotCross, AddressOf PlotCross
        Me.Nodes.Add(ControlPoints)
    End Sub
    ''' <summary>
    ''' Copies the table so the new layer does not share rows with the source; this path leaves
    ''' ControlPoints, the terrain layer and the defaults unset, and it names the layer
    ''' "Breaklines".
    ''' </summary>
    Public Sub New(overrideDT As DataTable)
        MyBase.New("Breaklines")
        OverrideFeatureTable(overrideDT.Copy)
    End Sub
#End Region


#Region "Layer Cloning"

    ''' <summary>
    ''' The clone starts from the feature table, then each editable feature is replaced by its own
    ''' Save() output so the clone holds feature objects separate from this layer's.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim cloneLayer As New GroundLineModificationLayer(FeatureTable())
        For idx As Integer = 0 To FeatureCount() - 1
            Dim feat = Feature(idx)
            If TypeOf feat Is EditLayers.IEditableFeature Then
                cloneLayer.SetFeature(idx, DirectCast(feat, EditLayers.IEditableFeature)?.Save())
            End If
        Next
        Return cloneLayer
    End Function

#End Region

#Region "Load and Save"

    ''' <summary>
    ''' The elevation type serializer must be initialized before the enum-typed Elevation Type
    ''' column is registered. Managed columns are the ones ReadManagedColumns and
    ''' WriteManagedColumns move through HDF5; the profile and levee cache are plain columns, the
    ''' profile being stored separately and the cache living only in memory.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ElevationModificationGroup.InitializeElevationModTypeSerializer()
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Elevation Type", "Elevation Type", GetType(ElevationModificationType), Nothing, DataColumnViewState.GrayedOut, False)
        ' Top Elevation is hidden because only ComputeDevTin_OLD reads it.
        AddManagedAttributeColumn(sTopElevation, sTopElevation, GetType(Single), Nothing, DataColumnViewState.Invisible, False)
        AddManagedAttributeColumn(sTopWidth, sTopWidth, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sLeftSlope, sLeftSlope, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sRightSlope, sRightSlope, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sMaxReach, sMaxReach, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sElevPtTol, sElevPtTol, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddAttributeColumn(sProfile, GetType(IProfileInfo), Nothing, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sLeveeCache, GetType(CachedLevee), Nothing, DataColumnViewState.Invisible)
    End Sub

    ''' <summary>
    ''' Load order is polylines, then profiles, then managed attributes, then subtype resolution.
    ''' Any exception inside is swallowed and leaves whatever was read so far.
    ''' </summary>
    Protected Overrides Sub LoadFeatureTable()
        If String.IsNullOrEmpty(SourceFilename) Then Exit Sub
        If Not SourceFileExists Then Exit Sub
        Try
            Using hdf5file As New H5Reader(SourceFilename)
                ' A missing group leaves the layer empty and exits before subtype resolution.
                If Not hdf5file.ExistsAsGroup(Me.HDFGroup) Then Exit Sub

                HDF5Storage.ReadPolyFeatures(Me, hdf5file, HDFGroup & "/Polyline", False, False)

                'Profiles
                Dim pfGroup As String = HDFGroup & "/Profile"
                Dim savedProfiles = HDF5Storage.ReadProfileMetadata(hdf5file, pfGroup)
                ' When the saved profile count differs from the feature count, every feature first
                ' gets an empty profile and then the first min(saved, features) are overwritten;
                ' e.g. 5 features with 3 saved profiles leaves features 3 and 4 with empty
                ' profiles.
                If savedProfiles.Count <> FeatureCount() Then
                    For i As Integer = 0 To FeatureCount() - 1
                        SetProfile(i, New Profile)
                    Next
                End If
                For idx As Integer = 0 To Math.Min(savedProfiles.Count, FeatureCount()) - 1
                    SetProfile(idx, savedProfiles(idx).GetProfile)
                Next

                'Managed Columns, only if data exist
                Dim attrPath = HDFGroup & "/Attributes"
                ' Exit Sub here leaves the whole method, so a file without attributes also skips
                ' ResolveUnknownSubtype below.
                If Not hdf5file.ExistsAsDataset(attrPath) Then Exit Sub
                ReadManagedColumns(hdf5file, attrPath)
            End Using

            ' Resolution runs after the attributes are read because it classifies features by
            ' their Elevation Type and slope columns.
            If Me.SubmodType = GroundlineSubmodType.Unknown Then
                Me.HadUnknownSubmodeTypeOnStart = True
                ResolveUnknownSubtype()
            Else
                Me.HadUnknownSubmodeTypeOnStart = False
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when nothing can be written or profile writing throws, True otherwise. The
    ''' group is deleted and recreated each time, so the HDF contents under it always reflect only
    ''' the current in-memory state.
    ''' </summary>
    Protected Overrides Function SaveFeatureTableInternal() As Boolean

        If Not IsFeatureTableLoaded() Then Return False

        If String.IsNullOrEmpty(SourceFilename) Then Return False

        ' The file name is forced to end in .hdf before it is opened, and the change persists in
        ' SourceFilename.
        If SourceFilename.RoughlyEndsWith(".hdf") = False Then
            SourceFilename &= ".hdf"
        End If

        'if the layer is empty and we have never saved it before, just return true (no need to a invalid save)
        If FeatureCount() = 0 AndAlso Not SourceFileExists Then Return True

        Using HDF5file As New H5Writer(SourceFilename)

            'handle the special case where there are no polygons and no control points.
            If FeatureCount() = 0 AndAlso ControlPoints.FeatureCount() = 0 Then
                ' With no lines and no control points the group is removed and nothing else is
                ' written.
                HDF5file.Delete(Me.HDFGroup)
                Return True
            End If

            HDF5file.Delete(Me.HDFGroup)
            HDF5file.CreateGroup(Me.HDFGroup) 'group

            Dim attrPath = HDFGroup & "/Attributes"
            WriteManagedColumns(HDF5file, attrPath)

            'Write features.
            HDF5Storage.WritePolylineFeatures(Me, HDF5file, HDFGroup & "/Polyline")

            'Write Profiles
            Try
                ' Profiles are written only when features exist. An exception while writing them
                ' is caught and the save reports failure.
                If FeatureCount() > 0 Then
                    ' Profiles are written in feature order, which LoadFeatureTable relies on when
                    ' it pairs saved profile i with feature i.
                    Dim pfs As New List(Of Point2DCollection)
                    For c As Integer = 0 To FeatureCount() - 1
                        pfs.Add(GetProfile(c))
                    Next
                    HDF5Storage.WritePointCollection(HDF5file, HDFGroup & "/Profile", pfs, "X", "Y")
                End If
            Catch ex As Exception
                Return False
            End Try
            ' Group attributes are written last, after all datasets.
            HDF5file.WriteAttribute(Of String)(HDFGroup, XMLTypeAttr, LeveeType)
            HDF5file.WriteAttribute(Of String)(HDFGroup, "Subtype", Me.SubmodType.ToString)

        End Using
        Return True

    End Function

    ''' <summary>
    ''' Only the child XML element whose layer name matches the control point layer's name is
    ''' loaded, and the search stops at the first match; nothing loads when the source file is
    ''' absent.
    ''' </summary>
    Protected Overrides Sub XMLLoadChildren(xmlEl As System.Xml.XmlElement)
        If Not SourceFileExists Then Exit Sub
        If xmlEl Is Nothing Then Exit Sub

        Dim grpNodes As System.Xml.XmlNodeList = xmlEl.SelectNodes("Layer")
        For Each grpNode As System.Xml.XmlElement In grpNodes
            Dim type As String = Layer.GetLayerNameFromXML(grpNode)
            If String.Equals(type, ControlPoints.Name) Then
                ControlPoints.XMLLoad(grpNode)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each default keeps its current value, or the built-in constant, when its XML node or Value
    ''' attribute is missing.
    ''' </summary>
    Protected Overrides Sub XMLLoadMetadata(xmlLayer As System.Xml.XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        Dim defModTypeNode As System.Xml.XmlNode = xmlLayer.SelectSingleNode("DefaultModificationType")
        If defModTypeNode IsNot Nothing Then DefaultModificationType = CType(Utilities.XML.IntegerAttribute(defModTypeNode, "Value", CInt(DefaultModificationType)), ElevationModificationType)
        Dim defElevPtTolNode As System.Xml.XmlNode = xmlLayer.SelectSingleNode("DefaultElevPtTol")
        If defElevPtTolNode IsNot Nothing Then DefaultElevPtTol = Utilities.XML.IntegerAttribute(defElevPtTolNode, "Value", DEFAULTDEFAULTELEVPTTOL)
    End Sub

    ''' <summary>
    ''' Writes the same two nodes XMLLoadMetadata reads, with the modification type stored as its
    ''' integer value.
    ''' </summary>
    Protected Overrides Sub XMLSaveMetadata(doc As System.Xml.XmlDocument, xmlLayer As System.Xml.XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)
        Dim xmlDefModType As System.Xml.XmlElement = doc.CreateElement("DefaultModificationType")
        xmlDefModType.SetAttribute("Value", CInt(DefaultModificationType).ToString)
        xmlLayer.AppendChild(xmlDefModType)

        Dim xmlDefElevPtTol As System.Xml.XmlElement = doc.CreateElement("DefaultElevPtTol")
        xmlDefElevPtTol.SetAttribute("Value", DefaultElevPtTol.ToString)
        xmlLayer.AppendChild(xmlDefElevPtTol)
    End Sub

#End Region

    ''' <summary>
    ''' Decides whether a layer loaded as Unknown is a levee or a channel layer. TakeHigher features
    ''' count as levees and TakeLower as channels; AddValue and SetValue features are classified by
    ''' slope signs (left positive and right negative means levee, left negative and right positive
    ''' means channel), and anything else is ambiguous. Ambiguous features never affect the decision
    ''' and always stay in this layer. If both kinds exist, the channel features move into a new
    ''' Channel layer placed just above this one.
    ''' </summary>
    Public Sub ResolveUnknownSubtype()
        If SubmodType <> GroundlineSubmodType.Unknown Then Exit Sub
        Dim leveeFIDs As New List(Of Integer)
        Dim channelFIDs As New List(Of Integer)
        Dim ambiguousFIDs As New List(Of Integer)
        For leveeFid As Integer = 0 To FeatureCount() - 1
            ' NaN slopes fail every comparison below, so a feature with a missing slope lands in
            ' the ambiguous list unless its type is TakeHigher or TakeLower.
            Dim lSlope = GetLeftSlope(leveeFid)
            Dim rSlope = GetRightSlope(leveeFid)
            Select Case GetElevationModificationType(leveeFid)
                Case ElevationModificationType.TakeHigher
                    leveeFIDs.Add(leveeFid)
                Case ElevationModificationType.TakeLower
                    channelFIDs.Add(leveeFid)
                Case ElevationModificationType.AddValue
                    If lSlope > 0 AndAlso rSlope < 0 Then
                        leveeFIDs.Add(leveeFid)
                    ElseIf lSlope < 0 AndAlso rSlope > 0 Then
                        channelFIDs.Add(leveeFid)
                    Else
                        ambiguousFIDs.Add(leveeFid)
                    End If
                Case ElevationModificationType.SetValue
                    If lSlope > 0 AndAlso rSlope < 0 Then
                        leveeFIDs.Add(leveeFid)
                    ElseIf lSlope < 0 AndAlso rSlope > 0 Then
                        channelFIDs.Add(leveeFid)
                    Else
                        ambiguousFIDs.Add(leveeFid)
                    End If
                Case Else
                    ambiguousFIDs.Add(leveeFid)
            End Select
        Next

        ' Normalizes slope signs for the layer's resolved subtype. TakeHigher and TakeLower
        ' features get both slopes made positive. For other types on a Levee layer the right slope
        ' is negated whenever it is not already the only negative one, e.g. (2, 3) becomes (2, -3)
        ' and (2, -3) becomes (2, 3), while (-2, 3) is left alone; a Channel layer does the same
        ' to the left slope, leaving (2, -3) unchanged.
        Dim slopeSignsAdjustment As Action(Of GroundLineModificationLayer) =
                Sub(groundLineLayer As GroundLineModificationLayer)
                    For leveeFid As Integer = 0 To groundLineLayer.FeatureCount() - 1
                        Dim lSlope = groundLineLayer.GetLeftSlope(leveeFid)
                        Dim rSlope = groundLineLayer.GetRightSlope(leveeFid)
                        If groundLineLayer.GetElevationModificationType(leveeFid) = ElevationModificationType.TakeHigher OrElse groundLineLayer.GetElevationModificationType(leveeFid) = ElevationModificationType.TakeLower Then
                            'for take higher and lower slopes should be positive
                            If lSlope < 0 Then groundLineLayer.SetLeftSlope(leveeFid, lSlope * -1)
                            If rSlope < 0 Then groundLineLayer.SetRightSlope(leveeFid, rSlope * -1)
                        Else
                            If groundLineLayer.SubmodType = GroundlineSubmodType.Levee Then
                                If lSlope > 0 AndAlso rSlope > 0 Then
                                    groundLineLayer.SetRightSlope(leveeFid, rSlope * -1)
                                ElseIf lSlope > 0 AndAlso rSlope < 0 Then
                                    groundLineLayer.SetRightSlope(leveeFid, rSlope * -1)
                                ElseIf lSlope < 0 AndAlso rSlope < 0 Then
                                    groundLineLayer.SetRightSlope(leveeFid, rSlope * -1)
                                End If
                            ElseIf groundLineLayer.SubmodType = GroundlineSubmodType.Channel Then
                                If lSlope > 0 AndAlso rSlope > 0 Then
                                    'left slope set to negative
                                    groundLineLayer.SetLeftSlope(leveeFid, lSlope * -1)
                                ElseIf lSlope < 0 AndAlso rSlope > 0 Then
                                    groundLineLayer.SetLeftSlope(leveeFid, lSlope * -1)
                                ElseIf lSlope < 0 AndAlso rSlope < 0 Then
                                    groundLineLayer.SetLeftSlope(leveeFid, lSlope * -1)
                                End If
                            End If
                        End If
                    Next
                End Sub

        ' No levee and no channel features, including an empty layer or one with only ambiguous
        ' features, defaults the layer to Levee.
        If leveeFIDs.Count = 0 AndAlso channelFIDs.Count = 0 Then
            SharedData.ReportMessage("Line Modification Layer " & Name() & " has been assigned as a High Ground layer", False, False)
            Me.SubmodType = GroundlineSubmodType.Levee
            slopeSignsAdjustment.Invoke(Me)
        ElseIf leveeFIDs.Count > 0 AndAlso channelFIDs.Count = 0 Then
            SharedData.ReportMessage("Line Modification Layer " & Name() & " has been assigned as a High Ground layer", False, False)
            Me.SubmodType = GroundlineSubmodType.Levee
            slopeSignsAdjustment.Invoke(Me)
        ElseIf channelFIDs.Count > 0 AndAlso leveeFIDs.Count = 0 Then
            SharedData.ReportMessage("Line Modification Layer " & Name() & " has been assigned as a Channel layer", False, False)
            Me.SubmodType = GroundlineSubmodType.Channel
            slopeSignsAdjustment.Invoke(Me)
        ElseIf leveeFIDs.Count > 0 AndAlso channelFIDs.Count > 0 Then
            'split this layer into a levee and a channel layer.
            SharedData.ReportMessage("Line Modification Layer " & Name() & " has been assigned as a High Ground layer", False, False)
            Me.SubmodType = GroundlineSubmodType.Levee
            slopeSignsAdjustment.Invoke(Me)
            ' The channel layer name is made unique among the parent's children before the layer
            ' is created.
            Dim channelLayerName As String = Me.Name() & " (Channel)"
            channelLayerName = GetDefaultNonDuplicateName(Me.Parent, channelLayerName, Nothing)
            Dim channelLayer As New GroundLineModificationLayer(channelLayerName, _associatedTerrainLayer, GroundlineSubmodType.Channel, ElevationModificationType.TakeLower)
            ' Inserting at this layer's current index places the new channel layer directly before
            ' this one in the parent's node list.
            Me.Parent.Nodes.Insert(Me.Parent.Nodes.IndexOf(Me), channelLayer)
            channelLayer.Checked = True
            ' Features are copied out before DeleteFeatureRange runs, since deleting first would
            ' lose the channel geometry and attributes.
            channelLayer.CopyFeaturesAndAttributes(channelFIDs, Me)
            slopeSignsAdjustment.Invoke(channelLayer)
            Dim args As New FeatureChangedEventArgs(Enumerable.Range(0, channelLayer.FeatureCount), FeatureChangedType.FeatureModified)
            channelLayer.NotifyFeatureChanged(args)
            channelLayer.ForceFeatureChange(args, False)
            ' Removes the moved channel features so each feature ends up in exactly one of the two
            ' layers.
            DeleteFeatureRange(channelFIDs)
        End If
        ' Every remaining feature is reported as modified, which clears its levee cache in
        ' OnFeatureChanged and pushes the new slopes to listeners.
        Dim channelArgs As New FeatureChangedEventArgs(Enumerable.Range(0, FeatureCount), FeatureChangedType.FeatureModified)
        NotifyFeatureChanged(channelArgs)
        ForceFeatureChange(channelArgs, True)
    End Sub

    ''' <summary>
    ''' Adds two export entries that appear only in debug mode; both rebuild the TIN for the clicked
    ''' feature rather than using the cache.
    ''' </summary>
    Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)
        If SharedData.DebugMode = True Then
            cms.Items.Add(" Export as TIN (DEBUG)", Nothing, Sub(ob As Object, ev As EventArgs)
                                                                 Dim exportTin = ComputeTin(fid)
                                                                 If exportTin IsNot Nothing Then SharedData.RasMapper.DebugExport(exportTin, "TIN: " & fid.ToString)
                                                             End Sub)
            cms.Items.Add(" Export as TIN Polygon Feature Layer (DEBUG)", Nothing, Sub(ob As Object, ev As EventArgs)
                                                                                     Dim centerProfile As Profile = Nothing
                                                                                     Dim dev As DevelopmentTin = Me.ComputeDevTin(fid, centerProfile)
                                                                                     If dev Is Nothing Then Return
                                                                                     Dim exlayer As New PolygonFeatureLayer("TIN: " & fid.ToString)
                                                                                     dev.ExportToPolygonFeatureLayer(exlayer)
                                                                                     SharedData.RasMapper.DebugExport(exlayer)
                                                                                 End Sub)
        End If
    End Sub

#Region "Feature Changed Responses"

    ''' <summary>
    ''' The base class handles the change first. Adding or modifying a feature clears its cached TIN
    ''' so the next Obstruct call rebuilds it; new features also receive the layer's default
    ''' elevation type and point tolerance.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        If args.ChangeType = FeatureChangedType.FeatureAdded OrElse
            args.ChangeType = FeatureChangedType.FeatureModified Then
            'Reset the cached levees for all features that have been added or spatially changed.
            For Each fid In args.FeatureIndicesChanged
                SetLeveeCache(fid, Nothing)
            Next
        End If

        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            For Each newFid In args.FeatureIndicesChanged
                SetElevationModificationType(newFid, DefaultModificationType)
                SetElevPtTolerance(newFid, DefaultElevPtTol)
            Next
        End If
    End Sub

#End Region

#Region "Editing Trapdoor Calls"

    Protected Overrides Function GetAssociatedTerrainLayer() As TerrainLayer
        Return _associatedTerrainLayer
    End Function

    ''' <summary>
    ''' Starts the control point layer's session alongside this one so both can be edited together.
    ''' </summary>
    Public Overrides Sub OnStartEditSession()
        MyBase.OnStartEditSession()
        ControlPoints.OnStartEditSession()
    End Sub

    ''' <summary>
    ''' The child is stopped after this layer, and AfterStoppedEditing runs only after its own
    ''' StopEditing.
    ''' </summary>
    Public Overrides Sub StopEditing(save As Boolean)
        MyBase.StopEditing(save)
        ControlPoints.StopEditing(save)
        ControlPoints.AfterStoppedEditing()
    End Sub

#End Region

#Region "Cached Values"

    ''' <summary>
    ''' Per-feature snapshot of a built TIN together with the inputs that produced it.
    ''' EnsureGetLeveeCache compares the current inputs through Matches and rebuilds when any of
    ''' them differ.
    ''' </summary>
    Private Class CachedLevee
        Public MaxReach As Single
        Public LeftSlope As Single
        Public RightSlope As Single
        Public TopWidth As Single
        Public ElevationModType As ElevationModificationType
        Public DevTin As DevelopmentTin
        Public Tin As Tin
        Public CenterProfile As Profile
        Public UserEnteredProfile As Profile
        Public ControlPointHash As Byte()

        Sub New(devTin As DevelopmentTin, maxReach As Single, leftSlope As Single, rightSlope As Single, topWidth As Single, elevModType As ElevationModificationType, centerPf As Profile, ctrlPtHash As Byte(), userEnteredProfile As Profile)
            Me.DevTin = devTin
            ' The clean TIN is made once here, so the Obstruct methods can reuse it without
            ' rebuilding.
            Me.Tin = devTin.MakeCleanTin
            Me.MaxReach = maxReach
            Me.LeftSlope = leftSlope
            Me.RightSlope = rightSlope
            Me.TopWidth = topWidth
            Me.CenterProfile = centerPf
            Me.ControlPointHash = ctrlPtHash
            Me.UserEnteredProfile = userEnteredProfile
            Me.ElevationModType = elevModType
        End Sub

        ''' <summary>
        ''' Scalars are compared with exact equality, so any edit to reach, slopes, width or type
        ''' forces a rebuild. Profiles are equal when both are Nothing or both hold the same points
        ''' in the same order; one Nothing and one present counts as a mismatch. The control point
        ''' hash is checked last.
        ''' </summary>
        Public Function Matches(maxReach As Single, leftSlope As Single, rightSlope As Single, topWidth As Single, elevModType As ElevationModificationType, ctrlPtHash As Byte(), userEnteredProfile As Profile) As Boolean
            Dim profilesAreEqual As Boolean = False
            If Me.UserEnteredProfile Is Nothing AndAlso userEnteredProfile Is Nothing Then
                profilesAreEqual = True
            ElseIf Me.UserEnteredProfile IsNot Nothing AndAlso userEnteredProfile IsNot Nothing Then
                profilesAreEqual = Me.UserEnteredProfile.SequenceEqual(userEnteredProfile)
            End If
            If Me.MaxReach = maxReach AndAlso
               Me.LeftSlope = leftSlope AndAlso
               Me.RightSlope = rightSlope AndAlso
               Me.TopWidth = topWidth AndAlso
               Me.ElevationModType = elevModType AndAlso
               profilesAreEqual Then
                If Utility.Hash.HashEquals(Me.ControlPointHash, ctrlPtHash) Then Return True
            End If
            Return False
        End Function

    End Class

#End Region

    ''' <summary>
    ''' For each valid line whose reach-extended extent overlaps the raster, the cached TIN is
    ''' rasterized into a scratch array prefilled with -9999. Each cell in that extent is then
    ''' combined with the caller's value through GetReplacementValue. Features are applied in index
    ''' order, so later features act on values already changed by earlier ones.
    ''' </summary>
    Public Sub ObstructRaster(raster As RasterM, values As Single()) Implements IElevationModificationLayer.ObstructRaster
        If FeatureCount() = 0 Then Exit Sub
        ' One scratch array sized to the whole raster is reused for every feature and reset before
        ' each rasterization.
        Dim outputValsAfterJustThisLevee(raster.CellCount - 1) As Single
        For fid As Integer = 0 To FeatureCount() - 1
            Dim poly As Polyline = GetPolyline(fid)
            If RasMapperLib.Polyline.IsValidPolyline(poly) = False Then Continue For
            Dim modType As ElevationModificationType = GetElevationModificationType(fid)
            Dim reach As Single = GetMaxReach(fid)
            Dim leveeExtent As Extent = poly.GetExtent
            ' The extent is grown by the max reach so cells under the side slopes, not just under
            ' the line, are considered.
            leveeExtent = leveeExtent.Extend(reach)
            If raster.Overlaps(leveeExtent) Then
                Dim layerCache As CachedLevee = EnsureGetLeveeCache(fid)
                If layerCache Is Nothing Then Continue For

                Utility.Math.ArraySetAll(outputValsAfterJustThisLevee, -9999.0F)
                layerCache.Tin.Rasterize(raster, outputValsAfterJustThisLevee)

                Dim extentRowCols As RowColRangeM = raster.RowColRange(leveeExtent, True)
                ' Rows run in parallel; each iteration writes only the cells of its own row, so no
                ' two threads write the same index.
                Parallel.For(extentRowCols.MinRow, extentRowCols.MaxRow + 1,
                             Sub(r As Integer)
                                 For c As Integer = extentRowCols.MinCol To extentRowCols.MaxCol
                                     Dim index As Integer = raster.CellIndex(r, c)
                                     values(index) = ElevationModificationGroup.GetReplacementValue(values(index), modType, outputValsAfterJustThisLevee(index))
                                 Next
                             End Sub)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each valid modification line rasterizes its TIN along every input polyline, then replaces
    ''' the parts of each overlapping input profile that lie inside the line's reach buffer. An
    ''' empty input profile is replaced wholesale by the TIN profile, and an empty TIN profile
    ''' leaves the input untouched.
    ''' </summary>
    Public Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
        If FeatureCount() = 0 Then Exit Sub
        ' Tracks which input profiles were already sorted, so each profile is sorted at most once
        ' across all modification lines.
        Dim profileIsSorted As New BitArray(profiles.Count)
        For modFID As Integer = 0 To FeatureCount() - 1
            Dim modPolyline As Polyline = GetPolyline(modFID)
            If RasMapperLib.Polyline.IsValidPolyline(modPolyline) = False Then Continue For
            Dim modType As ElevationModificationType = GetElevationModificationType(modFID)
            Dim reach As Single = GetMaxReach(modFID)
            Dim leveeExtent As Extent = modPolyline.GetExtent
            leveeExtent = leveeExtent.Extend(reach)

            Dim layerCache As CachedLevee = EnsureGetLeveeCache(modFID)
            If layerCache Is Nothing Then Continue For

            Dim devProfiles(polylines.Count - 1) As Profile
            ' Profiles for all input polylines are computed for each line, including those that
            ' the extent test below will skip.
            layerCache.Tin.ComputeProfiles(polylines, devProfiles, 0)

            Dim obstruction As Polygon = modPolyline.GetOffsetPolygon(reach)
            ' Declared inside the feature loop, so the spatial index used by
            ' GetContainedSubsegments starts empty for each modification line.
            Dim pgonSubSegSI As SpatialIndex(Of Int32) = Nothing
            For prlIdx As Integer = 0 To polylines.Count - 1
                Dim polylineToObstruct As Polyline = polylines(prlIdx)
                If Not leveeExtent.Overlaps(polylineToObstruct) Then Continue For
                Dim originalProfile As Profile = profiles(prlIdx)
                Dim devTinProfile As Profile = devProfiles(prlIdx)
                Dim originalLength As Single = polylineToObstruct.Length
                If originalProfile.IsNullOrEmpty Then
                    profiles(prlIdx) = devTinProfile
                    Continue For
                End If
                If devTinProfile.IsNullOrEmpty Then Continue For
                'need to sort the profile in case it is unsorted
                If Not profileIsSorted(prlIdx) Then
                    originalProfile.SortByStation()
                    profileIsSorted(prlIdx) = True
                End If
                ' A fully contained polyline has its whole station range, 0 to its length,
                ' replaced in one call.
                If obstruction.Contains(polylineToObstruct) Then
                    ElevationModificationGroup.ReplaceProfileSubsection(originalProfile, originalLength, 0, originalLength, modType, devTinProfile)
                    profiles(prlIdx) = originalProfile
                Else
                    ' Otherwise only the station ranges inside the buffer polygon are replaced,
                    ' one call per contained subsegment, each working on the profile already
                    ' changed by the previous one.
                    Dim subsegs As List(Of Tuple(Of Double, Double)) = obstruction.GetContainedSubsegments(polylineToObstruct, pgonSubSegSI)
                    If Not subsegs.IsNullOrEmpty Then
                        For ssIdx As Integer = 0 To subsegs.Count - 1
                            Dim subseg As Tuple(Of Double, Double) = subsegs(ssIdx)
                            ElevationModificationGroup.ReplaceProfileSubsection(originalProfile, originalLength, CSng(subseg.Item1), CSng(subseg.Item2), modType, devTinProfile)
                            profiles(prlIdx) = originalProfile
                        Next
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Samples each feature's cached TIN at every point and merges the result into valuesPerPoint
    ''' with the feature's modification type. Points outside the TIN keep the -9999 fill and are
    ''' left unchanged.
    ''' </summary>
    Public Sub ObstructPoints(points As IPoints, valuesPerPoint As Single(), pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
        If FeatureCount() = 0 Then Exit Sub

        For feat As Integer = 0 To FeatureCount() - 1
            If RasMapperLib.Polyline.IsValidPolyline(GetPolyline(feat)) = False Then Continue For

            Dim modType As ElevationModificationType = GetElevationModificationType(feat)
            ' Passing Nothing makes EnsureGetLeveeCache compute the control point hash itself.
            Dim cache As CachedLevee = EnsureGetLeveeCache(feat, Nothing)
            If cache Is Nothing Then Continue For

            Dim devCleanTinElevationsAtPoints As Single() = Nothing
            Utility.Math.ArraySetAll(devCleanTinElevationsAtPoints, -9999.0F, points.PointMCount)
            cache.Tin.ComputePointElevations(points, devCleanTinElevationsAtPoints)
            For idx As Integer = 0 To points.PointMCount - 1
                If devCleanTinElevationsAtPoints(idx) <> -9999.0F Then
                    valuesPerPoint(idx) = ElevationModificationGroup.GetReplacementValue(valuesPerPoint(idx), modType, devCleanTinElevationsAtPoints(idx))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns a cached TIN when its stored inputs match the feature's current max reach, left
    ''' slope, usable right slope, top width, type, control point hash and profile; otherwise
    ''' rebuilds and stores it. The result is Nothing when the feature cannot produce a TIN, and
    ''' that Nothing is stored too.
    ''' </summary>
    Private Function EnsureGetLeveeCache(leveeID As Integer, Optional controlPointHash As Byte() = Nothing) As CachedLevee
        Dim maxReach As Single = GetMaxReach(leveeID)
        Dim cache As CachedLevee = GetLeveeCache(leveeID)

        ' Computing the hash once per call keeps the compare and any rebuild on the same control
        ' point state.
        If controlPointHash Is Nothing Then controlPointHash = ControlPoints.GetDataHash()
        If cache Is Nothing Then
            Dim newCachedLevee As CachedLevee = ComputeLeveeCache(leveeID, controlPointHash)
            SetLeveeCache(leveeID, newCachedLevee)
            Return newCachedLevee
        ElseIf cache.Matches(GetMaxReach(leveeID), GetLeftSlope(leveeID), GetUsableRightSlope(leveeID), GetTopWidth(leveeID), GetElevationModificationType(leveeID), controlPointHash, GetProfile(leveeID)) Then
            Return cache
        Else
            Dim newCachedLevee As CachedLevee = ComputeLeveeCache(leveeID, controlPointHash)
            SetLeveeCache(leveeID, newCachedLevee)
            Return newCachedLevee
        End If
    End Function
    ''' <summary>
    ''' Builds the TIN and center profile for one feature and stores them with the inputs later
    ''' checked by Matches; returns Nothing for an invalid polyline or when ComputeDevTin refuses
    ''' the inputs.
    ''' </summary>
    Private Function ComputeLeveeCache(leveeID As Integer, Optional controlPointHash As Byte() = Nothing) As CachedLevee
        If Not RasMapperLib.Polyline.IsValidPolyline(GetPolyline(leveeID)) Then Return Nothing
        Dim centerProfile As Profile = Nothing
        Dim devTIN As DevelopmentTin = ComputeDevTin(leveeID, centerProfile)
        If devTIN Is Nothing Then Return Nothing
        If controlPointHash Is Nothing Then controlPointHash = ControlPoints.GetDataHash()
        Dim cachedLev As New CachedLevee(devTIN, GetMaxReach(leveeID), GetLeftSlope(leveeID), GetUsableRightSlope(leveeID),
                                         GetTopWidth(leveeID), GetElevationModificationType(leveeID), centerProfile, controlPointHash, GetProfile(leveeID))
        Return cachedLev
    End Function

    ''' <summary>
    ''' Splits at most one segment per call: segments returned by the spatial index for the ray are
    ''' tried in order of distance from intersectionPt, and the first one the ray crosses within
    ''' 0.01 is cut at the crossing point. The two halves are stored under that segment's index and
    ''' the new vertex takes intersectionPt's Z.
    ''' </summary>
    Private Shared Sub InjectIntersectionPoint(polylineUsedInSI As Polyline, polyLineSpatialIndex As SpatialIndex(Of Integer),
                                               intersectionPt As PointM, ray As SegmentM, segIdxToAAndBSegs As Dictionary(Of Int32, Tuple(Of SegmentM, SegmentM)))
        Dim seglist As List(Of Int32) = polyLineSpatialIndex.GetElements(ray)
        'for each intersecting segment, inject a point.

        Dim distancetosegmentToIntersectingSegment As New SortedDictionary(Of Double, Integer)
        For Each Segidx In seglist
            Dim intersectingSeg As SegmentM = polylineUsedInSI.Segment(Segidx)
            ' Keyed by distance, so two segments at exactly the same distance keep only the later
            ' index.
            distancetosegmentToIntersectingSegment(intersectingSeg.DistanceToPoint(intersectionPt)) = Segidx
        Next
        For Each Segidx In distancetosegmentToIntersectingSegment.Values
            Dim intersectingSeg As SegmentM = polylineUsedInSI.Segment(Segidx)
            If intersectingSeg.Intersects(ray, 0.01) Then
                Dim x As Double, y As Double, r As Double, t As Double
                intersectingSeg.IntersectPoint(ray, x, y, r, t, 0.01)
                Dim segAA As New SegmentM(intersectingSeg.A, New PointM(x, y, intersectionPt.Z))
                Dim segAB As New SegmentM(New PointM(x, y, intersectionPt.Z), intersectingSeg.B)
                segIdxToAAndBSegs(Segidx) = New Tuple(Of SegmentM, SegmentM)(segAA, segAB)
                Exit For
            End If
        Next

    End Sub
    ''' <summary>
    ''' Returns the polyline's vertices plus the start of every segment the spatial index reports,
    ''' ordered by distance along the line. Points at the same distance collapse to one entry, the
    ''' last one written.
    ''' </summary>
    Private Shared Function ReformPointsFromSpatialIndex(poly As Polyline, polySI As SpatialIndex(Of Integer)) As PointMs
        Dim iList As List(Of Integer) = polySI.GetElements(poly)
        Dim distancesAlongPLToPoints As New SortedDictionary(Of Double, PointM)
        Dim cumulativeLengths As Double() = Nothing
        Dim nearestPt As PointOnPolyline = Nothing
        For Each ptm In poly
            nearestPt = poly.NearestPointOnPolyline(ptm, nearestPt)
            distancesAlongPLToPoints(poly.DistanceAlongFast(nearestPt, cumulativeLengths)) = ptm
        Next
        For Each segmentIdx In iList
            Dim segm As SegmentM = poly.Segment(segmentIdx)
            nearestPt = New PointOnPolyline(segm.A, segmentIdx, 0)
            distancesAlongPLToPoints(poly.DistanceAlongFast(poly.NearestPointOnPolyline(segm.A, nearestPt), cumulativeLengths)) = segm.A
        Next
        Return New PointMs(distancesAlongPLToPoints.Values)
    End Function
    ''' <summary>
    ''' Rebuilds a vertex list in which each split segment contributes its split point and then its
    ''' original end. For a 3-segment line P0..P3 with segment 1 split at Q the result is P0, P1, Q,
    ''' P2, P3, which has SegmentCount + 1 + (number of splits) points.
    ''' </summary>
    Private Shared Function ConsolidateSegments(originalPL As Polyline, segIdxToAAndBSegs As Dictionary(Of Int32, Tuple(Of SegmentM, SegmentM))) As PointMs
        Dim listOfptMs As New PointMs
        'consolidate multiple segments if there are more than 2 intersects on a given segment
        For segment As Int32 = 0 To originalPL.SegmentCount - 1
            If segIdxToAAndBSegs.ContainsKey(segment) Then
                'replace this segment by AABB
                If segment = 0 Then listOfptMs.Add(segIdxToAAndBSegs(segment).Item1.A)
                listOfptMs.Add(segIdxToAAndBSegs(segment).Item1.B)
                listOfptMs.Add(segIdxToAAndBSegs(segment).Item2.B)
            Else
                If segment = 0 Then listOfptMs.Add(originalPL.Segment(segment).A)
                listOfptMs.Add(originalPL.Segment(segment).B)
            End If
        Next
        Return listOfptMs
    End Function

    ''' <summary>
    ''' Builds a TIN with a flat top at Top Elevation, ridge lines offset by the top width, and a
    ''' bounding polygon at twice the reach whose vertices all sit at one side elevation. With reach
    ''' 50, width 10, top 100 and slope 0.5 the side elevation is 100 - (50 - 5) * 0.5 = 77.5. The
    ''' slope here multiplies horizontal distance and is negated for TakeLower; the right slope is
    ''' not read.
    ''' </summary>
    Private Function ComputeDevTin_OLD(fid As Integer, Optional ByRef boundingPgon As Polygon = Nothing) As DevelopmentTin
        Dim poly As Polyline = GetPolyline(fid)
        If Not poly.IsValid Then Return Nothing

        Dim reach As Single = GetMaxReach(fid)
        If reach <= 0 Then Return Nothing
        Dim topWidth As Single = GetTopWidth(fid)
        If topWidth <= 0 Then Return Nothing

        Dim topElev As Single = GetTopElevation(fid)

        boundingPgon = poly.GetOffsetPolygon(reach * 2)

        Dim leftRidgePoints As PointMs = Nothing, rightRidgePoints As PointMs = Nothing
        poly.GetOffsetPolygon(topWidth, leftRidgePoints, rightRidgePoints)
        For i As Integer = 0 To leftRidgePoints.Count - 1
            Dim pt As PointM = leftRidgePoints.PointM(i)
            pt.Z = topElev
            leftRidgePoints(i) = pt
        Next
        For i As Integer = 0 To rightRidgePoints.Count - 1
            Dim pt As PointM = rightRidgePoints.PointM(i)
            pt.Z = topElev
            rightRidgePoints(i) = pt
        Next

        Dim centerPoints As PointMs = poly.CopyPoints
        For i As Integer = 0 To centerPoints.Count - 1
            Dim pt As PointM = centerPoints.PointM(i)
            pt.Z = topElev
            centerPoints(i) = pt
        Next

        Dim leftRidgeElev As Single
        Dim leftSlopeMagnitude As Single = GetLeftSlope(fid)
        Dim leftslopeSign As Integer = If(GetElevationModificationType(fid) = ElevationModificationType.TakeLower, -1, 1)
        leftSlopeMagnitude *= leftslopeSign

        ' Drop from the top edge to the reach, using half the top width.
        Dim delElev = reach - topWidth / 2
        leftRidgeElev = topElev - delElev * leftSlopeMagnitude

        Dim lefRidgeUnitVectorPts As PointMs = boundingPgon.CopyPoints

        For i As Integer = 0 To lefRidgeUnitVectorPts.Count - 1
            Dim pt As PointM = lefRidgeUnitVectorPts.PointM(i)
            pt.Z = leftRidgeElev
            lefRidgeUnitVectorPts(i) = pt
        Next
        boundingPgon = New Polygon(lefRidgeUnitVectorPts)

        Dim breakperimeters As New List(Of Polyline)
        breakperimeters.Add(New Polyline(centerPoints))
        breakperimeters.Add(New Polyline(leftRidgePoints))
        breakperimeters.Add(New Polyline(rightRidgePoints))


        ' Adds a five-point cross-section polyline at startPoint perpendicular to the line: outer
        ' left at the side elevation, left top edge, center, right top edge, outer right at the
        ' same side elevation.
        Dim InjectUnitVectorSourcePts = Sub(startPoint As PointM, perpUnitVec As PointM)
                                            Dim leftSeg As New SegmentM(startPoint, startPoint.Add(perpUnitVec))
                                            Dim rightSeg As New SegmentM(startPoint, startPoint.Add(perpUnitVec.NegateXY()))
                                            leftSeg = leftSeg.PerpendicularSegment()
                                            rightSeg = rightSeg.PerpendicularSegment()
                                            leftSeg.ExtendB(reach)
                                            rightSeg.ExtendB(reach)
                                            leftSeg.A.Z = topElev
                                            leftSeg.B.Z = leftRidgeElev
                                            rightSeg.A.Z = topElev
                                            rightSeg.B.Z = leftRidgeElev
                                            Dim rayPts As New PointMs
                                            rayPts.Add(leftSeg.B)
                                            Dim leftTopPt As PointM = leftSeg.PointAtDistance(topWidth / 2)
                                            leftTopPt.Z = topElev
                                            rayPts.Add(leftTopPt)
                                            rayPts.Add(leftSeg.A)
                                            Dim rightTopPt As PointM = rightSeg.PointAtDistance(topWidth / 2)
                                            rightTopPt.Z = topElev
                                            rayPts.Add(rightTopPt)
                                            rayPts.Add(rightSeg.B)
                                            breakperimeters.Add(New Polyline(rayPts))
                                        End Sub
        ' Interior vertices use the averaged direction of their two adjoining segments; the two
        ' ends below use each end segment's own perpendicular.
        For i = 0 To poly.SegmentCount - 2
            Dim A As SegmentM = poly.Segment(i)
            Dim B As SegmentM = poly.Segment(i + 1)
            Dim AvgUnitVec As PointM = A.AveragedUnitSegment(B)
            InjectUnitVectorSourcePts(A.B, AvgUnitVec)
        Next

        InjectUnitVectorSourcePts(poly.Segment(0).A, poly.Segment(0).PerpendicularUnitVector())
        InjectUnitVectorSourcePts(poly.Segment(poly.SegmentCount - 1).B, poly.Segment(poly.SegmentCount - 1).PerpendicularUnitVector)

        Dim dtf As New DelaunayTINFactory(0.001)

        Return dtf.ComputeTIN(boundingPgon, breakperimeters, Nothing, Nothing, False, Double.NaN, Nothing, Nothing, Nothing, Nothing, Double.NaN)
    End Function

    ''' <summary>
    ''' Builds the ribbon TIN for one feature from five point rows: left reach edge, left top edge,
    ''' center line, right top edge, right reach edge. The center row carries Z from the center
    ''' profile, top edges take the center elevation, and reach edges drop or rise by delElev
    ''' divided by the signed slope, so a slope value acts as horizontal distance per unit of
    ''' elevation. Returns Nothing for an invalid line or a non-positive reach or width.
    ''' </summary>
    Private Function ComputeDevTin(fid As Integer, Optional ByRef centerProfile As Profile = Nothing) As DevelopmentTin
        Dim poly As Polyline = GetPolyline(fid)
        If Not poly.IsValid Then Return Nothing

        Dim maxReach As Single = GetMaxReach(fid)
        If maxReach <= 0 Then Return Nothing
        Dim topWidth As Single = GetTopWidth(fid)
        If topWidth <= 0 Then Return Nothing

        ' Returned to the caller through ByRef so the cache can store the same profile the TIN was
        ' built from.
        centerProfile = ComputeLeveeProfile(fid)

        Dim penpts As List(Of PointM) = Nothing
        Dim penPoly As Polyline = poly.MakePolylineZFromProfile(centerProfile, penpts)

        Dim centerPLPoints As PointMs = penPoly.CopyPoints
        Dim leftMaxReachPoints As PointMs = Nothing, rightMaxReachPoints As PointMs = Nothing
        ' Offsets carry Z from the center polyline where they can; points left with NaN Z are
        ' filled from the center profile below.
        penPoly.GetOffsetPolygonZ(maxReach, leftMaxReachPoints, rightMaxReachPoints)

        Dim leftTopWidthPoints As PointMs = Nothing, rightTopWidthPoints As PointMs = Nothing
        penPoly.GetOffsetPolygonZ(topWidth, leftTopWidthPoints, rightTopWidthPoints)

        RasMapperLib.Polyline.FromBuffers(leftTopWidthPoints)
        RasMapperLib.Polyline.FromBuffers(rightTopWidthPoints)
        RasMapperLib.Polyline.FromBuffers(leftMaxReachPoints)
        RasMapperLib.Polyline.FromBuffers(rightMaxReachPoints)

        ' Shared by all DistanceAlongFast calls on the same polyline in the loops below.
        Dim cumulativeLengths As Double() = Nothing
        Dim startDistanceIdx As PointOnPolyline = Nothing
        For i As Integer = 0 To leftTopWidthPoints.Count - 1
            Dim pt = leftTopWidthPoints.PointM(i)
            If Double.IsNaN(pt.Z) Then
                ' The previous nearest point is passed back in, so each loop resets it to Nothing
                ' before starting on a new row.
                startDistanceIdx = poly.NearestPointOnPolyline(pt, startDistanceIdx)
                Dim distance As Single = poly.DistanceAlongFast(startDistanceIdx, cumulativeLengths)
                pt.Z = centerProfile.Query(distance)
                leftTopWidthPoints(i) = pt
            End If
        Next

        startDistanceIdx = Nothing
        For i As Integer = 0 To rightTopWidthPoints.Count - 1
            Dim pt = rightTopWidthPoints.PointM(i)
            If Double.IsNaN(pt.Z) Then
                startDistanceIdx = poly.NearestPointOnPolyline(pt, startDistanceIdx)
                Dim distance As Single = poly.DistanceAlongFast(startDistanceIdx, cumulativeLengths)
                pt.Z = centerProfile.Query(distance)
                rightTopWidthPoints(i) = pt
            End If
        Next

        Dim leftSlopeMagnitude As Single = GetLeftSlope(fid)
        Dim rightSlopeMagnitude = GetUsableRightSlope(fid)
        ' Channels negate the left slope and levees negate the right, so after
        ' ResolveUnknownSubtype's sign normalization both sides move the same way: down from the
        ' crest for levees, up from the bed for channels.
        If SubmodType = GroundlineSubmodType.Channel Then
            leftSlopeMagnitude *= -1
        End If
        If SubmodType = GroundlineSubmodType.Levee Then
            rightSlopeMagnitude *= -1
        End If
        ' With max reach 50 and top width 10, delElev is 20; a levee with left slope 2 and right
        ' slope 2 (negated to -2) gets both reach edges at center - 10, while a channel with the
        ' same inputs gets both at center + 10.
        Dim delElev = maxReach / 2 - topWidth / 2
        startDistanceIdx = Nothing
        For i As Integer = 0 To leftMaxReachPoints.Count - 1
            Dim pt = leftMaxReachPoints.PointM(i), newElev As Single
            If Double.IsNaN(pt.Z) Then
                startDistanceIdx = poly.NearestPointOnPolyline(pt, startDistanceIdx)
                Dim distance As Single = poly.DistanceAlongFast(startDistanceIdx, cumulativeLengths)
                newElev = centerProfile.Query(distance)
            Else
                newElev = pt.Z
            End If
            pt.Z = newElev - delElev * (1 / leftSlopeMagnitude)
            leftMaxReachPoints(i) = pt
        Next
        startDistanceIdx = Nothing
        For i As Integer = 0 To rightMaxReachPoints.Count - 1
            Dim pt = rightMaxReachPoints.PointM(i), newElev As Single
            If Double.IsNaN(pt.Z) Then
                startDistanceIdx = poly.NearestPointOnPolyline(pt, startDistanceIdx)
                Dim distance As Single = poly.DistanceAlongFast(startDistanceIdx, cumulativeLengths)
                newElev = centerProfile.Query(distance)
            Else
                newElev = pt.Z
            End If
            pt.Z = newElev + delElev * (1 / rightSlopeMagnitude)
            rightMaxReachPoints(i) = pt
        Next

        ' Records the first point of each row in the public fields for use outside this method.
        If leftTopWidthPoints.Count > 0 Then
            Me.FirstLeftRidgePoint = leftTopWidthPoints(0)
        End If
        If rightTopWidthPoints.Count > 0 Then
            Me.FirstRightRidgePoint = rightTopWidthPoints(0)
        End If

        If leftMaxReachPoints.Count > 0 Then
            Me.FirstLeftBoundingPoint = leftMaxReachPoints(0)
        End If
        If rightMaxReachPoints.Count > 0 Then
            Me.FirstRightBoundingPoint = rightMaxReachPoints(0)
        End If
        ' Point rows are ordered left to right across the line, as RibbonTINFactory receives them.
        Return RibbonTINFactory.CreateTIN(0.01, New List(Of IPoints) From {leftMaxReachPoints, leftTopWidthPoints, centerPLPoints, rightTopWidthPoints, rightMaxReachPoints})
    End Function

    ''' <summary>
    ''' Builds a fresh TIN without touching the cache; used by the debug export.
    ''' </summary>
    Public Function ComputeTin(fid As Integer) As Tin
        Dim devT = ComputeDevTin(fid)
        If devT Is Nothing Then Return Nothing
        Return devT.MakeCleanTin
    End Function

#Region "Accessors- Feature Properties"

    ''' <summary>
    ''' A missing or DBNull value reads as SetValue.
    ''' </summary>
    Public Function GetElevationModificationType(fid As Integer) As ElevationModificationType
        Dim oVal As Object = FeatureRow(fid).Item("Elevation Type")
        If oVal Is Nothing OrElse IsDBNull(oVal) Then Return ElevationModificationType.SetValue
        Return CType(oVal, ElevationModificationType)
    End Function
    Public Sub SetElevationModificationType(fid As Integer, modType As ElevationModificationType)
        FeatureRow(fid).Item("Elevation Type") = modType
    End Sub

    ''' <summary>
    ''' TryCast makes an empty or foreign cell read as Nothing, which EnsureGetLeveeCache treats as
    ''' no cache.
    ''' </summary>
    Private Function GetLeveeCache(fid As Integer) As CachedLevee
        Return TryCast(FeatureRow(fid)(sLeveeCache), CachedLevee)
    End Function
    Private Sub SetLeveeCache(fid As Integer, value As CachedLevee)
        FeatureRow(fid)(sLeveeCache) = value
    End Sub

    ''' <summary>
    ''' These getters pass NaN as the fallback for an empty cell.
    ''' </summary>
    Public Function GetTopElevation(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, sTopElevation, Single.NaN)
    End Function
    Public Sub SetTopElevation(fid As Integer, value As Single)
        FeatureRow(fid)(sTopElevation) = value
    End Sub

    Public Function GetTopWidth(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, sTopWidth, Single.NaN)
    End Function
    Public Sub SetTopWidth(fid As Integer, value As Single)
        FeatureRow(fid)(sTopWidth) = value
    End Sub

    Public Function GetLeftSlope(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, sLeftSlope, Single.NaN)
    End Function
    Public Sub SetLeftSlope(fid As Integer, value As Single)
        FeatureRow(fid)(sLeftSlope) = value
    End Sub

    ''' <summary>
    ''' Returns only the stored right slope. If the NaN is stored, use GetUsableRightSlope.
    ''' </summary>
    Public Function GetRightSlope(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, sRightSlope, Single.NaN)
    End Function
    Public Sub SetRightSlope(fid As Integer, value As Single)
        FeatureRow(fid)(sRightSlope) = value
    End Sub

    ''' <summary>
    ''' Returns either the stored slope, or, if the stored slope is NaN, returns the left slope.
    ''' </summary>
    Public Function GetUsableRightSlope(fid As Integer) As Single
        Dim rightSlope = GetRightSlope(fid)
        If Single.IsNaN(rightSlope) Then
            Return GetLeftSlope(fid)
        Else
            Return rightSlope
        End If
    End Function

    Public Function GetMaxReach(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, sMaxReach, Single.NaN)
    End Function
    Public Sub SetMaxReach(fid As Integer, value As Single)
        FeatureRow(fid)(sMaxReach) = value
    End Sub

    Public Function GetElevPtTolerance(fid As Integer) As Single Implements IContainsControlPointsLayer.GetElevPtTolerance
        Return FeatureTable.GetSingle(fid, sElevPtTol, Single.NaN)
    End Function
    Public Sub SetElevPtTolerance(fid As Integer, value As Single)
        FeatureRow(fid)(sElevPtTol) = value
    End Sub

    ''' <summary>
    ''' Returns Nothing when the row has no profile info object.
    ''' </summary>
    Public Function GetProfile(fid As Integer) As Profile Implements IHasProfileProperties.GetProfile
        Dim profileObject As IProfileInfo = GetProfileProperties(fid)
        If profileObject IsNot Nothing Then Return profileObject.GetProfile
        Return Nothing
    End Function
    ''' <summary>
    ''' Wraps the profile in an in-memory info object before storing it in the row.
    ''' </summary>
    Public Sub SetProfile(fid As Integer, pf As Profile) Implements IHasProfileProperties.SetProfile
        Dim DIP As New InMemoryProfileInfo(pf)
        SetProfileProperties(fid, DIP)
    End Sub

    Private Function GetProfileProperties(fid As Integer) As IProfileInfo Implements IHasProfileProperties.GetProfileProperties
        Return TryCast(FeatureRow(fid)(sProfile), IProfileInfo)
    End Function

    Private Sub SetProfileProperties(fid As Integer, pfInfo As IProfileInfo) Implements IHasProfileProperties.SetProfileProperties
        FeatureRow(fid)(sProfile) = pfInfo
    End Sub

#End Region

#Region "Context Menu Items"

    ''' <summary>
    ''' Both entries move the layer only after ElevationModificationGroup.EnsureCanEditPriority
    ''' approves it.
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        ContextMenuStrip.Items.Add("Move Priority Up", Nothing, Sub(ob As Object, ev As EventArgs)
                                                                    If ElevationModificationGroup.EnsureCanEditPriority(Me) Then
                                                                        SharedData.RasMapper.LayerMove(Me, RASMapper.MoveAction.Up)
                                                                    End If
                                                                End Sub)
        ContextMenuStrip.Items.Add("Move Priority Down", Nothing, Sub(ob As Object, ev As EventArgs)
                                                                      If ElevationModificationGroup.EnsureCanEditPriority(Me) Then
                                                                          SharedData.RasMapper.LayerMove(Me, RASMapper.MoveAction.Down)
                                                                      End If
                                                                  End Sub)
    End Sub

#End Region

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EditLayers.GroundLineFeatureEditor(Me)
    End Function

    Public Function NearestPointOnPolyline(idx As Integer, pt As PointM) As PointOnPolyline Implements IContainsControlPointsLayer.NearestPointOnPolyline
        Dim distanceToLine As Double = 0
        Return GetPolyline(idx).NearestPointOnPolyline(pt, distanceToLine)
    End Function

#Region "Implemented IContainsControlPointsLayer"

    Private Function IContainsControlPointsLayer_FeatureCount() As Integer Implements IContainsControlPointsLayer.FeatureCount
        Return FeatureCount()
    End Function

#End Region

#Region "ComputeProfilesParallel"

    ''' <summary>
    ''' Samples a TIN along each polyline, running in chunks on parallel workers. For every segment
    ''' the triangle spatial index bins it crosses are visited; segment ends inside a triangle and
    ''' crossings with triangle edges become profile points at their station along the polyline.
    ''' Polylines that are invalid, miss the TIN, or gain no points leave their slot in profiles
    ''' unchanged.
    ''' </summary>
    Public Sub ComputeProfilesParallel(tin As Tin, polylines As IList(Of Polyline), profiles As Profile(), Optional tolerance As Double = 0)
        If polylines Is Nothing OrElse tin.TriangleCount = 0 Then Exit Sub
        tin.EnsureTriangleSpatialIndex()
        Dim tsi = tin.GetTriangleSpatialIndex()
        Dim segRasterizer As New RasterizeSegment(tsi.Raster)
        Utility.Parallel.SmartFor(polylines.Count,
             Sub(start As Integer, fin As Integer)
                 For polyID As Integer = start To fin
                     Dim poly As Polyline = polylines(polyID)
                     If Not RasMapperLib.Polyline.IsValidPolyline(poly) Then Continue For
                     If Not poly.MBROverlaps(tin) Then Continue For
                     Dim polyProfile As New Profile
                     Dim cumulatedLength As Double = 0
                     For segID As Integer = 0 To poly.SegmentCount - 1
                         Dim seg As SegmentM = poly.Segment(segID)
                         If seg.MBROverlaps(tin) Then
                             ' A triangle stored in several bins the segment crosses is visited
                             ' once per bin, so the same station can be added more than once.
                             segRasterizer.ComputeCells(seg, Sub(n As Integer)
                                                                 Dim triIDs As List(Of Integer) = tsi.Bins(n)
                                                                 If triIDs IsNot Nothing Then
                                                                     For Each triID In triIDs
                                                                         Dim tri As TriangleShape = tin.TriangleShape(triID)
                                                                         Dim triZ As Double
                                                                         If tri.ComputeZ(seg.A, triZ) Then
                                                                             polyProfile.Add(cumulatedLength, triZ)
                                                                         End If
                                                                         If tri.ComputeZ(seg.B, triZ) Then
                                                                             polyProfile.Add(cumulatedLength + seg.Length, triZ)
                                                                         End If
                                                                         For iEdge As Integer = 0 To 2
                                                                             Dim triEdgeSeg As SegmentM = tin.TriangleEdgeSegment(triID, iEdge)
                                                                             Dim interX As Double, interY As Double, LLRX As Double, LLRY As Double
                                                                             If seg.Intersects(triEdgeSeg, interX, interY, LLRX, LLRY, 0.000001) Then
                                                                                 Dim stationOfIntersection As Double = cumulatedLength + seg.A.DistanceTo(interX, interY)
                                                                                 ' Elevation at a crossing is interpolated along the
                                                                                 ' triangle edge using the second intersection
                                                                                 ' parameter.
                                                                                 Dim elevOfIntersection As Double = triEdgeSeg.PointAtFraction(LLRY).Z
                                                                                 polyProfile.Add(stationOfIntersection, elevOfIntersection)
                                                                             End If
                                                                         Next
                                                                     Next
                                                                 End If
                                                             End Sub)
                         End If
                         ' Advanced for every segment, including ones skipped by the overlap test,
                         ' so stations stay measured along the full polyline.
                         cumulatedLength += seg.Length
                     Next
                     If polyProfile.Count > 0 Then
                         ' Points arrive bin by bin, so sorting is needed to give increasing
                         ' stations.
                         polyProfile.SortByStation()
                         profiles(polyID) = polyProfile
                     End If
                 Next
             End Sub, 4000)
    End Sub

#End Region

#Region "Event Handlers - Control Point Crosses"
    ''' <summary>
    ''' Builds the center profile used by ComputeDevTin. A stored profile is shifted so it starts at
    ''' station 0, clipped to the line length and deduplicated by station. With no control points
    ''' and no stored points, the terrain at both ends is used. Otherwise control points within the
    ''' elevation point tolerance are added at their stations, the ends are filled when no profile
    ''' was stored, and guide points interpolated from the result are added along long segments. The
    ''' last station is extended to the line length if it falls more than 0.01 short.
    ''' </summary>
    Private Function ComputeLeveeProfile(fid As Integer) As Profile

        'The extra step is to create an array of points along the profile, inject profile points 
        'On the line the exact location of control points along the line, add control points as well.
        Dim leveePolyline As Polyline = GetPolyline(fid)
        If Not leveePolyline.IsValid Then Return Nothing

        Dim controlPointObstructed As Boolean = False
        Dim endPointObstructed As Boolean = False

        Dim existingLeveeProfile As Profile = GetProfile(fid)
        Dim devtinLeveeProfile As New Profile

        ' Every station added below is recorded here, so a control point or guide point at an
        ' existing station never adds a second value.
        Dim allStationsInProfileHash As New HashSet(Of Double)

        If existingLeveeProfile IsNot Nothing Then
            Dim lineLength As Single = GetPolyline(fid).Length
            Dim diffInStation As Single = 0
            If existingLeveeProfile.Count > 0 Then
                ' Example: a stored profile starting at station 5 is shifted by -5, so its points
                ' at 5, 20 and 40 become 0, 15 and 35.
                If existingLeveeProfile(0).X <> 0 Then
                    diffInStation = -existingLeveeProfile(0).X
                End If
            End If

            For i As Integer = 0 To existingLeveeProfile.Count - 1
                Dim oldPt As Point2D = existingLeveeProfile(i)
                Dim newPt As New Point2D
                newPt.X = oldPt.X + diffInStation
                newPt.Y = oldPt.Y
                If newPt.X > GetPolyline(fid).Length Then
                    newPt.X = GetPolyline(fid).Length
                End If
                If Not allStationsInProfileHash.Contains(newPt.X) Then
                    devtinLeveeProfile.Add(newPt)
                    allStationsInProfileHash.Add(newPt.X)
                End If
            Next
        End If
        devtinLeveeProfile.SortByStation()

        Dim length As Double = leveePolyline.Length
        If Me.ControlPoints.Points.Count = 0 AndAlso devtinLeveeProfile.Count = 0 Then
            devtinLeveeProfile = GetDefaultProfile(fid)
        Else

            If devtinLeveeProfile.Count > 0 Then
                ' A stored point at station 0 or at the full length already fixes that end, so the
                ' end-filling steps below skip it.
                If devtinLeveeProfile(0).X = 0.0! Then
                    controlPointObstructed = True
                End If
                If devtinLeveeProfile(devtinLeveeProfile.Count - 1).X = length Then
                    endPointObstructed = True
                End If
            End If

            Dim elevAtStart As Single = 0.0!
            Dim minDistance As Double = Double.MaxValue
            Dim elevAtEnd As Single = 0.0!
            Dim maxDistance As Double = Double.MinValue
            Dim searchTol As Single = GetElevPtTolerance(fid)

            ' The search extent is padded by twice the tolerance; the exact distance test against
            ' the tolerance happens per point below.
            Dim plExt As Extent = GetPolyline(fid).ComputeExtent
            plExt = plExt.Extend(searchTol * 2)

            ' The control point extent and quadtree are refreshed before the spatial query so
            ' newly moved points are found.
            Me.ControlPoints.ComputeExtent()
            Me.ControlPoints.EnsureQuadtree(Me.ControlPoints.Extent)

            Dim ctrlPtsWithinFeatureExtent = Me.ControlPoints.SpatialQueryFIDs(plExt)
            For Each feat In ctrlPtsWithinFeatureExtent

                Dim controlPointPt As PointM = Me.ControlPoints(feat).PointM
                Dim elev As Single = Me.ControlPoints.GetElevation(feat)

                If Double.IsNaN(elev) Then Continue For

                Dim tolerance As Double = 0.0
                Dim ptOnLine As PointOnPolyline = leveePolyline.NearestPointOnPolyline(controlPointPt, tolerance)
                ' A control point exactly at the tolerance distance still counts, since the test
                ' is less than or equal.
                If tolerance <= searchTol Then
                    Dim distanceAlong As Double = leveePolyline.DistanceAlong(ptOnLine)
                    'Profiles can have points every microstation, but control points can obstruct between them, even if they
                    'Are very close Skip those:
                    If Not allStationsInProfileHash.Contains(distanceAlong) Then
                        devtinLeveeProfile.Add(distanceAlong, elev)
                        allStationsInProfileHash.Add(distanceAlong)
                        ' Tracks the lowest- and highest-station control points added, whose
                        ' elevations become the end values when the line ends are not otherwise
                        ' set.
                        If distanceAlong < minDistance Then
                            minDistance = distanceAlong
                            elevAtStart = elev
                        End If
                        If distanceAlong > maxDistance Then
                            maxDistance = distanceAlong
                            elevAtEnd = elev
                        End If
                    End If

                    ' A control point snapping exactly onto the first or last vertex fixes that
                    ' end even if its station was already present.
                    If ptOnLine.PointM.X = leveePolyline(0).X AndAlso ptOnLine.PointM.Y = leveePolyline(0).Y Then
                        controlPointObstructed = True
                    End If
                    If ptOnLine.PointM.X = leveePolyline(leveePolyline.Count - 1).X AndAlso ptOnLine.PointM.Y = leveePolyline(leveePolyline.Count - 1).Y Then
                        endPointObstructed = True
                    End If

                End If
            Next

            'If there is no starting control point and no stored profile, add a start point at the first control point elevation.
            If Not controlPointObstructed AndAlso Me.ControlPoints.FeatureCount > 0 Then
                If existingLeveeProfile Is Nothing OrElse existingLeveeProfile.Count = 0 Then
                    If Not allStationsInProfileHash.Contains(0) Then
                        ' If no control point was added, minDistance is still MaxValue and the
                        ' terrain elevation at the first vertex is used instead.
                        devtinLeveeProfile.Add(0, If(minDistance = Double.MaxValue, GetLayerValueAtPoint(leveePolyline(0), False), elevAtStart))
                        allStationsInProfileHash.Add(0)
                    End If
                End If
            End If

            If Not endPointObstructed AndAlso Me.ControlPoints.FeatureCount > 0 Then
                If existingLeveeProfile Is Nothing OrElse existingLeveeProfile.Count = 0 Then
                    Dim endTolerance As Double = 0.0
                    Dim endPoint As PointOnPolyline = leveePolyline.NearestPointOnPolyline(leveePolyline(leveePolyline.Count - 1), endTolerance)
                    Dim theDistance As Double = leveePolyline.DistanceAlong(endPoint)
                    If Not allStationsInProfileHash.Contains(theDistance) Then
                        devtinLeveeProfile.Add(theDistance, If(maxDistance = Double.MinValue, GetLayerValueAtPoint(leveePolyline(leveePolyline.Count - 1), False), elevAtEnd))
                        allStationsInProfileHash.Add(theDistance)

                    End If
                End If
            End If


            devtinLeveeProfile.SortByStation()

            Dim controlPointGuideProfile As New Profile
            ' Guide spacing is 100 in feet, divided by 3.281 when SharedData reports SI units.
            Dim intervalToAddGuideProfile As Double = 100.0 'in feet
            If SharedData.Units = SharedData.EnumUnits.SIUnits Then
                intervalToAddGuideProfile = intervalToAddGuideProfile / 3.281
            End If

            Dim chainedDistanceToTheBeginningOfSeg As Double = 0.0
            For SegmentIDX As Int32 = 0 To leveePolyline.SegmentCount - 1
                Dim seg As SegmentM = leveePolyline.Segment(SegmentIDX)
                If seg.Length > intervalToAddGuideProfile Then
                    ' One guide point per full interval from the segment start; a 250-long segment
                    ' with interval 100 gets points at +100 and +200, but not at its start or end.
                    For i As Int32 = 0 To CInt(Math.Floor(seg.Length / intervalToAddGuideProfile)) - 1
                        Dim currDistFromSegmentStart As Double = (i + 1) * intervalToAddGuideProfile
                        Dim controlDistance As Double = chainedDistanceToTheBeginningOfSeg + currDistFromSegmentStart
                        'interpolate into existing profile.
                        If Not allStationsInProfileHash.Contains(controlDistance) Then
                            ' Guide points are collected in a separate profile so each Query
                            ' interpolates only the control and stored points, not earlier guide
                            ' points.
                            controlPointGuideProfile.Add(controlDistance, devtinLeveeProfile.Query(CSng(controlDistance)))
                        End If
                    Next
                End If
                chainedDistanceToTheBeginningOfSeg += seg.Length
            Next
            devtinLeveeProfile.AddRange(controlPointGuideProfile)
        End If

        'need to sort again because we added more points to the devtin.leveeprofile
        devtinLeveeProfile.SortByStation()
        ' Example: length 500.3 with last station 480 appends a point at 500.3 carrying the
        ' elevation at 480.
        If Math.Abs(devtinLeveeProfile.LastStation - length) > 0.01 Then
            devtinLeveeProfile.Add(New Point2D(CSng(length), devtinLeveeProfile.Last.Y))
        End If
        Return devtinLeveeProfile

    End Function

    ''' <summary>
    ''' Two-point profile from the terrain at the first and last vertices, sampled without
    ''' obstructions so other modifications do not feed back into this one.
    ''' </summary>
    Public Function GetDefaultProfile(fid As Integer) As Profile
        Return New Profile From {New Point2D(0, GetLayerValueAtPoint(GetPolyline(fid)(0), False)),
            New Point2D(GetPolyline(fid).Length, GetLayerValueAtPoint(GetPolyline(fid)(GetPolyline(fid).Count - 1), False))}
    End Function

    ''' <summary>
    ''' Counts per vertex pair floor(length / 100) - 1 for pairs longer than 100, so a 250-long pair
    ''' gives 1 and a 100-long pair gives 0.
    ''' </summary>
    Public Function ApproximateNumInjectedPts(fid As Integer) As Integer
        Dim leveePolyline As Polyline = GetPolyline(fid)
        If Not leveePolyline.IsValid Then Return 0

        Dim numptsSeen As Int32 = 0
        For i As Int32 = 0 To leveePolyline.Count - 2
            Dim seg As SegmentM = New SegmentM(leveePolyline(i), leveePolyline(i + 1))

            If seg.Length > 100.0 Then
                numptsSeen += CInt(Math.Floor(seg.Length / 100.0)) - 1
            End If

        Next
        Return numptsSeen
    End Function

    ''' <summary>
    ''' Maps each line within its own elevation point tolerance of the given control point to the
    ''' nearest point on that line. Candidates come from the line spatial index, and the distance
    ''' test is strict. An index past the last control point, as can happen after a deletion,
    ''' returns an empty map.
    ''' </summary>
    Public Function GetElevationChangingPointOnAllPerimeters(crtlPtFID As Integer) As Dictionary(Of Integer, PointM) Implements IContainsControlPointsLayer.GetElevationChangingPointOnAllPerimeters
        Dim PolyLineFIDElevChangingPoint As New Dictionary(Of Integer, PointM)

        If crtlPtFID <= Me.ControlPoints.FeatureCount() - 1 Then

            Dim candidatePolyLines As List(Of Integer) = Me.EnsureSpatialIndex.GetElements(Me.ControlPoints(crtlPtFID), True)
            For i = 0 To candidatePolyLines.Count - 1
                Dim l = candidatePolyLines(i)
                Dim elevChangingPt As PointOnPolyline = Me.NearestPointOnPolyline(l, Me.ControlPoints(crtlPtFID).PointM)
                Dim distanceBetweenCtrlPtOnElevChangingPt As Double = elevChangingPt.PointM.DistanceTo(Me.ControlPoints(crtlPtFID).PointM)
                Dim searchTol As Single = Me.GetElevPtTolerance(l)
                If distanceBetweenCtrlPtOnElevChangingPt < searchTol Then
                    PolyLineFIDElevChangingPoint.Add(l, elevChangingPt.PointM)
                End If
            Next
        End If
        Return PolyLineFIDElevChangingPoint
    End Function

    ''' <summary>
    ''' Queries the terrain with a one-element array and returns its single elevation.
    ''' </summary>
    Public Function GetLayerValueAtPoint(pt As PointM, useObstructions As Boolean) As Single Implements IContainsControlPointsLayer.GetLayerValueAtPoint
        Dim tmparr(0) As PointM
        tmparr(0) = pt
        Return _associatedTerrainLayer.ComputePointElevations(tmparr, useObstructions)(0)
    End Function

    ''' <summary>
    ''' For each changed control point, the lines within tolerance of it are reported as modified so
    ''' their cached TINs are dropped and rebuilt. Each control point is reported separately, so a
    ''' line near several changed points is notified more than once.
    ''' </summary>
    Public Sub ControlPointsChanged(sender As Object, args As FeatureChangedEventArgs) Implements IContainsControlPointsLayer.ControlPointsChanged
        Using plCon As New PlotLayerConsolidator(SharedData.RasMapper)
            For Each fid In args.FeatureIndicesChanged
                Dim PolyLineFeatureElevChangingPoint = GetElevationChangingPointOnAllPerimeters(fid)
                Dim changedFids As New HashSet(Of Integer)(PolyLineFeatureElevChangingPoint.Keys)
                Me.ForceFeatureChange(New FeatureChangedEventArgs(changedFids, FeatureChangedType.FeatureModified), True)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Draws each supplied point with the highlight symbology; the dictionary keys are not used for
    ''' drawing.
    ''' </summary>
    Public Sub PlotCross(plot As Plot, g As IGraphics, points As Dictionary(Of Integer, PointM), sym As Symbology) Implements IContainsControlPointsLayer.PlotCross
        For Each value In points
            Dim crossPt As New Point(value.Value.X, value.Value.Y)
            crossPt.PlotHighlightedFeature(plot, g, sym)
        Next
    End Sub


#End Region

End Class
