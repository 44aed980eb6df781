' Base layer for structure outlet polylines stored in a geometry HDF file, each carrying a station
' and a width. It reads and writes its centerlines and managed columns under HDFGroupName, and
' removes that group when the layer is empty. LoadDefaultAttributeColumns attaches a polygon
' render modifier that draws each outlet at its width. EnsureConnectivity has the geometry's
' structures compute cell connectivity, then writes upstream and downstream cell ranges as
' compound datasets. Structure association calls delegate to StructureElementLayerExtensions
' against Geometry.Structures.
Imports OSGeo.OGR
Imports Utility.Progress

''' <summary>
''' Base class for structure obejcts that override the elevation and extents for a portion of a structure element.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class StructureOutletOverrideLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer
    Implements IPolylineStructureElementLayer
    Implements IProvideWidth
    Implements Structures.IStructurePolylineLayer

    ''' <summary>
    ''' Public because the polygon modifier is given this column as a dependency, so width edits
    ''' redraw the outlet.
    ''' </summary>
    Public Const sWidth As String = "Widths"
    Private Const sStation As String = "Station"
    Private Const sStructID As String = "Struct ID"

    ''' <summary>
    ''' Built in LoadDefaultAttributeColumns rather than in the constructor.
    ''' </summary>
    Private _polygonRenderModifier As RenderPolylineAsPolygonModifier(Of StructureOutletOverrideLayer)

    Public MustOverride ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    Public Overrides ReadOnly Property UsesBrush As Boolean = True

    Sub New(geom As RASGeometry, name As String)
        MyBase.New(name, geom.SourceFilename)
        _Geometry = geom
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()

        MyBase.LoadDefaultAttributeColumns()
        Me.InitializeCommonColumns()
        AddManagedAttributeColumn(sStation, sStation, GetType(Single), Nothing, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sWidth, "Width", GetType(Single), Nothing, DataColumnViewState.FreeRange)

        ' The modifier constructor adds its two cache columns to this layer. True also makes
        ' feature modifications invalidate the cached polygons.
        _polygonRenderModifier = New RenderPolylineAsPolygonModifier(Of StructureOutletOverrideLayer)(Me, {sWidth}, True)
        ' Registered under the same name as the plot option added in GetStaticPlotOptions, and run
        ' before the normal render.
        SetRenderOverride("Plot as Polygon", _polygonRenderModifier, FeatureLayer.RenderOverrideType.BeforeNormalRender)
    End Sub

    Protected Overridable Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader)

        ' Nothing is read unless the group and both the Centerline Info and Attributes datasets
        ' exist; otherwise the feature table is left as it is.
        If hr.ExistsAsGroup(HDFGroupName) AndAlso hr.ExistsAsDataset(HDFGroupName & "/Centerline Info") AndAlso
                hr.ExistsAsDataset(HDFGroupName & "/Attributes") Then
            HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Centerline", False, False)
            ReadManagedColumns(hr, HDFGroupName & "/Attributes")
        End If

    End Sub

    Private Sub IGeometryLayer_HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        HDFLoadFeatureTable(hr)
    End Sub

    Protected Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer)
        ' An empty layer deletes its group, so features removed earlier do not remain in the file.
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
            Exit Sub
        End If
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePolylineFeatures(Me, hw, HDFGroupName & "/Centerline")
        WriteManagedColumns(hw, HDFGroupName & "/Attributes")
    End Sub
    Private Sub IGeometryLayer_HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        HDFSaveFeatureTable(hw)
    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim rv = MyBase.GetStaticPlotOptions
        rv.Add(New PlotOption("Plot as Polygon", "", False))

        Return rv
    End Function

    Public Function GetWidth(fid As Integer) As Single
        ' Returns NaN when no width is set. The polygon modifier treats NaN as no polygon and
        ' draws the line instead.
        Return FeatureTable.GetSingle(fid, sWidth, Single.NaN)
    End Function
    Private Function GetWidth1(fid As Integer) As Single Implements IProvideWidth.GetWidth
        Return GetWidth(fid)
    End Function
    ''' <summary>
    ''' A single implementation serves the GetWidth members of both structure interfaces.
    ''' </summary>
    Private Function GetWidth2(fid As Integer) As Single Implements IPolylineStructureElementLayer.GetWidth, Structures.IStructurePolylineLayer.GetWidth
        Return GetWidth(fid)
    End Function

