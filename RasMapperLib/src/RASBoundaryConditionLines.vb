' Manages boundary condition lines as a polyline feature layer bound to one geometry. It loads and
' saves their shapes and attributes under one HDF5 group, checks each line against the 2D flow
' area or storage area it names, and derives the mesh elements the line connects to.
' ComputeSetMeshConnectionElements stores those elements in hidden table columns: cell ranges for
' internal lines, perimeter face ranges plus a perimeter polyline for external lines, and a
' perimeter subsection for storage areas. ComputeConnectivity validates every line first and only
' then writes the lists to compound datasets and rebuilds the attribute dataset with a Length
' column. PlotLayer reads the same hidden columns and recomputes them lazily whenever
' _computedConnectivity has been cleared by a feature change or a table reload.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Mesh
Imports RasMapperLib.MeshFV2D
Imports RasMapperLib.Oxy

Public Class RASBoundaryConditionLines
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' Parent group for the Polyline, Attributes and both connectivity datasets; saving an empty
    ''' layer deletes the whole group.
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/Boundary Condition Lines"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property
    ''' <summary>
    ''' One row per cell range of an internal line; "BC Line ID" holds the feature index, so rows
    ''' only map back correctly while the feature order is unchanged.
    ''' </summary>
    Public Const HDFCellListDataset As String = "Geometry/Boundary Condition Lines/Internal Cells"
    ''' <summary>
    ''' One row per perimeter face range of an external line, keyed by feature index in the same way
    ''' as the cell dataset.
    ''' </summary>
    Public Const HDFFaceListDataset As String = "Geometry/Boundary Condition Lines/External Faces"

    Public Overrides Property SimpleFeatureTypeName As String = "BC Line"

    ''' <summary>
    ''' Compared case-insensitively against "internal" and "external"; any other value, including
    ''' empty, fails validation in ComputeConnectivity.
    ''' </summary>
    Public Const sConnectionType As String = "Connection Type" ' Internal or External
    Public Const sCellList As String = "Cells Crossed"
    Public Const sFaceList As String = "Faces Crossed"
    ''' <summary>
    ''' For external lines, the stretch of mesh perimeter the line covers; for storage-area lines,
    ''' the cut section of the storage area outline. Used for drawing and for the Length attribute.
    ''' </summary>
    Public Const sMeshPerimPolyline As String = "Mesh Perimeter Polyline"

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Boundary Condition Lines"
        End Get
    End Property

    Public Sub New(ByVal geometry As RASGeometry)
        ' The layer's source file is the geometry's file, so saving and the connectivity writes in
        ' ComputeConnectivity target the same HDF5 file.
        MyBase.New("Boundary Condition Lines",
                   geometry.SourceFilename)
        _Geometry = geometry
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()

        MyBase.LoadDefaultAttributeColumns()
        ' The three managed columns are the ones WriteManagedColumns and ReadManagedColumns move
        ' to and from the Attributes dataset.
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn("SA/2D Area", "SA-2D", GetType(String), Nothing, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sConnectionType, XMLTypeAttr, GetType(String), Nothing, DataColumnViewState.FreeRange)
        ' The hidden columns below hold connectivity derived at run time; the cell and face lists
        ' are refilled from their own datasets on load, and the perimeter polyline only by
        ' recomputation.
        AddAttributeColumn(sCellList, GetType(List(Of ProfileCellRange)), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn(sFaceList, GetType(List(Of ProfileFaceRange)), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn(sMeshPerimPolyline, GetType(Polyline), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn(sIsDefaultName, GetType(Boolean), Nothing, DataColumnViewState.Invisible)

    End Sub

    ''' <summary>
    ''' Order matters: polylines are read first so the rows exist, then managed attributes, then
    ''' connectivity, which sets lists into rows by feature index. Connectivity is read only when
    ''' the Attributes dataset exists.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

        If (hr.ExistsAsGroup(HDFGroupName)) Then

            HDF5Storage.ReadPolyFeatures(Me, hr, "Geometry/Boundary Condition Lines/Polyline", False, False)

            ' load attributes
            Dim attributesDS As String = "Geometry/Boundary Condition Lines/Attributes"
            If (hr.ExistsAsDataset(attributesDS)) Then

                ReadManagedColumns(hr, attributesDS)

                'FEAT: Populate Non-Geometric Data in Feature Table
                ' load connectivity metadata from HDF
                HDFLoadConnectivityMetadata(hr)

            End If

        End If

    End Sub

    Protected Sub HDFSaveFeatureTable(ByVal hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

        ' Both connectivity datasets are removed on every save, so the file carries no
        ' connectivity until ComputeConnectivity writes it again.
        hw.Delete(HDFCellListDataset)
        hw.Delete(HDFFaceListDataset)

        ' With no features the group itself is deleted and nothing else is written.
        If (FeatureCount() = 0) Then
            hw.Delete(HDFGroupName)
            Return
        End If
        hw.CreateGroup(HDFGroupName)

        ' save the polylines
        HDF5Storage.WritePolylineFeatures(Me, hw, "Geometry/Boundary Condition Lines/Polyline")

        'FEAT: Write Non-Geometric Data to HDF5 
        WriteManagedColumns(hw, "Geometry/Boundary Condition Lines/Attributes")

    End Sub

    ''' <summary>
    ''' Each dataset is a compound table read as parallel field arrays, one per named field. Rows
    ''' are grouped by BC Line ID into one list per feature, keeping file order, and stored in the
    ''' hidden column. Any exception, such as a field name that is not present or a field of another
    ''' type, stops the rest of this load silently, and lists already set stay in place.
    ''' </summary>
    Private Sub HDFLoadConnectivityMetadata(ByVal hr As H5Assist.H5Reader)

        'FEAT: Populate Non-Geometric Data in Feature Table
        Try
            If (hr.ExistsAsDataset(HDFCellListDataset)) Then
                Dim fields = hr.ReadCompoundElements(HDFCellListDataset)
                Dim allBCCells As New Dictionary(Of Integer, List(Of ProfileCellRange))
                Dim kvp = fields.First
                ' The row count comes from whichever field is first; every field array is indexed
                ' up to this count.
                Dim length As Integer = kvp.Value.Length

                kvp = fields.First(Function(kvp_ As KeyValuePair(Of H5Assist.Identifiers.CompoundFieldDefinition, Array))
                                       Return kvp_.Key.Name = "BC Line ID"
                                   End Function)
                ' The DirectCast only succeeds when the stored field types match those written by
                ' WriteCellsConnectivity (Integer IDs and indices, Single stations).
                Dim BCLineIDs = DirectCast(kvp.Value, Integer())

                kvp = fields.First(Function(kvp_ As KeyValuePair(Of H5Assist.Identifiers.CompoundFieldDefinition, Array))
                                       Return kvp_.Key.Name = "Cell Index"
                                   End Function)
                Dim cellIDs = DirectCast(kvp.Value, Integer())

                kvp = fields.First(Function(kvp_ As KeyValuePair(Of H5Assist.Identifiers.CompoundFieldDefinition, Array))
                                       Return kvp_.Key.Name = "Station Start"
                                   End Function)
                Dim cellStart = DirectCast(kvp.Value, Single())

                kvp = fields.First(Function(kvp_ As KeyValuePair(Of H5Assist.Identifiers.CompoundFieldDefinition, Array))
                                       Return kvp_.Key.Name = "Station End"
                                   End Function)
                Dim cellEnd = DirectCast(kvp.Value, Single())

                For i As Integer = 0 To length - 1
                    Dim bcID As Integer = BCLineIDs(i)
                    Dim cellID As Integer = cellIDs(i)
                    Dim strt As Single = cellStart(i)
                    Dim nd As Single = cellEnd(i)

                    ' Example: rows with IDs 0, 0, 2 give feature 0 two ranges and feature 2 one
                    ' range, while feature 1 keeps whatever its column already held.
                    Dim rngs As List(Of ProfileCellRange) = Nothing
                    If Not allBCCells.TryGetValue(bcID, rngs) Then
                        rngs = New List(Of ProfileCellRange)
                        allBCCells(bcID) = rngs
                    End If
                    rngs.Add(New ProfileCellRange(cellID, strt, nd))
                Next

                ' Keys are feature indices, so a key beyond the current row count makes
                ' SetCellList fail and ends the load through the outer Catch.
                For Each pair In allBCCells
                    SetCellList(pair.Key, pair.Value)
                Next

            End If

            If (hr.ExistsAsDataset(HDFFaceListDataset)) Then
                Dim fields = hr.ReadCompoundElements(HDFFaceListDataset)
                Dim allBCFaces As New Dictionary(Of Integer, List(Of ProfileFaceRange))
                Dim kvp = fields.First
                Dim length As Integer = kvp.Value.Length

                kvp = fields.First(Function(kvp_ As KeyValuePair(Of H5Assist.Identifiers.CompoundFieldDefinition, Array))
                                       Return kvp_.Key.Name = "BC Line ID"
                                   End Function)
                Dim BCLineIDs = DirectCast(kvp.Value, Integer())

                kvp = fields.First(Function(kvp_ As KeyValuePair(Of H5Assist.Identifiers.CompoundFieldDefinition, Array))
                                       Return kvp_.Key.Name = "Face Index"
                                   End Function)
                Dim faceIDs = DirectCast(kvp.Value, Integer())

                kvp = fields.First(Function(kvp_ As KeyValuePair(Of H5Assist.Identifiers.CompoundFieldDefinition, Array))
                                       Return kvp_.Key.Name = "FP Start Index"
                                   End Function)
                ' The FP start and end indices are carried into ProfileFaceRange unchanged; only
                ' the writer and this reader need to agree on them.
                Dim fpStart = DirectCast(kvp.Value, Integer())

                kvp = fields.First(Function(kvp_ As KeyValuePair(Of H5Assist.Identifiers.CompoundFieldDefinition, Array))
                                       Return kvp_.Key.Name = "FP End Index"
                                   End Function)
                Dim fpEnd = DirectCast(kvp.Value, Integer())

                kvp = fields.First(Function(kvp_ As KeyValuePair(Of H5Assist.Identifiers.CompoundFieldDefinition, Array))
                                       Return kvp_.Key.Name = "Station Start"
                                   End Function)
                Dim faceStart = DirectCast(kvp.Value, Single())

                kvp = fields.First(Function(kvp_ As KeyValuePair(Of H5Assist.Identifiers.CompoundFieldDefinition, Array))
                                       Return kvp_.Key.Name = "Station End"
                                   End Function)
                Dim faceEnd = DirectCast(kvp.Value, Single())

                ' Same grouping as for cells: each row adds one face range to the list of its BC
                ' line, in file order.
                For i As Integer = 0 To length - 1
                    Dim bcID As Integer = BCLineIDs(i)
                    Dim faceID As Integer = faceIDs(i)
                    Dim fpStrt As Integer = fpStart(i)
                    Dim fpEd As Integer = fpEnd(i)
                    Dim StArt As Single = faceStart(i)
                    Dim Nd As Single = faceEnd(i)

                    Dim rngs As List(Of ProfileFaceRange) = Nothing
                    If Not allBCFaces.TryGetValue(bcID, rngs) Then
                        rngs = New List(Of ProfileFaceRange)
                        allBCFaces(bcID) = rngs
                    End If
                    rngs.Add(New ProfileFaceRange(faceID,
                                                  fpStrt, fpEd,
                                                  StArt, Nd))

                Next

                For Each pair In allBCFaces
                    SetFaceList(pair.Key, pair.Value)
                Next

            End If
        Catch e As Exception
        End Try

    End Sub

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        ' Recomputing connectivity writes into the geometry file, so the menu item is only offered
        ' when the geometry is not a result file.
        If Not Geometry.IsResultFile Then

            ContextMenuStrip.Items.Add(New ToolStripSeparator())

            If Not Geometry.IsResultFile Then

                ContextMenuStrip.Items.Add("(Re)compute Connectivity",
                                         Nothing,
                                         AddressOf ComputeConnectivity)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Shared style for every connectivity overlay: an opaque dark red 4-pixel outline and a mostly
    ''' transparent dark red fill.
    ''' </summary>
    Private _connectionSymbology As New Symbology(New Pen(Color.FromArgb(255, 150, 0, 0), 4),
                                                  New SolidBrush(Color.FromArgb(50, Color.DarkRed)),
                                                  Nothing)

    ''' <summary>
    ''' False means the hidden connectivity columns may be stale; PlotLayer sets it after
    ''' recomputing, and OnFeatureChanged and OnFeatureTableLoaded clear it.
    ''' </summary>
    Private _computedConnectivity As Boolean = False

    Public Overrides Sub PlotLayer(plot As Plot, g As Graphics)
        MyBase.PlotLayer(plot, g)

        ' This lazy recompute only refreshes the in-memory columns; it neither validates the lines
        ' nor writes the file.
        If Not _computedConnectivity Then
            ComputeSetMeshConnectionElements()
            _computedConnectivity = True
        End If

        For fid As Integer = 0 To FeatureCount() - 1

            ' Internal lines draw the cells they cross; every other line falls through to draw its
            ' stored perimeter polyline.
            If String.Equals(GetConnectionType(fid),
            "internal",
            StringComparison.CurrentCultureIgnoreCase) Then

                Dim mesh As MeshFV2D = TryGetAssociatedMesh(fid)
                If mesh Is Nothing Then Continue For

                Dim cells As List(Of ProfileCellRange) = GetCellList(fid)
                If cells.IsNullOrEmpty Then Continue For

                For idx As Integer = 0 To cells.Count - 1
                    Dim cr As ProfileCellRange = cells(idx)
                    Dim c As Integer = cr.Cell
                    ' Cell indices at or above NonVirtualCellCount are skipped, so only real cells
                    ' are drawn.
                    If c >= mesh.NonVirtualCellCount Then Continue For

                    Dim cellPoly As Polygon = mesh.CellPolygon(c)
                    If cellPoly Is Nothing OrElse Not cellPoly.IsValid Then Continue For

                    cellPoly.PlotFeature(plot, g, _connectionSymbology, Nothing)

                Next

                ' Prevents an internal line from also drawing a perimeter polyline left from an
                ' earlier connection type.
                Continue For

            End If

            ' External lines and lines tied to storage areas reach this point; lines with no
            ' stored polyline draw nothing extra.
            Dim pl As Polyline = GetMeshPerimPolyline(fid)
            If pl Is Nothing OrElse Not pl.IsValid Then Continue For

            pl.PlotFeature(plot, g, _connectionSymbology, Nothing)

        Next

    End Sub

    Protected Overrides Sub OnFeatureRightClicked(ByVal fid As Integer,
                                                 hitPt As PointM,
                                                 cms As ContextMenuStrip)

        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        ' The hydrograph items need loaded results, because both plots use Geometry.Results for
        ' their time axis.
        If Geometry.IsResultFile AndAlso Geometry.Results IsNot Nothing Then
            cms.Items.Add("  Plot Flow Hydrograph",
                          Nothing,
                          Sub(ob, ev)
                              PlotFlowHydrograph(fid)
                          End Sub)
            cms.Items.Add("  Plot Volume Accumulation",
                          Nothing,
                          Sub(ob, ev)
                              PlotVolumeAccumulation(fid)
                          End Sub)
        End If

    End Sub

    Private Sub PlotFlowHydrograph(fid As Integer)
        ' The feature name builds both the title and the series label, and it is also part of the
        ' results path, so a renamed line finds no data.
        Dim title = "Flow Across " & GetFeatureName(fid).InSingleQuotes
        Dim data As Single() = ReadAggregatedFlowHydrograph(fid)
        ' No window opens when the line has no flow dataset in the results.
        If data Is Nothing Then Return

        Dim plt As New PlotTimeSeries("Flow Hydrograph", SharedData.RasMapper)

        plt.SetMultiTimeSeries({GetFeatureName(fid)},
                               "Flow",
                               SharedData.FlowUnits,
                               {Geometry.Results.ProfileDateTimes},
                               New List(Of Single())({data}))

        plt.Show()

    End Sub

    Private Sub PlotVolumeAccumulation(fid As Integer)

        Dim volUnits As String
        Dim VolUnitConv As Single

        ' Chooses the display unit and the divisor applied to every value; for example, with the
        ' non-SI divisor 43560, a value of 87120 becomes 2.
        If SharedData.Units = SharedData.EnumUnits.SIUnits Then
            volUnits = "1000 m^3"
            VolUnitConv = 1000
        Else
            volUnits = "acre-ft"
            VolUnitConv = 43560
        End If

        Dim data As Single() = ReadAggregatedVolumeAccumulationHydrograph(fid)
        If data Is Nothing Then Return
        ' The array returned by ReadAggregatedVolumeAccumulationHydrograph is new on each call, so
        ' scaling it in place changes nothing else.
        For datum = 0 To data.Count - 1
            data(datum) /= VolUnitConv
        Next

        Dim plt As New PlotTimeSeries("Volume Accumulation", SharedData.RasMapper)
        plt.SetMultiTimeSeries({GetFeatureName(fid)},
                               "Volume",
                               volUnits,
                               {Geometry.Results.ProfileDateTimes},
                               New List(Of Single())({data}))

        plt.Show()

    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)

        MyBase.OnFeatureChanged(args)
        ' Any edit may move a line relative to the mesh, so the next PlotLayer recomputes
        ' connectivity.
        _computedConnectivity = False

        ' New lines get a unique name flagged as default, which lets GetIsDefaultName tell
        ' generated names from names the user set.
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            For Each idx As Integer In args.FeatureIndicesChanged
                SetupNewBCLine(idx)
            Next
        End If

    End Sub

    Private Sub SetupNewBCLine(ByVal Idx As Integer)
        SetUniqueFeatureName(Idx)
        SetIsDefaultName(Idx, True)
    End Sub

    Public Overrides Sub SetFeatureName(ByVal fid As Integer, ByVal newName As String)
        ' An explicit rename clears the default-name flag, unlike SetupNewBCLine, which sets it.
        FeatureRow(fid)("Name") = newName
        SetIsDefaultName(fid, False)
    End Sub

    Public Function GetIsDefaultName(ByVal fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid,
                                       sIsDefaultName)
    End Function
    Public Sub SetIsDefaultName(ByVal fid As Integer, ByVal value As Boolean)
        FeatureRow(fid)(sIsDefaultName) = value
    End Sub

#Region "Cloning"

    ''' <summary>
    ''' Clone constructor: works on a copy of the given table, so edits to the clone leave the
    ''' source table alone. It sets no geometry, so Geometry returns Nothing on the clone.
    ''' </summary>
    Public Sub New(ByVal overrideDT As DataTable)
        MyBase.New("Boundary Condition Lines")
        OverrideFeatureTable(overrideDT.Copy)

    End Sub

    ''' <summary>
    ''' The copied table carries the rows; each feature that is an IEditableFeature is then replaced
    ''' by its saved form, and any other feature keeps what the copied table holds.
    ''' </summary>
    Public Overrides Function Clone() As Object

        Dim cpy As New RASBoundaryConditionLines(Me.FeatureTable)
        For i = 0 To FeatureCount() - 1
            Dim f = [Feature](i)
            If TypeOf (f) Is IEditableFeature Then
                cpy.SetFeature(i, DirectCast(f, IEditableFeature)?.Save())
            End If
        Next

        Return cpy

    End Function

#End Region

#Region "Connectivity Computation"

    Protected Overrides Sub OnFeatureTableLoaded()
        MyBase.OnFeatureTableLoaded()
        ' A reloaded table may hold other lines, so the derived columns are treated as stale.
        _computedConnectivity = False
    End Sub

    ''' <summary>
    ''' Looks only among 2D flow areas; a line tied to a storage area, or to an unknown name, gives
    ''' Nothing.
    ''' </summary>
    Private Function TryGetAssociatedMesh(ByVal fid As Integer) As MeshFV2D
        Dim faIdx As Integer = Geometry.D2FlowArea.GetFeatureByName(GetSA2DName(fid))

        If (faIdx = -1) Then Return Nothing

        Return Geometry.D2FlowArea.Mesh(faIdx)
    End Function

    ''' <summary>
    ''' Runs ComputeConnectivity whenever NeedToRecompute is true; returns True when nothing needs
    ''' doing.
    ''' </summary>
    Public Function EnsureConnectivity(Optional ByVal prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None

        If NeedToRecompute() Then
            Return ComputeConnectivity(prog)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks no staleness: it returns true whenever there are lines, the geometry is not a result
    ''' file and at least one 2D flow area exists, so a geometry with only storage areas never
    ''' recomputes here.
    ''' </summary>
    Private Function NeedToRecompute() As Boolean

        If Me.FeatureCount = 0 Then Return False
        If Geometry.IsResultFile Then Return False
        If Geometry.D2FlowArea.FeatureCount = 0 Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Fills data as a two-dimensional array and cells from the optional "Cells" attribute. Both
    ''' ByRef arguments stay as passed when the geometry is not a result file or the dataset is
    ''' missing.
    ''' </summary>
    Private Sub ReadFlowHydrograph(ByVal fid As Integer,
                                      ByRef data As Single(,),
                                      ByRef cells As Integer())

        If Not Geometry.IsResultFile Then Return

        Using hr As New H5Assist.H5Reader(Geometry.Results.SourceFilename)

            ' The path is built from the area name and the line name, so both must match the names
            ' used when the results were written.
            Dim pth As String = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FlowBoundaryCondition(GetSA2DName(fid),
                                                                                                                GetFeatureName(fid))


            If Not hr.ExistsAsDataset(pth) Then Return

            hr.ReadDataset(pth, data)

            If hr.ExistsAsAttribute(pth, "Cells") Then
                hr.ReadAttribute(pth, "Cells", cells)
            End If

        End Using

    End Sub

    ''' <summary>
    ''' Same pattern as ReadFlowHydrograph, but reads the stage boundary condition dataset.
    ''' </summary>
    Private Sub ReadStageHydrograph(ByVal fid As Integer,
                                      ByRef data As Single(,),
                                      ByRef cells As Integer())


        If Not Geometry.IsResultFile Then Return

        Using hr As New H5Assist.H5Reader(Geometry.Results.SourceFilename)

            Dim pth As String = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.StageBoundaryCondition(GetSA2DName(fid),
                                                                                                                 GetFeatureName(fid))

            If Not hr.ExistsAsDataset(pth) Then Return

            hr.ReadDataset(pth, data)

            If hr.ExistsAsAttribute(pth, "Cells") Then
                hr.ReadAttribute(pth, "Cells", cells)
            End If

        End Using

    End Sub

    ''' <summary>
    ''' The first dimension of data is time and the second holds one column per cell, so each time
    ''' step's cell values are summed; for example, a row of 3 and 4 gives 7.
    ''' </summary>
    Private Function ReadAggregatedFlowHydrograph(ByVal fid As Integer) As Single()

        Dim data As Single(,) = Nothing
        Dim cells As Integer() = Nothing
        ReadFlowHydrograph(fid, data, cells)
        If data Is Nothing Then Return Nothing

        Dim ts(data.GetLength(0) - 1) As Single
        For i As Integer = 0 To ts.Length - 1
            Dim agg As Single = 0
            For c As Integer = 0 To data.GetLength(1) - 1
                agg += data(i, c)
            Next
            ts(i) = agg
        Next

        Return ts

    End Function

    ''' <summary>
    ''' Integrates the summed flow over time with a fixed step of MappingDTSeconds, starting from
    ''' zero; returns Nothing when there is no flow or it is empty.
    ''' </summary>
    Private Function ReadAggregatedVolumeAccumulationHydrograph(ByVal fid As Integer) As Single()

        Dim data As Single() = ReadAggregatedFlowHydrograph(fid)
        If data.IsNullOrEmpty Then Return Nothing
        Dim agg(data.Length - 1) As Single

        agg(0) = 0
        Dim mappingSeconds As Single = Geometry.Results.MappingDTSeconds
        For i = 1 To agg.Length - 1
            'Trapezoidal rule
            Dim prev As Single = data(i - 1)
            Dim [next] As Single = data(i)
            Dim min As Single
            Dim max As Single
            If prev > [next] Then
                min = [next]
                max = prev
            Else
                min = prev
                max = [next]
            End If
            ' min*dt + 0.5*dt*(max-min) equals the trapezoid (prev+next)/2*dt; with prev 10, next
            ' 20 and dt 60 it gives 600 + 300 = 900 added to the running total.
            agg(i) = agg(i - 1) + CSng(min * mappingSeconds + 0.5 * mappingSeconds * (max - min))
        Next

        Return agg

    End Function

