' Holds the river reach centerlines of one RASGeometry as polyline features, one row per reach,
' with River and Reach names plus an upstream and a downstream connection stored as a type string
' and a name string. Loading reads polylines and managed attribute columns from the River
' Centerlines HDF group, and falls back to separate name datasets when the Attributes dataset is
' absent; saving writes the same paths, or deletes the group when the table is empty. Newly added
' features get generated names and External connections through OnFeatureChanged. Plotting,
' profile plotting and highlighting pull junctions, results and cross sections from the owning
' geometry, and GetSummedFlowTimeSeries uses results to total flow across a drawn line.
Imports RasMapperLib.Utility

Public Class RASRiver
  Inherits PolylineFeatureLayer
  Implements IGeometryLayer

  ''' <summary>
  ''' Loading exits early when this group is missing, and saving deletes it when there are no
  ''' features, so an empty layer round-trips as no group at all.
  ''' </summary>
  Public Const HDFGroupName As String = "Geometry/River Centerlines"
  Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
      Get
          Return HDFGroupName
      End Get
  End Property
  Public Const sHDFStationingInfo As String = "Geometry/River Centerlines/User Stationing Info"
  Public Const sHDFStationingValues As String = "Geometry/River Centerlines/User Stationing Values"

  'column names
  Public Const sUSType As String = "US Type"
  Public Const sDSType As String = "DS Type"
  Public Const sUSName As String = "US Name"
  Public Const sDSName As String = "DS Name"
  ''' <summary>
  ''' The distance columns are stored as Single and are shown as "Junction to US XS" and "DS XS to
  ''' Junction"; the getters below return NaN when a value is absent.
  ''' </summary>
  Public Const sUSXSDistance As String = "US XS Distance"
  Public Const sDSXSDistance As String = "DS XS Distance"
  ''' <summary>
  ''' Set only by the constructor; the owning geometry supplies the source file, junctions, results
  ''' and cross-section lookups used throughout this class.
  ''' </summary>
  Private _Geometry As RASGeometry

  Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    Get
      Return _Geometry
    End Get
  End Property

  Public Overrides Property SimpleFeatureTypeName As String
  
  Public Overrides ReadOnly Property DefaultLayerName As String
    Get
      Return "Rivers"
    End Get
  End Property

  ''' <summary>
  ''' geometry must not be Nothing, because its SourceFilename is read for the base constructor
  ''' before the field is stored.
  ''' </summary>
  Sub New(ByVal geometry As RASGeometry)
    MyBase.New("Rivers", geometry.SourceFilename)
    SimpleFeatureTypeName = "River"
    _Geometry = geometry
  End Sub

  ''' <summary>
  ''' Connection type and name columns are grayed out, so they change through the Set...Connection
  ''' helpers rather than free editing; the default-name flag column is added invisible.
  ''' </summary>
  Protected Overrides Sub LoadDefaultAttributeColumns()
    MyBase.LoadDefaultAttributeColumns()
    Dim colGroup As DataColumnGroup = New DataColumnGroup("Node Information", True)
    Me.AddManagedAttributeColumn("River", "River Name", GetType(String), colGroup, DataColumnViewState.FreeRange)
    Me.AddManagedAttributeColumn("Reach", "Reach Name", GetType(String), colGroup, DataColumnViewState.FreeRange)

    Dim colGroup2 As DataColumnGroup = New DataColumnGroup("US/DS Connections", True)
    AddManagedAttributeColumn(sUSType, sUSType, GetType(String), colGroup2, DataColumnViewState.GrayedOut)
    AddManagedAttributeColumn(sUSName, sUSName, GetType(String), colGroup2, DataColumnViewState.GrayedOut)
    AddManagedAttributeColumn(sDSType, sDSType, GetType(String), colGroup2, DataColumnViewState.GrayedOut)
    AddManagedAttributeColumn(sDSName, sDSName, GetType(String), colGroup2, DataColumnViewState.GrayedOut)
    AddManagedAttributeColumn(sUSXSDistance, "Junction to US XS", GetType(Single), colGroup2, DataColumnViewState.FreeRange)
    AddManagedAttributeColumn(sDSXSDistance, "DS XS to Junction", GetType(Single), colGroup2, DataColumnViewState.FreeRange)

    AddAttributeColumn(Me.sIsDefaultName, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
  End Sub

  ''' <summary>
  ''' Polylines are read first, so the feature rows exist before attribute values are filled into
  ''' them.
  ''' </summary>
  Protected Sub HDFLoadFeatureTable(ByVal hr As H5Assist.H5Reader)
    If hr.ExistsAsGroup(HDFGroupName) = False Then Exit Sub

    HDF5Storage.ReadPolyFeatures(Me, hr, "Geometry/River Centerlines/Polyline", False, False)
    Dim sAttribDS As String = "Geometry/River Centerlines/Attributes"
    'Workaround for 5.0.3 file version
    If hr.ExistsAsDataset(sAttribDS) Then
      Me.ReadManagedColumns(hr, sAttribDS)
    Else
      HDFLoadFeatureTable_503(hr)
    End If
  End Sub

  Private Sub IGeometryLayer_HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    HDFLoadFeatureTable(hr)
  End Sub
  Protected Sub HDFLoadFeatureTable_503(ByVal hr As H5Assist.H5Reader)


    HDF5Storage.ReadStringColumn(Me, hr, "Geometry/River Centerlines/River Names", "River", Nothing)
    HDF5Storage.ReadStringColumn(Me, hr, "Geometry/River Centerlines/Reach Names", "Reach", Nothing)

  End Sub

  ''' <summary>
  ''' An empty table removes the whole group instead of writing empty datasets; otherwise the group
  ''' is created before its Polyline and Attributes datasets are written.
  ''' </summary>
  Protected Sub HDFSaveFeatureTable(ByVal hw As H5Assist.H5Writer)
    If Me.FeatureTable.Rows.Count = 0 Then
      hw.Delete(HDFGroupName)
      Exit Sub
    End If
    hw.CreateGroup(HDFGroupName)
    HDF5Storage.WritePolylineFeatures(Me, hw, "Geometry/River Centerlines/Polyline")
    Me.WriteManagedColumns(hw, "Geometry/River Centerlines/Attributes")
  End Sub

  Private Sub IGeometryLayer_HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    HDFSaveFeatureTable(hw)
  End Sub

  ''' <summary>
  ''' Indices are handled in ascending order; only FeatureAdded does work here, while deleted and
  ''' modified changes rely on the base handler alone.
  ''' </summary>
  Protected Overrides Sub OnFeatureChanged(ByVal args As FeatureChangedEventArgs)
    MyBase.OnFeatureChanged(args)
    For Each rivId As Integer In args.FeatureIndicesChanged.OrderBy(Function(a) a)
      Select Case args.ChangeType
        Case FeatureChangedType.FeatureAdded
          SetupNewRiver(rivId)
        Case FeatureChangedType.FeatureDeleted
        Case FeatureChangedType.FeatureModified

      End Select
    Next
  End Sub

  ''' <summary>
  ''' SetRiverName and SetReachName each clear the default-name flag, so SetIsDefaultName(True) has
  ''' to run after them or a new reach would be marked as user-named.
  ''' </summary>
  Private Sub SetupNewRiver(ByVal rivId As Integer)
    SetRiverName(rivId, GetUniqueColumnStringValue("River", "River"))
    SetReachName(rivId, GetUniqueColumnStringValue("Reach", "Reach"))
    SetIsDefaultName(rivId, True)
    SetUpstreamReachConnection(rivId, "External", "")
    SetDownstreamReachConnection(rivId, "External", "")
  End Sub

  ''' <summary>
  ''' For river "Main" and reach "Upper" this gives "River: Main - Upper", with the plan short ID
  ''' appended in parentheses when the geometry comes from a result file.
  ''' </summary>
  Protected Friend Overrides Function GetCMSTitle(fid As Integer) As String
    Dim t As String = SimpleFeatureTypeName & ": " & GetRivReachName(fid)
    If Geometry.IsResultFile Then
      t &= "  (" & Geometry.Results.PlanShortID & ")"
    End If
    Return t
  End Function
  Public Overrides Sub PlotDefaultTerrainProfile(tr As TerrainLayer, fid As Integer, title As String, lineLabel As String)
    RasMapperLib.Oxy.LinePlotter.PlotRiverProfile(Me, fid)
  End Sub
  ''' <summary>
  ''' Highlights the reach line together with the points where cross sections intersect it.
  ''' </summary>
  Protected Overrides Sub RASMapperPreferredHighlighting(rivIndex As Integer)
    SharedData.RASMapperHighlight(New List(Of IGraphic) From {GetPolyline(rivIndex), Geometry.GetRiverXSIntersectionPoints(rivIndex)})
  End Sub

  Protected Overrides Function GetBalloonText(fid As Integer) As String
    Return GetRivReachName(fid)
  End Function

  ''' <summary>
  ''' After the base drawing, adds end circles for the open selected feature and, when junctions are
  ''' visible, lines from reach ends to their junctions.
  ''' </summary>
  Public Overrides Sub PlotLayer(ByVal plot As Plot, ByVal g As System.Drawing.Graphics)
    MyBase.PlotLayer(plot, g)
    Dim p As System.Drawing.Pen = RasMapperLib.DefaultSettings.Symbologies.Junctions.Pen
    Dim openFID As Integer = Me.SelectedFeatures.GetFirstOpenFID
    If openFID >= 0 Then
      Dim pl As Polyline = GetPolyline(openFID)
      Dim ptA As PointM = pl.FirstPointM
      Dim ptB As PointM = pl.LastPointM
      Dim pixA As System.Drawing.Point = plot.Raster.PixelPoint(ptA)
      Dim pixB As System.Drawing.Point = plot.Raster.PixelPoint(ptB)
      ' The circle radius is 30 map units in pixels; with CellSize 10 it is 3 pixels, while at
      ' CellSize 30 it is 1 and the circles are skipped as too small to read.
      Dim ptSize As Integer = CInt(30 / plot.Raster.CellSize)
      If ptSize > 1 Then
        g.DrawEllipse(p, pixA.X - ptSize, pixA.Y - ptSize, ptSize * 2, ptSize * 2)
        g.DrawEllipse(p, pixB.X - ptSize, pixB.Y - ptSize, ptSize * 2, ptSize * 2)
      End If
    End If
    Dim juncts As RASJunction = Geometry.Junctions
    ' Junction links are drawn only when the junction layer and its parents are checked; the first
    ' vertex is treated as the upstream end and the last vertex as the downstream end.
    If juncts.CheckedAllTheWayUp() Then
      For i As Integer = 0 To FeatureCount() - 1
        Dim pl As Polyline = GetPolyline(i)
        Dim ptA As PointM = pl.FirstPointM
        Dim ptB As PointM = pl.LastPointM
        Dim pixA As System.Drawing.Point = plot.Raster.PixelPoint(ptA)
        Dim pixB As System.Drawing.Point = plot.Raster.PixelPoint(ptB)
        If UpstreamIsJunction(i) Then
          Dim us As String = GetUpstreamName(i)
          Dim juncFID As Integer = juncts.GetFeatureByName(us)
          ' A connection name that matches no junction feature returns -1 and is simply not drawn.
          If juncFID <> -1 Then
            Dim pt As Point = juncts.Point(juncFID)
            g.DrawLine(p, pixA, plot.Raster.PixelPoint(pt.PointM))
          End If
        End If
        If DownstreamIsJunction(i) Then
          Dim ds As String = GetDownstreamName(i)
          Dim juncFID As Integer = juncts.GetFeatureByName(ds)
          If juncFID <> -1 Then
            Dim pt As Point = juncts.Point(juncFID)
            g.DrawLine(p, pixB, plot.Raster.PixelPoint(pt.PointM))
          End If
        End If
      Next
    End If
  End Sub

  Public Overrides Function GetFeatureName(ByVal fid As Integer) As String
    Return GetRivReachName(fid)
  End Function

  ''' <summary>
  ''' Missing names read as "", so a reach with neither name yields " - ".
  ''' </summary>
  Function GetRivReachName(ByVal rivId As Integer) As String
    Return GetRiverName(rivId) & " - " & GetReachName(rivId)
  End Function

  ''' <summary>
  ''' Distinct river names in order of first appearance across feature indices; the List.Contains
  ''' check makes this quadratic in the number of distinct rivers.
  ''' </summary>
  Function GetAllRiverNames() As List(Of String)
    Dim rivs As List(Of String) = New List(Of String)
    For i As Integer = 0 To FeatureCount() - 1
      Dim riv As String = GetRiverName(i)
      If rivs.Contains(riv) = False Then
        rivs.Add(riv)
      End If
    Next
    Return rivs
  End Function

  Function GetRiverName(ByVal fid As Integer) As String
    Return GetString(FeatureTable, fid, "River", "")
  End Function

  ''' <summary>
  ''' Any explicit rename clears the default-name flag, including renames made during SetupNewRiver.
  ''' </summary>
  Sub SetRiverName(ByVal fid As Integer, rivName As String)
    FeatureRow(fid).Item("River") = rivName
    SetIsDefaultName(fid, False)
  End Sub

  Function GetReachName(ByVal fid As Integer) As String
    Return GetString(FeatureTable, fid, "Reach", "")
  End Function

  Sub SetReachName(ByVal fid As Integer, rchName As String)
    FeatureRow(fid).Item("Reach") = rchName
    SetIsDefaultName(fid, False)
  End Sub

  Function GetUpstreamName(ByVal fid As Integer) As String
    Return GetString(FeatureTable, fid, sUSName, "")
  End Function

  Function GetDownstreamName(ByVal fid As Integer) As String
    Return GetString(FeatureTable, fid, sDSName, "")
  End Function
  Function GetUpstreamType(ByVal fid As Integer) As String
    Return GetString(FeatureTable, fid, sUSType, "")
  End Function

  Function GetDownstreamType(ByVal fid As Integer) As String
    Return GetString(FeatureTable, fid, sDSType, "")
  End Function

  ''' <summary>
  ''' These predicates compare the stored type with exact, case-sensitive strings; a cleared
  ''' connection ("") satisfies none of them.
  ''' </summary>
  Function UpstreamIsJunction(ByVal fid As Integer) As Boolean
    Return (GetUpstreamType(fid) = "Junction")
  End Function

  Function DownstreamIsJunction(ByVal fid As Integer) As Boolean
    Return (GetDownstreamType(fid) = "Junction")
  End Function

  Function UpstreamIsStorageArea(ByVal fid As Integer) As Boolean
    Return (GetUpstreamType(fid) = "Storage Area")
  End Function

  Function DownstreamIsStorageArea(ByVal fid As Integer) As Boolean
    Return (GetDownstreamType(fid) = "Storage Area")
  End Function
  Function UpstreamIs2DArea(ByVal fid As Integer) As Boolean
    Return (GetUpstreamType(fid) = "2D Flow Area")
  End Function
  Function DownstreamIs2DArea(ByVal fid As Integer) As Boolean
    Return (GetDownstreamType(fid) = "2D Flow Area")
  End Function

  Function UpstreamIsExternal(ByVal fid As Integer) As Boolean
    Return (GetUpstreamType(fid) = "External")
  End Function

  Function DownstreamIsExternal(ByVal fid As Integer) As Boolean
    Return (GetDownstreamType(fid) = "External")
  End Function

  Function GetIsDefaultName(ByVal fid As Integer) As Boolean
    Return GetBoolean(FeatureTable(), fid, sIsDefaultName)
  End Function

  Sub SetIsDefaultName(ByVal fid As Integer, ByVal value As Boolean)
    FeatureRow(fid).Item(sIsDefaultName) = value
  End Sub

  ''' <summary>
  ''' Returns the upstream name only when the upstream type is Junction, and "" for any other type;
  ''' the storage area and 2D flow area getters below follow the same pattern.
  ''' </summary>
  Function GetUpstreamJunction(ByVal fid As Integer) As String
    Return GetReachConnection(fid, sUSType, sUSName, "Junction")
  End Function

  Sub SetUpstreamJunction(ByVal fid As Integer, ByVal jxnName As String)
    SetUpstreamReachConnection(fid, "Junction", jxnName)
  End Sub

  Function GetDownstreamJunction(ByVal fid As Integer) As String
    Return GetReachConnection(fid, sDSType, sDSName, "Junction")
  End Function

  Sub SetDownstreamJunction(ByVal fid As Integer, ByVal jxnName As String)
    SetDownstreamReachConnection(fid, "Junction", jxnName)
  End Sub

  Function GetUpstreamStorageArea(ByVal fid As Integer) As String
    Return GetReachConnection(fid, sUSType, sUSName, "Storage Area")
  End Function

  Sub SetUpstreamStorageArea(ByVal fid As Integer, ByVal saName As String)
    SetUpstreamReachConnection(fid, "Storage Area", saName)
  End Sub

  Function GetDownstreamStorageArea(ByVal fid As Integer) As String
    Return GetReachConnection(fid, sDSType, sDSName, "Storage Area")
  End Function

  Sub SetDownstreamStorageArea(ByVal fid As Integer, ByVal saName As String)
    SetDownstreamReachConnection(fid, "Storage Area", saName)
  End Sub

  Function GetUpstreamD2FlowArea(ByVal fid As Integer) As String
    Return GetReachConnection(fid, sUSType, sUSName, "2D Flow Area")
  End Function

  Sub SetUpstreamD2FlowArea(ByVal fid As Integer, ByVal d2Name As String)
    SetUpstreamReachConnection(fid, "2D Flow Area", d2Name)
  End Sub

  Function GetDownstreamD2FlowArea(ByVal fid As Integer) As String
    Return GetReachConnection(fid, sDSType, sDSName, "2D Flow Area")
  End Function

  Sub SetDownstreamD2FlowArea(ByVal fid As Integer, ByVal d2Name As String)
    SetDownstreamReachConnection(fid, "2D Flow Area", d2Name)
  End Sub

  ''' <summary>
  ''' External connections are stored with an empty name, matching the value SetupNewRiver gives new
  ''' reaches.
  ''' </summary>
  Sub SetUpstreamExternal(ByVal fid As Integer)
    SetUpstreamReachConnection(fid, "External", "")
  End Sub

  Sub SetDownstreamExternal(ByVal fid As Integer)
    SetDownstreamReachConnection(fid, "External", "")
  End Sub

  Function GetUpstreamXSDistance(ByVal fid As Integer) As Single
    Return GetSingle(FeatureTable, fid, sUSXSDistance, Single.NaN)
  End Function
  ''' <summary>
  ''' Stored rounded to SharedData.HorizontalDecimalPlaces; with 2 places, 123.456 is stored as
  ''' 123.46.
  ''' </summary>
  Sub SetUpstreamXSDistance(fid As Integer, distance As Single)
    FeatureRow(fid).Item(sUSXSDistance) = System.Math.Round(distance, SharedData.HorizontalDecimalPlaces)
  End Sub

  Function GetDownstreamXSDistance(ByVal fid As Integer) As Single
    Return GetSingle(FeatureTable, fid, sDSXSDistance, Single.NaN)
  End Function
  Sub SetDownstreamXSDistance(fid As Integer, distance As Single)
    FeatureRow(fid).Item(sDSXSDistance) = System.Math.Round(distance, SharedData.HorizontalDecimalPlaces)
  End Sub

  ''' <summary>
  ''' The row is taken directly by index and the columns by name, so a connection type that differs
  ''' from connTypeExpected yields "" even when a name is present.
  ''' </summary>
  Private Function GetReachConnection(fid As Integer, USDSconnTypeColumn As String, USDSconnNameColumn As String, connTypeExpected As String) As String
    Dim t As DataTable = FeatureTable()
    Dim r As DataRow = t.Rows(fid)
    If Utility.Form.DataRowItemToString(r, t.Columns.IndexOf(USDSconnTypeColumn)) = connTypeExpected Then
      Return Utility.Form.DataRowItemToString(r, t.Columns.IndexOf(USDSconnNameColumn))
    End If
    Return ""
  End Function

  ''' <summary>
  ''' Type and name are always written together, so a connection never keeps a stale name from an
  ''' earlier type.
  ''' </summary>
  Private Sub SetUpstreamReachConnection(fid As Integer, connType As String, connName As String)
    Dim r As DataRow = FeatureRow(fid)
    r.Item(sUSType) = connType
    r.Item(sUSName) = connName
  End Sub

  Private Sub SetDownstreamReachConnection(fid As Integer, connType As String, connName As String)
    Dim r As DataRow = FeatureRow(fid)
    r.Item(sDSType) = connType
    r.Item(sDSName) = connName
  End Sub

  ''' <summary>
  ''' Clearing sets both values to "", which differs from External: DownstreamIsExternal and
  ''' UpstreamIsExternal return False for a cleared end.
  ''' </summary>
  Sub ClearUpstreamConnection(fid As Integer)
    SetUpstreamReachConnection(fid, "", "")
  End Sub
  Sub ClearDownstreamConnection(fid As Integer)
    SetDownstreamReachConnection(fid, "", "")
  End Sub

  ''' <summary>
  ''' Linear scan that returns the first feature matching both names; an empty or Nothing name
  ''' returns -1 without scanning.
  ''' </summary>
  Function GetFID(ByVal rivName As String, ByVal rchName As String) As Integer
    If String.IsNullOrEmpty(rivName) = True Then Return -1
    If String.IsNullOrEmpty(rchName) = True Then Return -1
    For i As Integer = 0 To FeatureCount() - 1
      If GetRiverName(i) = rivName Then
        If GetReachName(i) = rchName Then
          Return i
        End If
      End If
    Next
    Return -1
  End Function

  ''' <summary>
  ''' Apostrophes are doubled so names are quoted correctly inside the DataTable.Select expression,
  ''' for example O'Brien becomes O''Brien; zero matches or more than one match both return Nothing.
  ''' </summary>
  Function ReachRow(ByVal river As String, ByVal reach As String) As DataRow
    If river IsNot Nothing Then river = river.Replace("'", "''")
    If reach IsNot Nothing Then reach = reach.Replace("'", "''")
    Dim rows() As DataRow = FeatureTable.Select("River='" & river & "' AND Reach='" & reach & "'")
    If rows.Count = 1 Then
      Return rows(0)
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' A river map is built when none is passed. The downstream-to-upstream reach list is reversed so
  ''' points are appended upstream to downstream, each reach's ID serves as its feature index here,
  ''' and a river name with no match returns Nothing.
  ''' </summary>
  Public Function GetCombinedRiverPolyline(ByVal rivName As String, Optional rivMap As RasMapperLib.Mapping.RiverMap = Nothing) As Polyline
    If rivMap Is Nothing Then
      rivMap = Geometry.CreateRiverMap(False)
    End If
    For Each riv As RasMapperLib.Mapping.RiverMap.River In rivMap.Rivers
      If riv.Name = rivName Then
        Dim rchs As List(Of RasMapperLib.Mapping.RiverMap.Reach) = riv.GetReachesDownstreamToUpstream
        rchs.Reverse()
        Dim pts As New PointMs
        For Each rch As RasMapperLib.Mapping.RiverMap.Reach In rchs
          Dim pl As Polyline = GetPolyline(rch.ID)
          pts.AddRange(CType(pl, IPoints))
        Next
        Return New Polyline(pts)
      End If
    Next
    Return Nothing
  End Function

  'returns nothing if no results exist --> there is no summed flow unless results exist
  Function GetSummedFlowTimeSeries(ByVal pline As Polyline, ByRef volume_aggregation() As Single, Optional ByRef crossSectionsUsed As List(Of Integer) = Nothing) As Single()
    ' Nothing without results. Otherwise both arrays have one entry per result profile, and a line
    ' with no valid crossings returns all zeros.
    If Geometry.Results Is Nothing Then Return Nothing
    Dim timeSeries(Geometry.Results.ProfileCount - 1) As Single
    volume_aggregation = New Single(Geometry.Results.ProfileCount - 1) {}
    Dim time_delta As Single = Geometry.Results.MappingDTSeconds
    ' A cross section contributes once, even when the drawn line crosses reaches several times
    ' near the same section.
    Dim xsUsed As New HashSet(Of Integer)
    For i As Integer = 0 To FeatureCount() - 1
      Dim pl As Polyline = GetPolyline(i)
      If RasMapperLib.Polyline.IsValidPolyline(pl) Then
        Dim ints As List(Of PointIntersect) = pl.GetLineIntersectionMulti(pline)
        If ints.IsNullOrEmpty = False Then
          For Each ip As PointIntersect In ints
            Dim point As PointOnPolyline = ip.APointOnPolyline
            ' Each crossing is mapped to the nearest cross section on that reach; -1 means none
            ' was found and the crossing is ignored.
            Dim nearestRS As Integer = Geometry.FindNearestCrossSection(i, point)
            If nearestRS <> -1 AndAlso Not xsUsed.Contains(nearestRS) Then
              xsUsed.Add(nearestRS)
              Dim timeSeries1(-1) As Single
              timeSeries1 = Render.FlowRenderer.Read1DTimeSeries(Geometry.Results, nearestRS)
              'flip sign depending on the direction the lines cross
              Dim segA As SegmentM = pline.Segment(ip.BSegmentIndex)
              Dim segB As SegmentM = pl.Segment(ip.ASegmentIndex)
              Dim signFlip As Single = 0.0F
              ' The sign comes from which side of the drawn segment the reach segment's end vertex
              ' lies on: positive gives +1, while zero or negative gives -1, so flow toward one
              ' side of the drawn line adds and toward the other subtracts.
              Dim cross_line As Double = Utilities.Vector.CrossProduct(segA.A, segA.B, segB.B)
              If cross_line > 0.0 Then
                signFlip = 1.0F
              Else
                signFlip = -1.0F
              End If
              Dim prev_flow As Single = 0
              For j As Integer = 0 To timeSeries1.Count - 1
                Dim v As Single = timeSeries1(j) * signFlip
                timeSeries(j) += v
                If j > 0 Then
                  Dim vol_min As Single = 0.0F
                  Dim vol_max As Single = 0.0F
                  If prev_flow > v Then
                    vol_min = v
                    vol_max = prev_flow
                  Else
                    vol_min = prev_flow
                    vol_max = v
                  End If

                  'assuming linearly variation between two time steps
                  volume_aggregation(j) += CSng(vol_min * time_delta + 0.5 * time_delta * (vol_max - vol_min))
                End If
                prev_flow = v
              Next
            End If
          Next
        End If
      End If
    Next
    ' Assigned after the loop, so the caller receives every cross section that contributed, in
    ' HashSet enumeration order.
    crossSectionsUsed = xsUsed.ToList

    Return timeSeries
  End Function

  Sub ComputeSetReachUSDSLengths()
  End Sub

  ''' <summary>
  ''' Each call returns a new RiverEditor bound to this layer.
  ''' </summary>
  Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
    Return New EditLayers.RiverEditor(Me)
  End Function

End Class