#Region "Connectivity"

    Public Function EnsureConnectivity(Optional prog As ProgressReporter = Nothing) As Boolean

        If prog Is Nothing Then prog = ProgressReporter.None

        ' Opens the layer's own source file for writing; the writer is disposed once the overload
        ' returns.
        Using hw As New H5Assist.H5Writer(SourceFilename, True, False)
            Return EnsureConnectivity(hw, prog)
        End Using

    End Function

    Public Function EnsureConnectivity(hw As H5Assist.H5Writer, Optional prog As ProgressReporter = Nothing) As Boolean

        If prog Is Nothing Then prog = ProgressReporter.None

        Using firt As New FeatureTableReloadSuppressor(Me)
            ' If the computation fails, it returns False before either dataset is written; the
            ' suppressor is still disposed by the Using block.
            If Not Geometry.Structures.ComputeSetConnectivity(Me, prog) Then Return False

            WriteCellsConnectivity(hw, HDFGroupName & "/Upstream Cells", Function(fID As Integer) As List(Of MeshFV2D.ProfileCellRange)
                                                                             Return Me.GetUSCellList(fID)
                                                                         End Function)

            WriteCellsConnectivity(hw, HDFGroupName & "/Downstream Cells", Function(fID As Integer) As List(Of MeshFV2D.ProfileCellRange)
                                                                               Return Me.GetDSCellList(fID)
                                                                           End Function)
        End Using

        Return True

    End Function

    Private Sub WriteCellsConnectivity(hw As H5Assist.H5Writer, datasetname As String, getCellList As Func(Of Integer, List(Of MeshFV2D.ProfileCellRange)))

        Const sCellIndex As String = "Cell Index"
        Const sStationStart As String = "Station Start"
        Const sStationEnd As String = "Station End"
        Const sOutletID As String = "Outlet ID"

        ' The first pass only counts ranges to size the arrays, so getCellList is called twice per
        ' feature and must give the same list both times. Example: features with 2, Nothing and 1
        ' ranges give nTot 3.
        Dim nTot As Integer = 0
        For i = 0 To FeatureCount - 1
            Dim lst = getCellList(i)
            If lst IsNot Nothing Then nTot += lst.Count
        Next

        ' With no ranges at all, any existing dataset is deleted, so connectivity from earlier
        ' runs does not remain.
        If nTot = 0 Then
            If hw.ExistsAsDataset(datasetname) Then
                hw.Delete(datasetname)
            End If
            Exit Sub
        End If

        Dim structID(nTot - 1) As Integer
        Dim outletID(nTot - 1) As Integer
        Dim cellIndex(nTot - 1) As Integer
        Dim stationStart(nTot - 1) As Single
        Dim stationEnd(nTot - 1) As Single
        Dim index As Integer = 0
        For i = 0 To FeatureCount - 1
            ' Each row records the outlet's structure index and uses the feature index as the
            ' outlet ID. In the example above, the outlet IDs are 0, 0 and 2.
            Dim structIndex = Me.GetStructureIndex(i)
            Dim lst = getCellList(i)
            If lst Is Nothing Then Continue For
            For Each seg In lst
                structID(index) = structIndex
                outletID(index) = i
                cellIndex(index) = seg.Cell
                stationStart(index) = seg.StationStart
                stationEnd(index) = seg.StationEnd
                index += 1
            Next
        Next

        ' Field order sets the column indices 0 to 4 that WriteColumn uses below.
        Dim t As New H5Assist.Identifiers.CompoundTypeDefinition
        t.AddField(Of Integer)(sStructID)
        t.AddField(Of Integer)(sOutletID)
        t.AddField(Of Integer)(sCellIndex)
        t.AddField(Of Single)(sStationStart)
        t.AddField(Of Single)(sStationEnd)

        hw.Create1DCompoundDataset(datasetname, nTot, t)
        Using hcw As New H5Assist.Identifiers.CompoundWriter(hw, datasetname, nTot)
            hcw.WriteColumn(0, structID)
            hcw.WriteColumn(1, outletID)
            hcw.WriteColumn(2, cellIndex)
            hcw.WriteColumn(3, stationStart)
            hcw.WriteColumn(4, stationEnd)

        End Using

    End Sub
#End Region


#Region " Structure Association "
    ''' <summary>
    ''' The structure is found through the River, Reach, RS and Connection columns. Returns -1 when
    ''' no structure in the geometry matches.
    ''' </summary>
    Public Function TryGetStructureIndex(fid As Integer) As Integer Implements Structures.IStructureElementLayer.TryGetStructureIndex
        Return Structures.StructureElementLayerExtensions.FindStructureIndex(Me, Geometry.Structures, fid)
    End Function

    Public Function GetAssociatedStructureLayer() As IStructureLayer Implements Structures.IStructureElementLayer.GetAssociatedStructureLayer
        Return Geometry.Structures
    End Function

    ''' <summary>
    ''' Ties the outlet to the structure at structIdx (-1 clears it).
    ''' </summary>
    Public Sub SetStructure(fid As Integer, structIdx As Integer)
        Structures.StructureElementLayerExtensions.SetStructureByIndex(Me, fid, structIdx)
    End Sub

    Public Function AddNewElement(parentIndex As Integer, Optional elementName As String = "") As Integer Implements Structures.IStructurePolylineLayer.AddNewElement
        Return Structures.StructureElementLayerExtensions.AddNewElementByIndex(Me, parentIndex, elementName)
    End Function

    ''' <summary>
    ''' Outlet lines are drawn by the user, so their ends are always used for connectivity.
    ''' </summary>
    Public Function ShouldProcessGeospatialHwTwConnectivity(fID As Integer) As Boolean Implements Structures.IStructurePolylineLayer.ShouldProcessGeospatialHwTwConnectivity
        Return True
    End Function
#End Region

End Class
