''' <summary>
''' Builds two derived layers for interpolating between river cross sections: transition lines, and
''' an interpolation surface. ComputeTransitions runs three private builders in order: bank points,
''' upstream/downstream cross-section pairs with reach junctions, and cross-section/stream
''' intersection points. It passes their layers and the shared xsReference list to
''' CreateTransitions, then exports the result to a shapefile and reloads it. ComputeSurface later
''' reads that transitions layer, picks the five lines of each pair by their Position value, and
''' meshes the polygon between each upstream and downstream cross section. The builders use
''' cross-section FIDs as row indexes and treat each earlier row within a reach as upstream of the
''' next.
''' </summary>
Public MustInherit Class ProcessGeometry

    Public Shared Function ComputeTransitions(ByVal plot As Plot, ByVal layerpath As String, ByVal geomFilename As String, ByVal stream As Layer, ByVal xs As Layer) As Layer

        ' Start tick count, used only for the elapsed time in the final status message.
        Dim start As Int32 = System.Environment.TickCount

        plot.StatusMessageAdd("Creating transition lines...", False)

        Dim xsReferences As New List(Of xsReference)

        ' CreateBanks returns an empty layer, not Nothing, when the cross-section table lacks
        ' LBank or RBank columns, so processing continues and later bank lookups find no rows.
        Dim banks As Layer = CreateBanks(layerpath, xs)
        If banks Is Nothing Then Return Nothing


        ' Fills xsReferences as a side effect; CreateTransitions walks that list, so this call
        ' must come before it.
        Dim junctions As Layer = CreateXSReferenceAndJunctions(layerpath, stream, xs, xsReferences)
        If junctions Is Nothing Then Return Nothing

        ' Returns Nothing after reporting to the status bar when a cross section has no matching
        ' reach, or lies too far from its reach; that aborts the whole computation here.
        Dim intersect As Layer = CreateXSStreamIntersections(layerpath, stream, xs)
        If intersect Is Nothing Then Return Nothing
        ' In debug mode the three intermediate layers are shown on the plot; otherwise they live
        ' only for this call.
        If SharedData.DebugMode Then
            plot.LayerAdd(banks, False, False, False)
            plot.LayerAdd(junctions, False, False, False)
            plot.LayerAdd(intersect, False, False, False)
        End If

        Dim transitions As Layer = CreateTransitions(plot, layerpath, stream, xs, banks, intersect, xsReferences)
        ' The shapefile path is the geometry file name plus a fixed suffix, so rerunning for the
        ' same geometry writes to the same file.
        Dim filename As String = geomFilename & ".transitions.shp"
        Dim message As String = ""
        ' A failed export returns Nothing, and the message text filled in by ExportFeatures is not
        ' shown.
        If Not SourceShapefile.ExportFeatures(transitions, filename, message) Then Return Nothing
        ' Copies the shared projection file so the exported shapefile carries the same coordinate
        ' system as the rest of the map.
        SourceShapefile.CopyPRJ(SharedData.SRSFilename, filename)

        ' The returned layer reads from the exported file rather than from the in-memory layer,
        ' and takes its name from it.
        Dim dataLayer As New Layer(transitions.Name)
        dataLayer.AddSource(New SourceShapefile(filename))
        dataLayer.AssureSourcesLoaded()
        plot.LayerAdd(dataLayer, False, False, False)

        plot.StatusMessageAdd("Creating transition lines...(Done " & utilForm.MillisecondsToString(System.Environment.TickCount - start) & ")", True)
        Return dataLayer
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted literal of a DataTable.Select
    ''' filter; for example O'Brien becomes O''Brien. Nothing passes through unchanged.
    ''' </summary>
    Private Shared Function EscapeFilterValue(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns the one row whose River and Reach match; zero or several matches both give Nothing,
    ''' so callers can't tell a missing reach from a duplicated one.
    ''' </summary>
    Shared Function FindRiverReach(ByVal dt As DataTable, ByVal River As String, ByVal Reach As String) As DataRow
        Dim rows() As DataRow = dt.Select("River='" & EscapeFilterValue(River) & "' AND Reach='" & EscapeFilterValue(Reach) & "'")
        If rows.Count = 1 Then
            Return rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same exact-one-match rule as FindRiverReach, with the river station added to the filter.
    ''' </summary>
    Shared Function FindRiverReachRiverStation(ByVal dt As DataTable, ByVal River As String, ByVal Reach As String, ByVal RiverStation As String) As DataRow
        Dim rows() As DataRow = dt.Select("River='" & EscapeFilterValue(River) & "' AND Reach='" & EscapeFilterValue(Reach) & "' AND RiverStation='" & EscapeFilterValue(RiverStation) & "'")
        If rows.Count = 1 Then
            Return rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Exact-one-match lookup on the Name column.
    ''' </summary>
    Shared Function FindName(ByVal dt As DataTable, ByVal name As String) As DataRow
        Dim rows() As DataRow = dt.Select("Name='" & EscapeFilterValue(name) & "'")
        If rows.Count = 1 Then
            Return rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Finds the bank point a cross section has at the given position ("LB" or "RB") in the banks
    ''' layer that CreateBanks builds.
    ''' </summary>
    Private Shared Function FindBankStation(ByVal bankdt As DataTable, ByVal xsid As Integer, ByVal position As String) As DataRow
        Dim rows() As DataRow = bankdt.Select("XSID='" & xsid.ToString & "' AND Position='" & EscapeFilterValue(position) & "'")
        If rows.Count = 1 Then
            Return rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Places two points on each cross section, at the fractions along the line given by its LBank
    ''' and RBank values, and tags each with the cross section's FID and its side.
    ''' </summary>
    Private Shared Function CreateBanks(ByVal layerpath As String, ByVal xs As Layer) As Layer

        Dim dataLayer As New Layer(layerpath & "\Banks")

        Dim xsDataTable As DataTable = xs.FeatureTable

        'Create data columns
        Dim dc_xsid As DataColumn = dataLayer.GetAttributeColumn("XSID", GetType(Integer))
        Dim dc_position As DataColumn = dataLayer.GetAttributeColumn(ProcessGeometry.sPosition, GetType(String))


        If xsDataTable.Columns.Contains("LBank") And xsDataTable.Columns.Contains("RBank") Then
            For Each xsrow As DataRow In xsDataTable.Rows
                ' The fractions are passed unchanged to PointAtFraction, so they are read as
                ' fractions of the polyline, not as stations.
                Dim polyline As Polyline = xs.GetFeature(xsrow)

                Dim fractionLB As Double = CDbl(xsrow("LBank"))
                Dim pointLB As PointOnPolyline = polyline.PointAtFraction(fractionLB)
                ' The row is added first and its attributes are set after, through the DataRow the
                ' point now holds.
                dataLayer.AddFeatureRow(pointLB)
                pointLB.DataRow("XSID") = xsrow("FID")
                pointLB.DataRow(sPosition) = "LB"

                Dim fractionRB As Double = CDbl(xsrow("RBank"))
                Dim pointRB As Point = polyline.PointAtFraction(fractionRB)
                dataLayer.AddFeatureRow(pointRB)
                pointRB.DataRow("XSID") = xsrow("FID")
                pointRB.DataRow(sPosition) = "RB"
            Next
        End If

        Return dataLayer

    End Function
    ''' <summary>
    ''' Pairs consecutive cross sections within each reach, and pairs the last cross section of a
    ''' reach with the first of each reach that starts where it ends. For example, if reach 0 holds
    ''' cross-section FIDs 0,1,2 and reach 1 holds 3,4, the pairs are (0,1), (1,2) and (3,4); if
    ''' reach 0 ends where reach 1 starts, the junction adds (2,3).
    ''' </summary>
    Private Shared Function CreateXSReferenceAndJunctions(ByVal layerpath As String, ByVal stream As Layer, ByVal xs As Layer, ByVal XSReferences As List(Of xsReference)) As Layer

        'Create Junctions
        Dim riverDataTable As DataTable = stream.FeatureTable
        ' Arrays indexed by a reach's FID, so the stream FIDs must run 0 to row count minus 1. RDS
        ' keeps each reach's first cross section in table order and RUS keeps its last.
        Dim RDS As Integer() = New Integer(0 To riverDataTable.Rows.Count - 1) {}
        Dim RUS As Integer() = New Integer(0 To riverDataTable.Rows.Count - 1) {}

        Dim xsDataTable As DataTable = xs.FeatureTable
        Dim prevrow As DataRow = Nothing
        ' Walks the rows in table order, so each reach's cross sections must be contiguous; a
        ' reach that shows up twice gets its RDS and RUS entries overwritten.
        For Each row As DataRow In xsDataTable.Rows
            If prevrow Is Nothing Then
                Dim xsreach As DataRow = FindRiverReach(riverDataTable, row.Item(ProcessGeometry.sRiver), row.Item(ProcessGeometry.sReach))
                RDS(xsreach("FID")) = row("FID")
            Else
                ' Same river and reach as the previous row means the two form an
                ' upstream/downstream pair, with the earlier row upstream.
                If row(ProcessGeometry.sRiver) = prevrow(ProcessGeometry.sRiver) AndAlso _
                   row(ProcessGeometry.sReach) = prevrow(ProcessGeometry.sReach) Then
                    Dim xr As xsReference
                    xr.xsus = prevrow("FID")
                    xr.xsds = row("FID")
                    XSReferences.Add(xr)
                Else
                    ' A change of reach closes the previous reach (its last cross section goes to
                    ' RUS) and opens the new one (its first goes to RDS).
                    Dim xsreach As DataRow = FindRiverReach(riverDataTable, prevrow(ProcessGeometry.sRiver), prevrow(ProcessGeometry.sReach))
                    RUS(xsreach("FID")) = prevrow("FID")

                    xsreach = FindRiverReach(riverDataTable, row(ProcessGeometry.sRiver), row(ProcessGeometry.sReach))
                    RDS(xsreach("FID")) = row("FID")
                End If
            End If
            prevrow = row
        Next
        ' The loop never closes the final reach, so it is closed here from the last row seen.
        Dim xsreachlast As DataRow = FindRiverReach(riverDataTable, prevrow(ProcessGeometry.sRiver), prevrow(ProcessGeometry.sReach))
        RUS(xsreachlast("FID")) = prevrow("FID")

        Dim dataLayer As New Layer(layerpath & "\Junctions")

        'Create data table
        Dim dataTable As DataTable = dataLayer.FeatureTable
        Dim dataColumn_US As DataColumn = dataLayer.GetAttributeColumn("Streams Up", GetType(String))
        Dim dataColumn_DN As DataColumn = dataLayer.GetAttributeColumn("Streams Dn", GetType(String))
        Dim dataColumn_DNA As DataColumn = dataLayer.GetAttributeColumn("Streams DnArray", GetType(Integer()))

        'Find junction points
        Dim A As DataRow
        Dim B As DataRow
        ' Checks every ordered pair of distinct reaches; a junction exists where A's last point
        ' lies at B's first point in XY.
        For Each A In riverDataTable.Rows
            Dim LinesA As Polyline = stream.GetFeature(A)
            For Each B In riverDataTable.Rows
                If Not (A Is B) Then
                    Dim LinesB As Polyline = stream.GetFeature(B)
                    If LinesA.LastPointM.EqualXY(LinesB.FirstPointM) Then
                        ' Reaches meeting at the same point share one junction row, which is
                        ' reused rather than duplicated.
                        Dim jrow As DataRow = dataLayer.FindFeatureXY(LinesA.LastPointM)
                        If jrow Is Nothing Then
                            jrow = dataLayer.AddFeatureRow(LinesA.LastPointM)
                        End If

                        'A runs to B
                        If IsDBNull(jrow(dataColumn_US.ColumnName)) Then jrow(dataColumn_US.ColumnName) &= ""
                        If IsDBNull(jrow(dataColumn_DN.ColumnName)) Then jrow(dataColumn_DN.ColumnName) &= ""

                        ' The label comes from the stream table's second column by position, not
                        ' by name.
                        Dim US As String = A.Item(1).ToString
                        Dim usLabels() As String = jrow(dataColumn_US.ColumnName).Split(",")
                        If Not usLabels.Contains(US) Then
                            ' A non-zero length counts as True, so a separator goes in only before
                            ' the second and later labels.
                            If jrow(dataColumn_US.ColumnName).length Then jrow(dataColumn_US.ColumnName) &= ", "
                            jrow(dataColumn_US.ColumnName) &= US
                        End If
                        Dim DS As String = B.Item(1).ToString
                        Dim dsLabels() As String = jrow(dataColumn_DN.ColumnName).Split(",")
                        If Not dsLabels.Contains(DS) Then
                            If jrow(dataColumn_DN.ColumnName).length Then jrow(dataColumn_DN.ColumnName) &= ", "
                            jrow(dataColumn_DN.ColumnName) &= DS
                        End If

                        ' Links the last cross section of A to the first of B; pairs found here
                        ' follow the within-reach pairs in the list.
                        Dim xr As xsReference
                        xr.xsus = RUS(A("FID"))
                        xr.xsds = RDS(B("FID"))
                        XSReferences.Add(xr)
                    End If
                End If
            Next
        Next


        Return dataLayer
    End Function
    ''' <summary>
    ''' Produces one point per cross section, in cross-section row order, where the cross section
    ''' crosses its own reach. CreateTransitions reads these rows by the same index as the cross
    ''' sections.
    ''' </summary>
    Private Shared Function CreateXSStreamIntersections(ByVal layerpath As String, ByVal river As Layer, ByVal xs As Layer) As Layer

        Dim dataLayer As New Layer(layerpath & "\Stream Intersections")
        ' Used as a fraction of the cross-section length, not as a distance: a 500-long cross
        ' section gives a limit of 50.
        Dim offset_inches As Double = 0.1

        Dim riverDataTable As DataTable = river.FeatureTable

        Dim xsdt As DataTable = xs.FeatureTable
        For Each xsdr As DataRow In xsdt.Rows
            Dim xspolyline As Polyline = xs.GetFeature(xsdr)
            Dim intersectpoint As PointIntersect = Nothing

            Dim rivRchdr As DataRow = FindRiverReach(riverDataTable, xsdr(ProcessGeometry.sRiver), xsdr(ProcessGeometry.sReach))
            If rivRchdr Is Nothing Then
                Dim plot As Plot = SharedData.RasMapper.Plot

                plot.StatusMessageAdd("Error River for XS was not found", False)
                plot.StatusMessageAdd("XS is on:", False)
                plot.StatusMessageAdd("   River: " & xsdr(ProcessGeometry.sRiver), False)
                plot.StatusMessageAdd("   Reach: " & xsdr(ProcessGeometry.sReach), False)
                plot.StatusMessageAdd("   River Station: " & xsdr(ProcessGeometry.sRiverStation), False)
                Return Nothing
            End If
            Dim rivpolyline As Polyline = river.GetFeature(rivRchdr)
            ' The returned point records where it lies on the cross section and on the reach;
            ' CreateTransitions uses the reach side.
            intersectpoint = xspolyline.Intersects(rivpolyline)

            ' With no crossing, a reach that ends near the cross section is still accepted, by
            ' snapping that reach end onto the cross section.
            If intersectpoint Is Nothing Then
                Dim distToXsFirst As Double = xspolyline.DistanceToPoint(rivpolyline.FirstPointM)
                Dim distToXsLast As Double = xspolyline.DistanceToPoint(rivpolyline.LastPointM)
                Dim maxDist As Double = xspolyline.Length * offset_inches

                ' Both reach ends beyond the limit is an error: it is reported and the whole layer
                ' is abandoned.
                If distToXsFirst > maxDist And distToXsLast > maxDist Then
                    Dim plot As Plot = SharedData.RasMapper.Plot

                    plot.StatusMessageAdd("Error XS-River intersection was not found", False)
                    plot.StatusMessageAdd("XS is on:", False)
                    plot.StatusMessageAdd("   River: " & xsdr(ProcessGeometry.sRiver), False)
                    plot.StatusMessageAdd("   Reach: " & xsdr(ProcessGeometry.sReach), False)
                    plot.StatusMessageAdd("   River Station: " & xsdr(ProcessGeometry.sRiverStation), False)
                    Return Nothing
                Else
                    If distToXsFirst < distToXsLast Then
                        Dim nearest As PointOnPolyline = xspolyline.NearestPointOnPolyline(rivpolyline.FirstPointM)
                        ' The point on the reach is segment 0, fraction 0, which is the reach's
                        ' first vertex.
                        intersectpoint = New PointIntersect(nearest.X, nearest.Y, nearest.SegIndex, nearest.Fraction, 0, 0.0)
                    Else
                        Dim nearest As PointOnPolyline = xspolyline.NearestPointOnPolyline(rivpolyline.LastPointM)
                        ' The point on the reach is the last segment at fraction 1, which is the
                        ' reach's last vertex.
                        intersectpoint = New PointIntersect(nearest.X, nearest.Y, nearest.SegIndex, nearest.Fraction, rivpolyline.SegmentCount - 1, 1.0)
                    End If
                End If
            End If
            dataLayer.AddFeatureRow(intersectpoint)
        Next

        Return dataLayer
    End Function

    ''' <summary>
    ''' For each cross-section pair, builds a channel line between the two intersection points and
    ''' copies its shape onto the bank points and the cross-section end points. This writes five
    ''' rows per pair: Left, LB, Channel, RB, Right.
    ''' </summary>
    Private Shared Function CreateTransitions(ByVal plot As Plot, ByVal layerpath As String, ByVal streamLayer As Layer, ByVal xs As Layer, ByVal banks As Layer, ByVal intersect As Layer, ByVal XSReferences As List(Of xsReference)) As Layer

        Dim layername As String = layerpath & "\Transition Lines"
        ' A unique name keeps repeated runs from colliding with a layer already on the plot.
        layername = plot.LayerUniqueName(layername)

        Dim dataLayer As New Layer(layername)
        Dim dc_USRiver As DataColumn = dataLayer.GetAttributeColumn(ProcessGeometry.sUSRiver, GetType(String))
        Dim dc_USReach As DataColumn = dataLayer.GetAttributeColumn(ProcessGeometry.sUSReach, GetType(String))
        Dim dc_USRS As DataColumn = dataLayer.GetAttributeColumn(ProcessGeometry.sUSRS, GetType(String))
        Dim dc_DSRiver As DataColumn = dataLayer.GetAttributeColumn(ProcessGeometry.sDSRiver, GetType(String))
        Dim dc_DSReach As DataColumn = dataLayer.GetAttributeColumn(ProcessGeometry.sDSReach, GetType(String))
        Dim dc_DSRS As DataColumn = dataLayer.GetAttributeColumn(ProcessGeometry.sDSRS, GetType(String))
        Dim dc_Position As DataColumn = dataLayer.GetAttributeColumn(ProcessGeometry.sPosition, GetType(String))

        Dim streamDataTable As DataTable = streamLayer.FeatureTable
        Dim xsDataTable As DataTable = xs.FeatureTable
        Dim banksDataTable As DataTable = banks.FeatureTable
        Dim intersectDataTable As DataTable = intersect.FeatureTable

        ' Point-filter tolerance scales with the cross-section extent and has a floor: a DeltaXY
        ' of 50000 gives 0.05, while 200 would give 0.0002 and is raised to 0.001.
        Dim TOL As Double = xs.Extent.DeltaXY * 0.000001
        Dim MINTOL As Double = 0.001
        If TOL < MINTOL Then TOL = MINTOL

        plot.ProgressUpdate(0.0)

        For i As Integer = 0 To XSReferences.Count - 1
            ' An empty reference list skips the loop, so the division never has a zero count.
            plot.ProgressUpdate(i / XSReferences.Count)

            Dim xr As xsReference = XSReferences(i)

            'Upstream
            Dim xsRowUS As DataRow = xsDataTable.Rows(xr.xsus)
            Dim xsPolyUS As Polyline = xs.GetFeature(xsRowUS)
            Dim rivRchUSdr As DataRow = FindRiverReach(streamDataTable, xsRowUS(ProcessGeometry.sRiver), xsRowUS(ProcessGeometry.sReach))
            Dim rch As Polyline = streamLayer.GetFeature(rivRchUSdr)

            'Downstream
            Dim xsRowDN As DataRow = xsDataTable.Rows(xr.xsds)
            Dim xsPolyDN As Polyline = xs.GetFeature(xsRowDN)
            Dim rivRchDNdr As DataRow = FindRiverReach(streamDataTable, xsRowDN(ProcessGeometry.sRiver), xsRowDN(ProcessGeometry.sReach))
            Dim reachPolylineDN As Polyline = streamLayer.GetFeature(rivRchDNdr)

            'Bank stations
            Dim banksDR_USLT As PointOnPolyline = FindBankStation(banksDataTable, xsRowUS("FID"), "LB").Item("Feature")
            Dim banksDR_USRT As PointOnPolyline = FindBankStation(banksDataTable, xsRowUS("FID"), "RB").Item("Feature")
            Dim banksDR_DNLT As PointOnPolyline = FindBankStation(banksDataTable, xsRowDN("FID"), "LB").Item("Feature")
            Dim banksDR_DNRT As PointOnPolyline = FindBankStation(banksDataTable, xsRowDN("FID"), "RB").Item("Feature")

            'Intersect row US and DN
            Dim usintersectpoint As PointIntersect = intersectDataTable.Rows(xr.xsus).Item("Feature")
            Dim dnintersectpoint As PointIntersect = intersectDataTable.Rows(xr.xsds).Item("Feature")

            'Transition
            Dim sectionline As Polyline = Nothing
            ' Reference equality works because both rows come from Select on the same table;
            ' within a reach the channel follows the reach itself.
            If rivRchUSdr Is rivRchDNdr Then
                sectionline = rch.LineSection(usintersectpoint.BPointOnPolyline, dnintersectpoint.BPointOnPolyline)
            Else
                ' Across a junction the two points are on different reaches, so a straight
                ' two-point line stands in for the channel.
                Dim pnts(0 To 1) As Point
                pnts(0) = usintersectpoint.BPointOnPolyline
                pnts(1) = dnintersectpoint.BPointOnPolyline
                sectionline = New Polyline(pnts)
            End If

            ' Drops near-duplicate points, so that short reach sections don't give degenerate
            ' segments.
            sectionline = sectionline.FilterXY(TOL)

            ' The chord from the channel line's first point to its last point; each affine below
            ' maps this chord onto another upstream-to-downstream segment.
            Dim stlxf As Segment = sectionline.SegmentFirstToLast

            'Transform xs to bank stations
            Dim txform_LB As New Affine(stlxf, New Segment(banksDR_USLT, banksDR_DNLT))
            Dim txform_RB As New Affine(stlxf, New Segment(banksDR_USRT, banksDR_DNRT))
            Dim lb As Polyline = sectionline.Transform(txform_LB)
            Dim rb As Polyline = sectionline.Transform(txform_RB)

            'Transform xs to Extremities
            Dim txform_FT As New Affine(stlxf, New Segment(xsPolyUS.FirstPointM, xsPolyDN.FirstPointM))
            Dim txform_LT As New Affine(stlxf, New Segment(xsPolyUS.LastPointM, xsPolyDN.LastPointM))
            Dim ft As Polyline = sectionline.Transform(txform_FT)
            Dim lt As Polyline = sectionline.Transform(txform_LT)

            ' Rows are added in the order Left, LB, Channel, RB, Right; ComputeSurface matches
            ' them by Position, not by order.
            Dim dataRow_FT As DataRow = dataLayer.AddFeatureRow(ft)
            SetUSDSRowAttributes(dataRow_FT, xsRowUS(ProcessGeometry.sRiver), xsRowUS(ProcessGeometry.sReach), xsRowUS(ProcessGeometry.sRiverStation), _
                                             xsRowDN(ProcessGeometry.sRiver), xsRowDN(ProcessGeometry.sReach), xsRowDN(ProcessGeometry.sRiverStation), "Left")

            Dim dataRow_LB As DataRow = dataLayer.AddFeatureRow(lb)
            SetUSDSRowAttributes(dataRow_LB, xsRowUS(ProcessGeometry.sRiver), xsRowUS(ProcessGeometry.sReach), xsRowUS(ProcessGeometry.sRiverStation), _
                                             xsRowDN(ProcessGeometry.sRiver), xsRowDN(ProcessGeometry.sReach), xsRowDN(ProcessGeometry.sRiverStation), "LB")

            Dim dataRow_ch As DataRow = dataLayer.AddFeatureRow(sectionline)
            SetUSDSRowAttributes(dataRow_ch, xsRowUS(ProcessGeometry.sRiver), xsRowUS(ProcessGeometry.sReach), xsRowUS(ProcessGeometry.sRiverStation), _
                                             xsRowDN(ProcessGeometry.sRiver), xsRowDN(ProcessGeometry.sReach), xsRowDN(ProcessGeometry.sRiverStation), "Channel")

            Dim dataRow_RB As DataRow = dataLayer.AddFeatureRow(rb)
            SetUSDSRowAttributes(dataRow_RB, xsRowUS(ProcessGeometry.sRiver), xsRowUS(ProcessGeometry.sReach), xsRowUS(ProcessGeometry.sRiverStation), _
                                             xsRowDN(ProcessGeometry.sRiver), xsRowDN(ProcessGeometry.sReach), xsRowDN(ProcessGeometry.sRiverStation), "RB")

            Dim dataRow_LT As DataRow = dataLayer.AddFeatureRow(lt)
            SetUSDSRowAttributes(dataRow_LT, xsRowUS(ProcessGeometry.sRiver), xsRowUS(ProcessGeometry.sReach), xsRowUS(ProcessGeometry.sRiverStation), _
                                             xsRowDN(ProcessGeometry.sRiver), xsRowDN(ProcessGeometry.sReach), xsRowDN(ProcessGeometry.sRiverStation), "Right")


        Next

        Return dataLayer
    End Function
    ''' <summary>
    ''' For each cross section, finds the transition lines that start there, groups them by
    ''' downstream cross section, and for each complete group of five meshes the region between the
    ''' two cross sections into a TIN. It stores the Laplace-solved TIN, or the bare polygon when
    ''' meshing gives no triangles.
    ''' </summary>
    Public Shared Function ComputeSurface(ByVal plot As Plot, ByVal layerpath As String, ByVal xs As Layer, ByVal transitions As Layer) As Layer

        Dim start As Int32 = System.Environment.TickCount

        plot.StatusMessageAdd("Creating interpolation surface...", False)

        Dim layername As String = layerpath & "\Interpolation Surface"
        layername = SharedData.RasMapper.Plot.LayerUniqueName(layername)

        Dim dataLayer As New Layer(layername)
        ' The transitions layer may be backed by the exported shapefile, so its sources are loaded
        ' before its table is read.
        transitions.AssureSourcesLoaded()
        Dim dc_USXSID As DataColumn = dataLayer.GetAttributeColumn(ProcessGeometry.sUSXSID, GetType(Integer))
        Dim dc_DSXSID As DataColumn = dataLayer.GetAttributeColumn(ProcessGeometry.sDSXSID, GetType(Integer))

        ' Same scaling as in CreateTransitions, but with a floor of 0.01 instead of 0.001.
        Dim TOL As Double = xs.Extent.DeltaXY * 0.000001
        Dim MINTOL As Double = 0.01
        If TOL < MINTOL Then TOL = MINTOL


        Dim xsDataTable As DataTable = xs.FeatureTable
        Dim transDataTable As DataTable = transitions.FeatureTable

        Dim TINwkr As New TINWorker

        plot.ProgressUpdate(0.0)

        For i As Integer = 0 To xsDataTable.Rows.Count - 1

            plot.ProgressUpdate(i / xsDataTable.Rows.Count)

            Dim xsRowUS As DataRow = xsDataTable.Rows(i)
            Dim river As String = xsRowUS(ProcessGeometry.sRiver)
            Dim reach As String = xsRowUS(ProcessGeometry.sReach)
            Dim rs As String = xsRowUS(ProcessGeometry.sRiverStation)

            'find downstream reaches connecting to this
            Dim rows() As DataRow = transDataTable.Select(ProcessGeometry.sUSRiver & "='" & EscapeFilterValue(river) & "' AND " & _
                                                          ProcessGeometry.sUSReach & "='" & EscapeFilterValue(reach) & "' AND " & _
                                                          ProcessGeometry.sUSRS & "='" & EscapeFilterValue(rs) & "'")

            Dim targetlist As New List(Of RiverReachRS)
            Dim target As RiverReachRS
            For Each tr As DataRow In rows
                target = New RiverReachRS(tr(ProcessGeometry.sDSRiver), tr(ProcessGeometry.sDSReach), tr(ProcessGeometry.sDSRS))
                ' Contains compares RiverReachRS by value across all three fields, so each
                ' downstream cross section is handled once.
                If Not targetlist.Contains(target) Then targetlist.Add(target)
            Next

            For Each item As RiverReachRS In targetlist

                ' A target with no unique matching cross section is skipped.
                Dim xsRowDN As DataRow = FindRiverReachRiverStation(xsDataTable, item.River, item.Reach, item.RiverStation)

                If xsRowDN IsNot Nothing Then
                    Dim queryriver As String = item.River
                    Dim queryreach As String = item.Reach
                    Dim queryrs As String = item.RiverStation

                    'Upstream XS
                    Dim polylineXSUS As Polyline = xs.GetFeature(xsRowUS)

                    'Downstream XS
                    Dim polylineXSDN As Polyline = xs.GetFeature(xsRowDN)

                    'Transitions
                    Dim tl_RightLT As Polyline = Nothing
                    Dim tl_LT As Polyline = Nothing
                    Dim tl_ch As Polyline = Nothing
                    Dim tl_RT As Polyline = Nothing
                    Dim tl_RightRT As Polyline = Nothing

                    ' Picks the five lines by Position; if a position repeats, the last matching
                    ' row wins.
                    For Each rowTrans As DataRow In rows
                        If rowTrans(ProcessGeometry.sDSRiver) = queryriver AndAlso _
                           rowTrans(ProcessGeometry.sDSReach) = queryreach AndAlso _
                           rowTrans(ProcessGeometry.sDSRS) = queryrs Then
                            If rowTrans(ProcessGeometry.sPosition) = "Left" Then
                                tl_RightLT = transitions.GetFeature(rowTrans)
                            ElseIf rowTrans(ProcessGeometry.sPosition) = "LB" Then
                                tl_LT = transitions.GetFeature(rowTrans)
                            ElseIf rowTrans(ProcessGeometry.sPosition) = "Channel" Then
                                tl_ch = transitions.GetFeature(rowTrans)
                            ElseIf rowTrans(ProcessGeometry.sPosition) = "RB" Then
                                tl_RT = transitions.GetFeature(rowTrans)
                            ElseIf rowTrans(ProcessGeometry.sPosition) = "Right" Then
                                tl_RightRT = transitions.GetFeature(rowTrans)
                            End If
                        End If
                    Next

                    ' All five lines are required; an incomplete group adds no surface row.
                    If tl_RightRT IsNot Nothing AndAlso _
                        tl_RT IsNot Nothing AndAlso _
                        tl_ch IsNot Nothing AndAlso _
                        tl_LT IsNot Nothing AndAlso _
                        tl_RightLT IsNot Nothing Then
                        'Edge Points
                        Dim us_PB_RightLT As PointOnPolyline = polylineXSUS.NearestPointOnPolyline(tl_LT.FirstPointM)
                        Dim us_PB_LT As PointOnPolyline = polylineXSUS.NearestPointOnPolyline(tl_ch.FirstPointM)
                        Dim us_PB_ch As PointOnPolyline = polylineXSUS.NearestPointOnPolyline(tl_RT.FirstPointM)
                        Dim ds_PB_RightLT As PointOnPolyline = polylineXSDN.NearestPointOnPolyline(tl_LT.LastPointM)
                        Dim ds_PB_LT As PointOnPolyline = polylineXSDN.NearestPointOnPolyline(tl_ch.LastPointM)
                        Dim ds_PB_ch As PointOnPolyline = polylineXSDN.NearestPointOnPolyline(tl_RT.LastPointM)

                        'Links
                        Dim LINK_LT As Polyline = polylineXSUS.LineSection_Start(us_PB_RightLT)
                        Dim LINK_ch As Polyline = polylineXSUS.LineSection(us_PB_RightLT, us_PB_LT)
                        Dim LINK_RT As Polyline = polylineXSUS.LineSection(us_PB_LT, us_PB_ch)
                        Dim LINK_RightRT As Polyline = polylineXSUS.LineSection_End(us_PB_ch)

                        Dim LINKOLD_LT As Polyline = polylineXSDN.LineSection_Start(ds_PB_RightLT)
                        Dim LINKOLD_ch As Polyline = polylineXSDN.LineSection(ds_PB_RightLT, ds_PB_LT)
                        Dim LINKOLD_RT As Polyline = polylineXSDN.LineSection(ds_PB_LT, ds_PB_ch)
                        Dim LINKOLD_RightRT As Polyline = polylineXSDN.LineSection_End(ds_PB_ch)


                        'Filter points within tolerance
                        LINK_LT = LINK_LT.FilterXY(TOL)
                        LINK_ch = LINK_ch.FilterXY(TOL)
                        LINK_RT = LINK_RT.FilterXY(TOL)
                        LINK_RightRT = LINK_RightRT.FilterXY(TOL)

                        LINKOLD_LT = LINKOLD_LT.FilterXY(TOL)
                        LINKOLD_ch = LINKOLD_ch.FilterXY(TOL)
                        LINKOLD_RT = LINKOLD_RT.FilterXY(TOL)
                        LINKOLD_RightRT = LINKOLD_RightRT.FilterXY(TOL)

                        'Add Z values to XS
                        LINK_LT = LINK_LT.SetLinearZM(1, 1, -2, -1)
                        LINK_ch = LINK_ch.SetLinearZM(1, 1, -1, 0)
                        LINK_RT = LINK_RT.SetLinearZM(1, 1, 0, 1)
                        LINK_RightRT = LINK_RightRT.SetLinearZM(1, 1, 1, 2)

                        LINKOLD_LT = LINKOLD_LT.SetLinearZM(0, 0, -2, -1)
                        LINKOLD_ch = LINKOLD_ch.SetLinearZM(0, 0, -1, 0)
                        LINKOLD_RT = LINKOLD_RT.SetLinearZM(0, 0, 0, 1)
                        LINKOLD_RightRT = LINKOLD_RightRT.SetLinearZM(0, 0, 1, 2)

                        'Add Z value to transitions
                        tl_ch = tl_ch.SetLinearZM(1, 0, 0, 0)
                        tl_LT = tl_LT.SetSingleZM(Double.NaN, -1)
                        tl_RT = tl_RT.SetSingleZM(Double.NaN, 1)
                        tl_RightLT = tl_RightLT.SetSingleZM(Double.NaN, -2)
                        tl_RightRT = tl_RightRT.SetSingleZM(Double.NaN, 2)


                        ' The ring goes down the Left line, along the downstream cross section,
                        ' back up the reversed Right line, then along the reversed upstream
                        ' pieces. It ends at the upstream start where the Left line began, which
                        ' closes the loop.
                        Dim parts(0 To 9) As Points
                        parts(0) = tl_RightLT
                        parts(1) = LINKOLD_LT
                        parts(2) = LINKOLD_ch
                        parts(3) = LINKOLD_RT
                        parts(4) = LINKOLD_RightRT
                        parts(5) = tl_RightRT.Reverse
                        parts(6) = LINK_RightRT.Reverse
                        parts(7) = LINK_RT.Reverse
                        parts(8) = LINK_ch.Reverse
                        parts(9) = LINK_LT.Reverse
                        Dim holeH As Polygon = New Polygon(parts)


                        'Interpolate main channel Z
                        Dim linesUS As New List(Of Polyline)
                        linesUS.Add(tl_LT)
                        linesUS.Add(tl_ch)
                        linesUS.Add(tl_RT)

                        'Strive for no triangle edge greater than 1/2 depth
                        'Strive for no more than 8 triangles between xs's

                        Dim maxArea As Double = utilMath.Max3(tl_ch.Length / 2, polylineXSUS.Length / 8, polylineXSDN.Length / 8)
                        Dim minAngle As Double = 0.1
                        Dim tin As TIN = TINwkr.DelaunayTIN(holeH, linesUS, Nothing, maxArea, minAngle)
                        Dim tinz As Feature = tin
                        ' A failed or empty mesh still yields a row, holding the polygon without a
                        ' solved surface.
                        If (tin Is Nothing) OrElse (tin.TriangleCount = 0) Then
                            tinz = holeH
                        Else
                            tinz = tin.SolveLaplaceZM
                        End If
                        Dim newrow As DataRow = dataLayer.AddFeatureRow(tinz)

                        ' The stored FIDs tie each surface piece to its upstream and downstream
                        ' cross sections.
                        newrow(ProcessGeometry.sUSXSID) = xsRowUS("FID")
                        newrow(ProcessGeometry.sDSXSID) = xsRowDN("FID")


                    End If

                End If
            Next

        Next

        plot.StatusMessageAdd("Creating interpolation surface...(Done " & utilForm.MillisecondsToString(System.Environment.TickCount - start) & ")", True)

        Return dataLayer
    End Function


    ''' <summary>
    ''' Attribute column names shared by the layers built here; CreateTransitions writes the US, DS
    ''' and Position fields and ComputeSurface filters on them.
    ''' </summary>
    Public Const sRiver As String = "River"
    Public Const sReach As String = "Reach"
    Public Const sRiverStation As String = "RiverStation"

    Public Const sUSRiver As String = "USRiver"
    Public Const sUSReach As String = "USReach"
    Public Const sUSRS As String = "USRS"
    Public Const sDSRiver As String = "DSRiver"
    Public Const sDSReach As String = "DSReach"
    Public Const sDSRS As String = "DSRS"
    Public Const sPosition As String = "Position"
    Public Const sUSXSID As String = "USXSID"
    Public Const sDSXSID As String = "DSXSID"
    ''' <summary>
    ''' Writes the upstream and downstream identity and the position label onto one transition row.
    ''' </summary>
    Private Shared Sub SetUSDSRowAttributes(ByVal row As DataRow, ByVal USRiver As String, ByVal USReach As String, ByVal USRS As String, ByVal DSRiver As String, ByVal DSReach As String, ByVal DSRS As String, ByVal Position As String)
        row(sUSRiver) = USRiver
        row(sUSReach) = USReach
        row(sUSRS) = USRS
        row(sDSRiver) = DSRiver
        row(sDSReach) = DSReach
        row(sDSRS) = DSRS
        row(sPosition) = Position
    End Sub


    ''' <summary>
    ''' An upstream and a downstream cross-section FID forming one pair.
    ''' </summary>
    Private Structure xsReference
        Dim xsus, xsds As Integer
    End Structure

    ''' <summary>
    ''' River, reach and station key for a cross section; its default value equality lets
    ''' List.Contains remove duplicate targets.
    ''' </summary>
    Public Structure RiverReachRS
        Public River As String
        Public Reach As String
        Public RiverStation As String
        Public Sub New(ByVal aRiver As String, ByVal aReach As String, ByVal aRiverStation As String)
            River = aRiver
            Reach = aReach
            RiverStation = aRiverStation
        End Sub
    End Structure

End Class
