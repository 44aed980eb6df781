' Maintains the storage-area polygon layer. Each feature holds a name, compute attributes and a
' volume-elevation curve object, which is either an in-memory table or a terrain query. Loading
' reads polygons, then attributes (or the older Names dataset), then curves matched to features by
' index, and marks every loaded area as not tracking terrain. Saving writes the same three parts,
' or deletes the group when the layer is empty. New features get a unique default name, a
' terrain-tracking curve and auto update. Right-click offers result hydrographs and an
' elevation-volume plot.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports RasMapperLib.Oxy
Imports H5Reader = H5Assist.H5Reader
Imports H5Writer = H5Assist.H5Writer

Public Class RASStorageArea
    Inherits PolygonFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' Subgroups used under this group are "Polygon", "Attributes" (or "Names" in the older layout)
    ''' and "Volume Elevation".
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/Storage Areas"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property
    Public Const sAverageArea As String = "Average Area"
    Public Const sVolumeElevation As String = "Volume Elevation"
    Public Const sMode As String = "Mode"
    Public Const sMinElev As String = "Minimum Elevation"
    Public Const sVolElevCount As String = "Volume Elevation Count"

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    Public Overrides Property SimpleFeatureTypeName As String = "Storage Area"
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Storage Areas"
        End Get
    End Property

    Public Sub New(ByVal geometry As RASGeometry)
        MyBase.New("Storage Areas", geometry.SourceFilename)
        Me.Geometry = geometry
    End Sub

    ''' <summary>
    ''' The Volume Elevation column stores the curve object itself rather than numbers. Volume
    ''' Elevation Count is derived from that object whenever it is written. Auto Update and the
    ''' default-name flag are invisible bookkeeping columns.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()

        MyBase.LoadDefaultAttributeColumns()

        Me.AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange)

        Dim att As New DataColumnGroup("Compute Information", True)

        Me.AddManagedAttributeColumn(sMode, sMode, GetType(String), att, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sAverageArea, "Avg Area", GetType(Single), att, DataColumnViewState.FreeRange)

        Me.AddManagedAttributeColumn(sMinElev, "Min Elev", GetType(Single), att, DataColumnViewState.FreeRange)
        Me.AddAttributeColumn(sVolumeElevation, GetType(IVolumeElevationInfo), att, DataColumnViewState.GrayedOut)

        ' Evaluated per feature id: a feature with no curve object yields 0, otherwise the number
        ' of curve points.
        Me.AddManagedWriteOnlyAttributeColumn(Of Integer)(sVolElevCount,
                                                          Function(fid As Integer)
                                                              Dim info As Point2DCollection = Me.GetVolumeElevationCurve(fid)
                                                              If info Is Nothing Then
                                                                  Return 0
                                                              Else
                                                                  Return info.Count
                                                              End If
                                                          End Function)


        Me.AddAttributeColumn("Track Terrain", GetType(Boolean), Nothing, DataColumnViewState.FreeRange)
        Me.AddAttributeColumn("Auto Update", GetType(Boolean), Nothing, DataColumnViewState.Invisible)
        Me.AddAttributeColumn(sIsDefaultName, GetType(Boolean), Nothing, DataColumnViewState.Invisible)

    End Sub


    ''' <summary>
    ''' When the group is absent nothing is read and the layer is left as it was.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

        If hr.ExistsAsGroup(HDFGroupName) Then

            HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polygon", False, False)
            EnsurePositivePolygonOrientations()


            ' A present Attributes dataset carries all managed columns. Without it only the names
            ' are read from the older Names dataset.
            Dim h As String = HDFGroupName & "/Attributes"
            If hr.ExistsAsDataset(h) Then
                ReadManagedColumns(hr, h)
            Else
                HDFLoadFeatureTable_503(hr)
            End If


            ' Curve i is assigned to feature i, so curves must be stored in the same order as the
            ' polygons. VolumeElevationCurves writes them that way.
            Dim ve As List(Of List(Of Point2D)) = HDF5Storage.ReadPointCollection(hr, HDFGroupName & "/Volume Elevation")
            For i As Integer = 0 To ve.Count - 1
                Me.SetVolumeElevationCurve(i, ve(i))
            Next

            ' Every loaded feature is marked as not tracking terrain, including any whose curve
            ' was originally cut from terrain, because the stored curves load as fixed tables.
            For i As Integer = 0 To Me.FeatureCount - 1
                Me.SetTrackTerrain(i, False)
            Next

        End If

    End Sub


    Private Sub HDFLoadFeatureTable_503(ByVal hr As H5Reader)
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName & "/Names", "Name", Nothing) '- 503 version
    End Sub

    ''' <summary>
    ''' With no features the whole group is deleted, so no stale polygons or curves stay in the
    ''' file.
    ''' </summary>
    Protected Sub HDFSaveFeatureTable(ByVal hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

        If FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
            Return
        End If

        hw.CreateGroup(HDFGroupName)


        HDF5Storage.WritePolygonFeatures(Me, hw, HDFGroupName & "/Polygon")

        WriteManagedColumns(hw, HDFGroupName & "/Attributes")

        HDF5Storage.WritePointCollection(hw, HDFGroupName & "/Volume Elevation", VolumeElevationCurves)

    End Sub


    ''' <summary>
    ''' Time-series entries appear only for results of unsteady runs. The elevation-volume entry is
    ''' always added.
    ''' </summary>
    Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)

        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        If Geometry.IsResultFile AndAlso Geometry.Results.UnsteadyHydraulics Then
            Dim StageHydroMenu As New ToolStripMenuItem("Time Series", My.Resources.PlotHydrograph_16)
            StageHydroMenu.DropDownItems.Add("Stage", Nothing, _
               Sub(ob, ev) PlotStageHydrograph(fid))
            StageHydroMenu.DropDownItems.Add("Flow", Nothing, _
               Sub(ob, ev) PlotFlowHydrograph(fid))
            cms.Items.Add(StageHydroMenu)


        End If

        cms.Items.Add("  Plot Elevation-Volume Curve", My.Resources.PlotCurve_16, _
            Sub(ob, ev) PlotVolElevCurve(fid))
    End Sub


    Public Sub PlotStageHydrograph(sa As Integer)
        PlotStageHydrograph(New List(Of Integer)({sa}))
    End Sub

    ''' <summary>
    ''' Reads the stage dataset of the unsteady output for each listed storage-area index.
    ''' </summary>
    Public Sub PlotStageHydrograph(sa As List(Of Integer))
        PlotHydrograph(sa, _
                       "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Water Surface", _
                       "Storage-Area Stage", _
                       "Stage", _
                       SharedData.LengthUnits)
    End Sub

    Public Sub PlotFlowHydrograph(sa As Integer)
        PlotFlowHydrograph(New List(Of Integer)({sa}))
    End Sub

    Public Sub PlotFlowHydrograph(sa As List(Of Integer))
        PlotHydrograph(sa, _
                       "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Flow", _
                       "Storage-Area Flow", _
                       "Flow", _
                       SharedData.FlowUnits)
    End Sub

    ''' <summary>
    ''' One series is built per storage-area index, labelled "SA " plus the feature name, and every
    ''' series shares the results' profile times. A single series is drawn in blue; several use the
    ''' plot's default colours.
    ''' </summary>
    Private Sub PlotHydrograph(sa As List(Of Integer), datasetName As String, plotTitle As String, yAxisTitle As String, yAxisUnits As String)

        Dim res As RASResults
        res = Me.Geometry.Results
        ' Post-processing is ensured before any time series is read from the results.
        res.GetPostProcessor.EnsurePostProcessPopup()

        Dim values As Single() = Nothing
        Dim plt As New PlotTimeSeries(plotTitle, SharedData.RasMapper)

        Dim profileSeries As New List(Of Single())
        Dim timeStamps As New List(Of IList(Of DateTime))
        Dim names As New List(Of String)
        For Each saIndex As Integer In sa
            values = Nothing
            res.ReadUnsteadyTimeSeries(datasetName, saIndex, values)
            profileSeries.Add(values)

            names.Add("SA " + Me.GetFeatureName(saIndex))
            timeStamps.Add(res.ProfileDateTimes)
        Next

        If sa.Count = 1 Then
            plt.SetMultiTimeSeries(names, yAxisTitle, yAxisUnits, timeStamps, profileSeries, {OxyPlot.OxyColors.Blue}.ToList)
        Else
            plt.SetMultiTimeSeries(names, yAxisTitle, yAxisUnits, timeStamps, profileSeries)
        End If

        plt.Show()


    End Sub

    ''' <summary>
    ''' Stops with a message when the polygon is malformed or no curve exists. A terrain-tracked
    ''' curve is drawn alone in green. A user curve is drawn in green beside a curve freshly cut
    ''' from the associated terrain, in brown, for comparison.
    ''' </summary>
    Private Sub PlotVolElevCurve(saId As Integer)

        If RasMapperLib.Polygon.IsValidPolygon(Me.Polygon(saId)) = False Then
            MessageBox.Show("Malformed polygon for " & Me.GetFeatureName(saId).InSingleQuotes)
            Return
        End If

        Dim veCurve As Point2DCollection = Me.GetVolumeElevationCurve(saId)

        If veCurve.IsNullOrEmpty Then
            MessageBox.Show("No Elev-Vol curve was found for " & Me.GetFeatureName(saId).InSingleQuotes)
            Return
        End If

        Dim plt As New PlotTimeSeries("Elevation-Volume Curve", SharedData.RasMapper)

        If IsVolumeElevationCurveFromTerrain(saId) Then

            plt.SetProfileSeries(Me.GetFeatureName(saId).InSingleQuotes, _
                            "Volume", SharedData.ShortVolumeUnits, "Elevation", SharedData.LengthUnits, _
                                veCurve, OxyPlot.OxyColors.Green)
        Else

            Dim veTerrain As Point2DCollection = (New TerrainQueryVolumeElevationInfo(Me.Polygon(saId), Me.GetAssociatedTerrainLayer, 0.01)).GetTable

            plt.SetMultiProfileSeries({Me.GetFeatureName(saId).InSingleQuotes + " (User Values)",
                                        Me.GetFeatureName(saId).InSingleQuotes + " (Cut from Terrain)"}.ToList,
                            "Volume", SharedData.ShortVolumeUnits, "Elevation", SharedData.LengthUnits,
                                {veCurve, veTerrain}.ToList,
                                    {OxyPlot.OxyColors.Green, OxyPlot.OxyColors.Brown}.ToList)
        End If

        plt.Show()

    End Sub

    ''' <summary>
    ''' Only additions trigger setup. Other change types pass through to the base handling alone.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        For Each fid As Integer In args.FeatureIndicesChanged
            If args.ChangeType = FeatureChangedType.FeatureAdded Then
                Me.SetupNewStorageArea(fid)
            ElseIf args.ChangeType = FeatureChangedType.FeatureDeleted Then

            End If
        Next

    End Sub

    ''' <summary>
    ''' SetFeatureName clears the default-name flag, so the flag is set only after the unique name
    ''' is assigned.
    ''' </summary>
    Private Sub SetupNewStorageArea(saID As Integer)
        Me.SetUniqueFeatureName(saID)

        Me.SetIsDefaultName(saID, True)

        Me.SetVolumeElevationCurveTrackTerrain(saID)

        Me.SetAutoUpdate(saID, True)

    End Sub

    Public Function GetIsDefaultName(fid As Integer) As Boolean
        Return (Me.FeatureTable.GetBoolean(fid, sIsDefaultName) = True)
    End Function
    Public Sub SetIsDefaultName(fid As Integer, value As Boolean)
        Me.FeatureRow(fid)(sIsDefaultName) = value
    End Sub

    ''' <summary>
    ''' Any explicit rename marks the name as no longer default.
    ''' </summary>
    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        Me.FeatureRow(fid)("Name") = newName
        Me.SetIsDefaultName(fid, False)
    End Sub

    ''' <summary>
    ''' A plain point list is wrapped as a fixed in-memory curve, so that feature does not follow
    ''' terrain changes.
    ''' </summary>
    Public Sub SetVolumeElevationCurve(saId As Integer, volElevCurve As IList(Of Point2D))
        Me.FeatureRow(saId)(sVolumeElevation) = New InMemoryVolumeElevationInfo(volElevCurve)
    End Sub

    ''' <summary>
    ''' Stores a terrain query over the polygon with a 0.01 step and sets Track Terrain, the
    ''' opposite of what loading from HDF does.
    ''' </summary>
    Public Sub SetVolumeElevationCurveTrackTerrain(saId As Integer)
        Me.SetVolumeElevationCurve(saId, New TerrainQueryVolumeElevationInfo(Me.Polygon(saId), Me.Geometry.Terrain, 0.01))
        Me.SetTrackTerrain(saId, True)
    End Sub

    Public Sub SetVolumeElevationCurve(saId As Integer, curveInfo As IVolumeElevationInfo)
        Me.FeatureRow(saId)(sVolumeElevation) = curveInfo
    End Sub

    ''' <summary>
    ''' Returns the table produced by the stored curve object. It returns Nothing when the cell
    ''' holds no IVolumeElevationInfo, for example a freshly created row.
    ''' </summary>
    Public Function GetVolumeElevationCurve(saId As Integer) As Point2DCollection
        Dim veInfo As IVolumeElevationInfo
        veInfo = TryCast(Me.FeatureRow(saId)(sVolumeElevation), IVolumeElevationInfo)
        If veInfo IsNot Nothing Then
            Return veInfo.GetTable
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' True only when the stored object is a terrain query. In-memory curves and empty cells give
    ''' False.
    ''' </summary>
    Public Function IsVolumeElevationCurveFromTerrain(saId As Integer) As Boolean

        Dim veInfo As IVolumeElevationInfo = _
                TryCast(Me.FeatureRow(saId)(sVolumeElevation), IVolumeElevationInfo)

        If veInfo Is Nothing Then
            Return False
        End If

        Dim terrainQueryInfo As TerrainQueryVolumeElevationInfo = TryCast(veInfo, TerrainQueryVolumeElevationInfo)

        If terrainQueryInfo Is Nothing Then
            Return False
        Else
            Return True
        End If

    End Function

    Private Sub SetTrackTerrain(fid As Integer, value As Boolean)
        Me.FeatureRow(fid).Item("Track Terrain") = value
    End Sub

    Private Function GetTrackTerrain(fid As Integer) As Boolean
        Return Me.FeatureTable.GetBoolean(fid, "Track Terrain")
    End Function

    Private Sub SetAutoUpdate(fid As Integer, value As Boolean)
        Me.FeatureRow(fid).Item("Auto Update") = value
    End Sub

    Public Function GetAutoUpdate(fid As Integer) As Boolean
        Return Me.FeatureTable.GetBoolean(fid, "Auto Update")
    End Function

    ''' <summary>
    ''' The first curve point's Y is returned. A missing or empty curve gives Single.MinValue, for
    ''' example when no curve was loaded for the feature.
    ''' </summary>
    Public Function MinElevation(saID As Integer) As Single
        Dim veCurve As Point2DCollection = Me.GetVolumeElevationCurve(saID)
        If (veCurve Is Nothing) OrElse (veCurve.Count = 0) Then
            Return Single.MinValue
        Else
            Return veCurve.First.Y
        End If
    End Function

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor

        Return New EditLayers.StorageAreaEditor(Me)

    End Function

    ''' <summary>
    ''' Yields one entry per feature in index order, including Nothing for features without a curve,
    ''' so positions line up with the loading loop.
    ''' </summary>
    Public Iterator Function VolumeElevationCurves() As IEnumerable(Of Point2DCollection)
        For i As Integer = 0 To Me.FeatureCount - 1
            Yield Me.GetVolumeElevationCurve(i)
        Next
    End Function
End Class