#End Region

    Public Function GetSA2DName(ByVal fid As Integer) As String
        ' An unset area gives an empty string, which matches no 2D flow area or storage area in
        ' the lookups.
        Return FeatureTable.GetString(fid, "SA/2D Area", "")
    End Function
    Public Sub SetSA2DName(ByVal fid As Integer, name As String)
        FeatureRow(fid)("SA/2D Area") = name
    End Sub

    Public Function GetConnectionType(ByVal fid As Integer) As String
        Return FeatureTable.GetString(fid, sConnectionType, "")
    End Function
    Public Sub SetConnectionType(ByVal fid As Integer, ByVal type As String)
        FeatureRow(fid)(sConnectionType) = type
    End Sub
    ''' <summary>
    ''' Returns Nothing both when the cell is unset and when it holds some other type, so callers
    ''' must handle Nothing.
    ''' </summary>
    Public Function GetCellList(ByVal fid As Integer) As List(Of ProfileCellRange)
        Dim val As Object = FeatureRow(fid)(sCellList)
        If val Is Nothing OrElse IsDBNull(val) Then Return Nothing
        Return TryCast(val, List(Of ProfileCellRange))
    End Function
    Public Sub SetCellList(ByVal fID As Integer, ByVal list As List(Of ProfileCellRange))
        FeatureRow(fID)(sCellList) = list
    End Sub
    Public Function GetFaceList(ByVal fid As Integer) As List(Of ProfileFaceRange)
        Dim val As Object = FeatureRow(fid)(sFaceList)
        If val Is Nothing OrElse IsDBNull(val) Then Return Nothing
        Return TryCast(val, List(Of ProfileFaceRange))
    End Function
    Public Sub SetFaceList(ByVal fID As Integer, ByVal list As List(Of ProfileFaceRange))
        FeatureRow(fID)(sFaceList) = list
    End Sub


    Public Function GetMeshPerimPolyline(ByVal fid As Integer) As Polyline
        Dim val As Object = FeatureRow(fid)(sMeshPerimPolyline)
        If val Is Nothing OrElse IsDBNull(val) Then Return Nothing
        Return TryCast(val, Polyline)
    End Function
    Public Sub SetMeshPerimPolyline(ByVal fID As Integer, ByVal pline As Polyline)
        FeatureRow(fID)(sMeshPerimPolyline) = pline
    End Sub

    ''' <summary>
    ''' Menu handler: runs the full validate-and-write path with debug-print progress under a wait
    ''' cursor, then replots whether or not it succeeded.
    ''' </summary>
    Private Sub ComputeConnectivity(sender As Object,
                                    e As EventArgs)
        Using wc As New WaitCursor(SharedData.RasMapper)
            ComputeConnectivity(Global.Utility.Progress.ProgressReporter.DebugPrint)
        End Using
        SharedData.RASMapperReplot(Nothing)
    End Sub

    ''' <summary>
    ''' Validates every line before writing anything; one bad line blocks writing for all of them.
    ''' Returns True for an empty layer without touching the file.
    ''' </summary>
    Public Function ComputeConnectivity(Optional ByVal prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean

        Try
            If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None

            If (Me.FeatureCount = 0) Then
                Return True
            End If

            Console.WriteLine("LAYER=" & Me.Name)
            Dim d2Area As RASD2FlowArea = Geometry.D2FlowArea

            If d2Area Is Nothing Then
                prog.ReportError("Mesh Feature Layer failed to load. Please recompute this Geometry.")
                Return False
            End If

            Dim saLayer As RASStorageArea = Geometry.StorageArea

            If saLayer Is Nothing Then
                prog.ReportError("Storage Area Feature Layer failed to load. Please recompute this Geometry.")
                Return False
            End If

            ' A line can only connect to a 2D flow area or a storage area, so a geometry with
            ' neither fails outright.
            If saLayer.FeatureCount + d2Area.FeatureCount = 0 Then
                prog.ReportError("There are no 2D Flow Areas or Storage Areas in this Geometry. Boundary Condition Lines are invalid if they cannot connect to one of these hydraulic elements.")
                Return False
            End If

            Dim isGood As Boolean = True
            ' The loop does not stop at the first error, so every bad line is reported in one run.
            For fid As Integer = 0 To FeatureCount() - 1

                Dim pline As Polyline = GetPolyline(fid)

                Dim lnNme As String = "Boundary Condition Line " & GetFeatureName(fid).InSingleQuotes

                If Not RasMapperLib.Polyline.IsValidPolyline(pline) Then
                    prog.ReportError(lnNme & " is not a valid Polyline.")
                    isGood = False
                    Continue For
                End If

                ' Lower-cased so that "Internal" and "INTERNAL" are both accepted.
                Dim s As String = GetConnectionType(fid).ToLowerInvariant
                If String.IsNullOrEmpty(s) OrElse (s <> "external" AndAlso s <> "internal") Then
                    prog.ReportError(lnNme & " has an associated connection type of " & s.InSingleQuotes & ", which is invalid.")
                    isGood = False
                    Continue For
                End If

                Dim saName As String = GetSA2DName(fid)
                Dim meshIndex As Integer = d2Area.GetFeatureByName(saName)

                ' Storage-area lines are only checked by name here; their geometry is handled
                ' later in ComputeSetMeshConnectionElements.
                If meshIndex = -1 Then
                    If saLayer.GetFeatureByName(saName) = -1 Then
                        prog.ReportError(lnNme & " is associated with " & saName.InSingleQuotes & ", which is not a valid 2D Flow Area or Storage Area.")
                        isGood = False
                    End If

                    Continue For
                End If

                Dim mesh As MeshFV2D = d2Area.Mesh(meshIndex)
                If mesh Is Nothing OrElse Not mesh.IsComplete Then
                    prog.ReportError(lnNme & " is associated with 2D Flow Area " & saName.InSingleQuotes & ", which was not successfully created or saved.")
                    isGood = False
                    Continue For
                End If

                Dim saPerim As Polygon = mesh.Perimeter
                ' The perimeter and its development TIN are handed to both containment tests
                ' below.
                Dim perimPolys = PolygonFeatureLayer.ComputeDevelopmentTIN(saPerim)

                ' The faces the line crosses give the sample of cells whose size sets the
                ' tolerance; a cell index of -1 means no cell on that side of the face.
                Dim faceIdxs As List(Of Tuple(Of Integer, Boolean)) = mesh.FacesAlongPolyline(pline)

                Dim sumVertArea As Double = 0

                Dim numCells As Integer = 0
                For Each tup In faceIdxs

                    Dim meshFace As Face = mesh.Faces(tup.Item1)
                    Dim c1 = meshFace.cellA
                    Dim c2 = meshFace.cellB

                    If c1 <> -1 Then
                        sumVertArea += mesh.CellPolygonArea(c1)
                        numCells += 1
                    End If
                    If c2 <> -1 Then
                        sumVertArea += mesh.CellPolygonArea(c2)
                        numCells += 1
                    End If

                Next

                ' Without any adjacent cell there is no size on which to base a tolerance, so the
                ' line is rejected.
                If numCells = 0 Then
                    prog.ReportError(lnNme & " could not find any nearby faces on 2D Flow Area " & d2Area.GetFeatureName(meshIndex).InSingleQuotes)
                    isGood = False
                    Continue For
                End If

                ' The tolerance is a tenth of the side of a square with the mean cell area; for
                ' example, two cells of 100 give mean 100, root 10, tolerance 1.
                Dim tol As Double = 0.1 * Math.Sqrt(sumVertArea / numCells)

                ' Lying outside the perimeter or roughly along it classifies the line as external;
                ' it is only an error when the line is typed internal.
                If (pline.RoughlyFollowsOrIsOutside(saPerim, tol, perimPolys)) Then
                    If s = "internal" Then
                        prog.ReportError(lnNme & " appears to be an External boundary condition for 2D Flow Area " & d2Area.GetFeatureName(meshIndex).InSingleQuotes &
                                         " but is listed as Internal. If this BC Line is intended to be Internal, please move it inside the boundary.")
                        isGood = False
                    End If
                    Continue For
                End If

                ' Lying strictly inside classifies the line as internal; it is only an error when
                ' the line is typed external.
                If pline.IsStrictlyInside(saPerim, tol, perimPolys) Then
                    If s = "external" Then
                        prog.ReportError(lnNme & " appears to be an Internal boundary condition for 2D Flow Area " & d2Area.GetFeatureName(meshIndex).InSingleQuotes &
                                         " but is listed as External.. If this BC Line is intended to be External, please move it outside the boundary.")
                        isGood = False
                    End If
                    Continue For
                End If

                ' Reaching here means the line is neither outside nor strictly inside, so it
                ' crosses the perimeter and is rejected whatever its type.
                prog.ReportError(lnNme & " intersects the perimeter of 2D Flow Area " & d2Area.GetFeatureName(meshIndex).InSingleQuotes &
                                 ". This is not allowed in GARNEMEX-RAS: if this is an external BC Line, then it must be entirely outside the 2D Area Perimeter." &
                                 "If this is an internal BC Line, it must be entirely inside the Perimeter.")
                isGood = False

            Next

            If Not isGood Then Return False

            ' Elements are recomputed first because the three writers read the hidden columns that
            ' ComputeSetMeshConnectionElements fills.
            Using suppressor As New FeatureTableReloadSuppressor(Me)
                Using hw As New H5Assist.H5Writer(SourceFilename, True, False)
                    ComputeSetMeshConnectionElements()
                    WriteCellsConnectivity(hw)
                    WriteFacesConnectivity(hw)
                    AppendLengthsToAttributeTable(hw)
                End Using
            End Using

            Return isGood

        Catch ex As Exception
            SharedData.ReportMessage("Error computing BC Lines connectivity", False, False)
            prog.ReportError("Error computing BC Lines connectivity")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' For storage areas, the outline is cut between the points nearest the line's first and last
    ''' points, and the point nearest the line's midpoint decides which of the two arcs is kept. For
    ''' 2D areas, internal lines get the cells under the line and external lines get the perimeter
    ''' faces plus the matching perimeter polyline. A line of any other type gets nothing set, so
    ''' its earlier values remain.
    ''' </summary>
    Private Sub ComputeSetMeshConnectionElements()

        For fid As Integer = 0 To FeatureCount() - 1

            Dim pline As Polyline = GetPolyline(fid)
            If Not pline.IsValid Then Continue For

            Dim saName As String = GetSA2DName(fid)
            Dim meshIndex As Integer = Geometry.D2FlowArea.GetFeatureByName(saName)

            If meshIndex = -1 Then
                Dim saIdx As Integer = Geometry.StorageArea.GetFeatureByName(saName)
                If saIdx = -1 Then Continue For

                Try


                    Dim poly As Polygon = Geometry.StorageArea.Polygon(saIdx)
                    ' An invalid storage area outline leaves this line's perimeter polyline as it
                    ' was.
                    If poly Is Nothing OrElse Not poly.IsValid Then Continue For

                    Dim fs As PointM = pline.FirstPointM()
                    Dim ptOnSA As PointOnPolyline = poly.NearestPointOnPolyline(fs, 0)

                    Dim midPt As PointM = pline.Midpoint.PointM
                    Dim ptOnSAiiAnchor As PointOnPolyline = poly.NearestPointOnPolyline(midPt, 0)

                    Dim ls As PointM = pline.LastPointM()
                    Dim ptOnSAii As PointOnPolyline = poly.NearestPointOnPolyline(ls, 0)

                    ' When the midpoint's projection does not lie between the start and end
                    ' projections going counter-clockwise, the other arc is taken from end to
                    ' start and reversed, so it still runs from the line's start side to its end
                    ' side.
                    If Not poly.IsPointBetweenCCW(ptOnSA, ptOnSAiiAnchor, ptOnSAii) Then
                        SetMeshPerimPolyline(fid, poly.PolylineSubsection(ptOnSAii, ptOnSA).Reverse)
                        Continue For
                    End If

                    SetMeshPerimPolyline(fid, poly.PolylineSubsection(ptOnSA, ptOnSAii))

                Catch ex As Exception
                End Try
                Continue For
            End If

            Dim mesh As MeshFV2D = Geometry.D2FlowArea.Mesh(meshIndex)

            If mesh Is Nothing OrElse Not mesh.IsComplete Then
                Continue For
            End If

            Dim connType As String = GetConnectionType(fid)
            If String.Equals(connType, "internal", StringComparison.CurrentCultureIgnoreCase) Then
                ' The cell ranges come from the mesh with the second argument True; the whole list
                ' replaces the previous one.
                SetCellList(fid, mesh.CellsUnderPolyline(pline, True))
            ElseIf String.Equals(connType, "external", StringComparison.CurrentCultureIgnoreCase) Then
                Dim meshPerim As Polyline = Nothing
                ' PerimeterFacesAlongPolyline returns the face ranges and hands back the covered
                ' perimeter through the ByRef argument.
                SetFaceList(fid, mesh.PerimeterFacesAlongPolyline(pline, meshPerim))
                SetMeshPerimPolyline(fid, meshPerim)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Two passes: the first counts ranges to size the arrays, the second fills them in feature
    ''' order, with each row's ID set to the feature index. With no ranges at all, any old dataset
    ''' is deleted so no stale rows stay in the file.
    ''' </summary>
    Private Sub WriteCellsConnectivity(ByVal hw As H5Assist.H5Writer)

        Dim ds As String = HDFCellListDataset
        Dim listCount As Integer = 0

        For bcFid As Integer = 0 To FeatureCount() - 1
            Dim bcCells As List(Of ProfileCellRange) = GetCellList(bcFid)
            If bcCells Is Nothing Then Continue For
            listCount += bcCells.Count
        Next

        If listCount = 0 Then
            If hw.ExistsAsDataset(ds) Then hw.Delete(ds)
            Return
        End If

        Dim bcID(listCount - 1) As Integer
        Dim cc(listCount - 1) As Integer
        Dim cs(listCount - 1) As Single
        Dim ce(listCount - 1) As Single

        Dim idx As Integer = 0
        For bcFid As Integer = 0 To FeatureCount() - 1

            Dim bcCells As List(Of ProfileCellRange) = GetCellList(bcFid)
            ' The counting pass skips only Nothing; an empty list adds zero there, so both passes
            ' agree on the row count.
            If bcCells.IsNullOrEmpty Then Continue For

            For Each rng In bcCells
                bcID(idx) = bcFid
                cc(idx) = rng.Cell
                cs(idx) = rng.StationStart
                ce(idx) = rng.StationEnd

                idx += 1
            Next

        Next

        Dim fields As New H5Assist.Identifiers.CompoundTypeDefinition
        ' Field names and types must match those that HDFLoadConnectivityMetadata looks up by
        ' name.
        fields.AddField(Of Integer)("BC Line ID")
        fields.AddField(Of Integer)("Cell Index")
        fields.AddField(Of Single)("Station Start")
        fields.AddField(Of Single)("Station End")

        hw.Create1DCompoundDataset(ds,
                                   listCount,
                                   fields)

        Using cWriter As New H5Assist.Identifiers.CompoundWriter(hw,
                                                             ds,
                                                             listCount)
            ' Column numbers follow the order of the AddField calls above.
            cWriter.WriteColumn(0, bcID)
            cWriter.WriteColumn(1, cc)
            cWriter.WriteColumn(2, cs)
            cWriter.WriteColumn(3, ce)
        End Using

    End Sub

    ''' <summary>
    ''' Same two-pass layout as WriteCellsConnectivity, with six parallel columns per face range.
    ''' </summary>
    Private Sub WriteFacesConnectivity(ByVal hw As H5Assist.H5Writer)

        Dim ds As String = HDFFaceListDataset
        Dim listCount As Integer = 0

        For bcFid As Integer = 0 To FeatureCount() - 1
            Dim bcFaces As List(Of ProfileFaceRange) = GetFaceList(bcFid)
            If bcFaces Is Nothing Then Continue For
            listCount += bcFaces.Count
        Next

        If listCount = 0 Then
            If hw.ExistsAsDataset(ds) Then hw.Delete(ds)
            Return
        End If

        Dim bcID(listCount - 1) As Integer
        Dim fc(listCount - 1) As Integer
        Dim fps(listCount - 1) As Integer
        Dim fpe(listCount - 1) As Integer
        Dim fs(listCount - 1) As Single
        Dim fe(listCount - 1) As Single

        Dim idx As Integer = 0
        For bcFid As Integer = 0 To FeatureCount() - 1

            Dim bcFaces As List(Of ProfileFaceRange) = GetFaceList(bcFid)
            If bcFaces.IsNullOrEmpty Then Continue For

            For Each rng In bcFaces
                bcID(idx) = bcFid
                fc(idx) = rng.Face
                fps(idx) = rng.FPStartIdx
                fpe(idx) = rng.FPEndIdx
                fs(idx) = rng.StationStart
                fe(idx) = rng.StationEnd

                idx += 1
            Next

        Next


        Dim fields As New H5Assist.Identifiers.CompoundTypeDefinition
        ' These names are the ones the face branch of HDFLoadConnectivityMetadata searches for.
        fields.AddField(Of Integer)("BC Line ID")
        fields.AddField(Of Integer)("Face Index")
        fields.AddField(Of Integer)("FP Start Index")
        fields.AddField(Of Integer)("FP End Index")
        fields.AddField(Of Single)("Station Start")
        fields.AddField(Of Single)("Station End")

        hw.Create1DCompoundDataset(ds,
                                   listCount,
                                   fields)

        Using cWriter As New H5Assist.Identifiers.CompoundWriter(hw,
                                                             ds,
                                                             listCount)
            cWriter.WriteColumn(0, bcID)
            cWriter.WriteColumn(1, fc)
            cWriter.WriteColumn(2, fps)
            cWriter.WriteColumn(3, fpe)
            cWriter.WriteColumn(4, fs)
            cWriter.WriteColumn(5, fe)
        End Using

    End Sub

    ''' <summary>
    ''' Each feature's length is its stored perimeter polyline when that is valid, otherwise the
    ''' drawn line itself. The Attributes dataset is read back, any existing Length field is dropped
    ''' (matched case-insensitively) so repeat runs add no second one, the other fields are sorted
    ''' by offset to keep their order, and Length is appended last before the dataset is recreated.
    ''' </summary>
    Private Sub AppendLengthsToAttributeTable(ByVal hw As H5Assist.H5Writer)

        Dim ds As String = "Geometry/Boundary Condition Lines/Attributes"

        ' Without an Attributes dataset there is nothing to extend, so no lengths are written.
        If Not hw.ExistsAsDataset(ds) Then Return
        Dim fLengths(FeatureCount() - 1) As Single
        For fid As Integer = 0 To fLengths.Length - 1
            Dim pline As Polyline = GetMeshPerimPolyline(fid)
            If pline Is Nothing OrElse Not pline.IsValid Then pline = GetPolyline(fid)
            fLengths(fid) = CSng(pline.Length)
        Next

        Dim fields As Dictionary(Of H5Assist.Identifiers.CompoundFieldDefinition,
                                System.Array) = hw.ReadCompoundElements(ds)
        Dim attributeFields As New List(Of KeyValuePair(Of H5Assist.Identifiers.CompoundFieldDefinition,
                                                           System.Array))
        For Each kvp In fields
            If String.Equals(kvp.Key.Name, "Length", StringComparison.CurrentCultureIgnoreCase) Then Continue For
            attributeFields.Add(kvp)
        Next

        attributeFields = (From kvp In attributeFields
                           Order By kvp.Key.Offset).ToList

        Dim tDef As New H5Assist.Identifiers.CompoundTypeDefinition
        For Each kvp In attributeFields
            tDef.AddField(kvp.Key)
        Next

        tDef.AddField(Of Single)("Length")

        hw.Delete(ds)
        hw.Create1DCompoundDataset(ds, 1024, tDef)
        ' Rows are written for FeatureCount features, matching the length of fLengths.
        Using cw As New H5Assist.Identifiers.CompoundWriter(hw, ds, FeatureCount)

            Dim activeCol As Integer = 0

            For Each kvp In attributeFields
                cw.WriteColumn(activeCol, kvp.Value)
                activeCol += 1
            Next

            ' After the loop, activeCol equals the number of kept fields, which is the index of
            ' the appended Length field.
            cw.WriteColumn(activeCol, fLengths)

        End Using

    End Sub

    Public Overrides Function GetFeatureEditor() As FeatureEditor
        ' Editing is handed to a BCLineEditor bound to this layer.
        Return New BCLineEditor(Me)
    End Function

End Class
