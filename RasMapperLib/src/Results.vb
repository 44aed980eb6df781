Imports System.Xml
Imports System.IO

Public Class Results

    Public Const sResult As String = "Result"

    ''' <summary>
    ''' Fills the Result column of every cross-section row, and of every storage-area row when sa is
    ''' given. BuildSeedMask and FillSurfaceAreaWithResults read these values, so this must run
    ''' first.
    ''' </summary>
    Public Sub GetResults(ByVal doc As Xml.XmlDocument, ByVal profile As String, ByVal variableKey As String, ByVal xs As Layer, ByVal sa As Layer)
        'setup... get the results nodes from doc

        Dim resultsnode As XmlElement = doc.DocumentElement.SelectSingleNode("Results")
        ' The row loop below reads and assigns the Result column, so it is requested here first
        ' with the FractionValueTable type the rows hold.
        xs.GetAttributeColumn(sResult, GetType(FractionValueTable))
        Dim river As String
        Dim reach As String
        Dim rs As String
        Dim xpath As String
        Dim xsresultsnode As XmlNode
        Dim profileNode As XmlNode
        Dim xsrows As DataRowCollection = xs.FeatureTable.Rows
        Dim sarows As DataRowCollection
        Dim sresultsNode As XmlNode
        Dim saresultsNode As XmlNode
        Dim sadatanode As XmlNode
        Dim value As Single
        Dim id As String

        'inspect each row of the xs featuretable
        For Each xsrow As DataRow In xsrows
            'get corresponding xs attribute node
            river = xsrow.Item("River")
            reach = xsrow.Item("Reach")
            rs = xsrow.Item("RiverStation")
            ' The river, reach and station values are placed in the XPath as they are. Every
            ' cross-section row must have a matching xs node and Profile node, or the
            ' SelectSingleNode calls below get Nothing and the next call on it throws.
            xpath = "xs[River='" & river & "' and Reach='" & reach & "' and RiverStation='" & rs & "']"
            xsresultsnode = resultsnode.SelectSingleNode(xpath)
            xpath = "Profile[Name='" & profile & "']"
            profileNode = xsresultsnode.SelectSingleNode(xpath)

            'load values into xsrow
            If IsDBNull(xsrow.Item(sResult)) Then xsrow.Item(sResult) = New FractionValueTable
            ' Item returns Object, so ReadTable is bound at run time against whatever the cell
            ' holds.
            xsrow.Item(sResult).ReadTable(profileNode, variableKey)
        Next

        'inspect each row of the sa featuretable
        If sa IsNot Nothing Then
            sa.GetAttributeColumn(sResult, GetType(Single))
            sarows = sa.FeatureTable.Rows
            Dim name As String
            For Each sarow As DataRow In sarows
                'get corresponding sa attribute node
                name = sarow.Item("Name")
                id = "sa[Name='" & name & "']"
                saresultsNode = resultsnode.SelectSingleNode(id)
                'if there are no results, set the value to 0
                id = "Profile[Name='" & profile & "']"
                ' A missing sa node or Profile node throws on the next call. Only a missing
                ' variable node falls back to 0.
                sadatanode = saresultsNode.SelectSingleNode(id)
                sresultsNode = sadatanode.SelectSingleNode(variableKey)
                If sresultsNode Is Nothing Then
                    value = 0
                Else
                    ' If the text does not parse, TryParse sets value to 0, so a bad number reads
                    ' the same as no result.
                    Single.TryParse(sresultsNode.InnerText, value)
                End If
                'put value into sarow (0 value indicates no result for variableKey)
                sarow.Item(sResult) = value

            Next
        End If

    End Sub

    Public Sub ComputeDepthAndFloodplain(ByVal plot As Plot, ByVal profilefolder As String,
                                         ByVal river As Layer, ByVal xs As Layer, ByVal levee As Layer,
                                         ByVal sa As Layer, ByVal surface As Layer, ByVal terrain As Layer,
                                         ByVal gw As GridWorker, ByVal depthLayer As Layer, ByVal floodplainLayer As Layer, ByVal encroachmentLayer As Layer)
        'compose cells in the terrain featureset with depth grids

        'ensure the directory exists
        If Not Directory.Exists(profilefolder) Then Directory.CreateDirectory(profilefolder)

        plot.ProgressUpdate(0)
        Dim progress As Single = 0
        Dim increment As Single = 0
        ' Guards the division when there are no terrain rows. Each grid adds 1+1+2+5+1 = 10
        ' increments of 0.1/n, which totals 1/n. With 4 grids the increment is 0.025 and each grid
        ' advances progress by 0.25.
        If terrain.FeatureTable.Rows.Count <> 0 Then increment = 0.1 / terrain.FeatureTable.Rows.Count

        'draw a depth grid for each feature
        Dim feature As Feature
        For Each row As DataRow In terrain.FeatureTable.Rows
            feature = terrain.GetFeature(row)
            If TypeOf feature Is Grid Then
                Dim g As Grid = feature
                ' Named by the terrain FID, for example FID 3 gives Depth3.flt. Running the same
                ' profile again reuses the same names.
                Dim filename As String = profilefolder & "\Depth" & row.Item("FID").ToString & ".flt"

                'prep gridworker for a new grid
                gw.StartNewGrid(filename, g)

                progress += increment
                plot.ProgressUpdate(progress)

                'fill gridworker with water surface at results
                FillSurfaceAreaWithResults(gw, xs, sa, surface)

                ' Runs after the water surface is filled and before the levee cells and terrain
                ' are applied.
                CreateEncroachmentGrids(gw, xs, surface, encroachmentLayer)

                'set grid cells with levee data to gridworker.nodatavalue so that they are not used as seed cells
                If levee IsNot Nothing Then gw.PolylineDrawLayerSetHigherToUndefined(levee, gw.NoDataValue)

                'convert water surface elevations to depths
                gw.Subtract(g)

                progress += increment
                plot.ProgressUpdate(progress)

                'use the riverine model results to build a mask for the grid
                BuildSeedMask(gw, river, xs, sa)

                'remove cells that would yield a depth < epsilon if seeding began at that cell 
                gw.FilterGridCellsOutsideMask(Single.MaxValue, Single.Epsilon)

                progress += 2 * increment
                plot.ProgressUpdate(progress)

                'flood fill the mask using the depth grid
                gw.ContourBand(floodplainLayer, Double.MaxValue, Single.Epsilon)

                progress += 5 * increment
                plot.ProgressUpdate(progress)

                'split grid cells into those that were flooded and those that were flooded but not decendents of a seed cell
                'this is to account for water potentially running uphill to a part of terrain that would not be flooded if the 
                'water were at the same elevation at the edge of the lowest ajacent terrain.
                gw.Filter(Single.MaxValue, Single.Epsilon)

                gw.Finish()
                ' The grid is added to the layer only after Finish.
                depthLayer.AddSource(New SourceGrid(filename))

                progress += increment
                plot.ProgressUpdate(progress)
            End If
        Next

        plot.ProgressUpdate(1)

    End Sub

    Private Sub CreateEncroachmentGrids(ByVal gw As GridWorker, ByVal xs As Layer, ByVal surface As Layer, ByVal encroachmentLayer As Layer)

    End Sub

    ''' <summary>
    ''' Starts a new mask, then marks river lines, storage-area polygons and the wetted part of each
    ''' cross section. Each xs row's Result must already hold a FractionValueTable, or the cast on
    ''' the Result cell fails.
    ''' </summary>
    Private Sub BuildSeedMask(ByVal gw As GridWorker, ByVal river As Layer, ByVal xs As Layer, ByVal sa As Layer)
        gw.StartMask()
        Dim feature As Feature

        'draw lines from river
        For Each row As DataRow In river.FeatureTable.Rows
            feature = river.GetFeature(row)
            If TypeOf feature Is Polyline Then
                Dim pl As Polyline = feature
                gw.PolylineSetup(pl)
                gw.PolylineMaskDraw(True)
            End If
        Next
        'fill surface area fillpolygons
        If sa IsNot Nothing Then
            For Each row As DataRow In sa.FeatureTable.Rows
                feature = sa.GetFeature(row)
                If TypeOf feature Is Polygon Then
                    Dim poly As Polygon = feature
                    ' The polygon is filled only when PolygonSetup returns True.
                    If gw.PolygonSetup(poly) Then gw.PolygonMaskFill(True)
                End If
            Next
        End If
        'draw any missing lines from xs ( could happen if xs is cut while water is still less than one of the the cross sections in the river)
        Dim result As FractionValueTable
        Dim xsline As Polyline
        Dim s As PointOnPolyline
        Dim e As PointOnPolyline
        For Each row As DataRow In xs.FeatureTable.Rows
            feature = xs.GetFeature(row)
            If TypeOf feature Is Polyline Then
                Dim pl As Polyline = feature
                result = row.Item(sResult)
                ' WSLeft and WSRight are fractions along the cross section. Only the wetted
                ' stretch between them is drawn.
                s = pl.PointAtFraction(result.WSLeft)
                e = pl.PointAtFraction(result.WSRight)
                xsline = pl.LineSection(s, e)

                gw.PolylineSetup(xsline)
                gw.PolylineMaskDraw(True)

            End If
        Next
        'zero out any mask cells that are not adjacent to a mask cell already
        gw.FilterMaskByGrid(Single.MaxValue, 0.0#)
        gw.SeedFillMaskByGrid(Single.MaxValue, 0.0#)

    End Sub

    ''' <summary>
    ''' Each output grid is named by the variable key and the depth row's FID, so it pairs with the
    ''' depth grid of the same FID. Progress per grid is 2+5+3 = 10 increments, which totals 1/n.
    ''' </summary>
    Public Sub ComputeVariableGrid(ByVal plot As Plot, ByVal profilefolder As String, ByVal variable As String, ByVal variablekey As String,
                                   ByVal xs As Layer, ByVal sa As Layer, ByVal surface As Layer, ByVal depth As Layer,
                                   ByVal gw As GridWorker, ByVal variableLayer As Layer)
        'for existing pathes, makes a variable grid for the terrain

        Dim ticks As Integer = Environment.TickCount
        plot.StatusMessageAdd("    " & variable & " ... ", False)

        plot.ProgressUpdate(0)
        Dim progress As Single = 0

        'if there are no results, the increment stays at 0
        Dim increment As Single
        ' With no depth rows the loop never runs, so leaving increment at 0 has no effect.
        If depth.FeatureTable.Rows.Count = 0 Then
        Else
            increment = 0.1 / depth.FeatureTable.Rows.Count
        End If

        'ensure the directory exists
        If Not Directory.Exists(profilefolder) Then Directory.CreateDirectory(profilefolder)

        'create a grid for each depth grid
        Dim feature As Feature
        For Each row As DataRow In depth.FeatureTable.Rows
            feature = depth.GetFeature(row)
            If TypeOf feature Is Grid Then
                Dim g As Grid = feature
                Dim filename As String = profilefolder & "\" & variablekey & row.Item("FID").ToString & ".flt"

                'prep gridworker for a new grid
                gw.StartNewGrid(filename, g)

                progress += 2 * increment
                plot.ProgressUpdate(progress)

                'fill gridworker with water surface at results
                FillSurfaceAreaWithResults(gw, xs, sa, surface)

                progress += 5 * increment
                plot.ProgressUpdate(progress)

                'trims a variable grid to the extent of a provided grid
                gw.TrimToGrid(g)

                gw.Finish()
                variableLayer.AddSource(New SourceGrid(filename))

                progress += 3 * increment
                plot.ProgressUpdate(progress)
            End If
        Next

        plot.StatusMessageAdd("    " & variable & " ... (Done " & utilForm.MillisecondsToString(Environment.TickCount - ticks) & ")", True)

    End Sub

    Private Structure TriangleStartColEndCol
        Public triangle As Integer
        Public startCol As Integer
        Public endCol As Integer
    End Structure

    ''' <summary>
    ''' Writes an interpolated value into every cell covered by a TIN triangle, then fills each
    ''' storage-area polygon with its single result.
    ''' </summary>
    Private Sub FillSurfaceAreaWithResults(ByVal gw As GridWorker, ByVal xs As Layer, ByVal sa As Layer, ByVal surface As Layer)
        'NOT PARALLELIZABLE PER THREAD. EACH THREAD WOULD HAVE SOME CELLS NOT FILLED BECAUSE THE FILL COMMAND IS DONE WITHOUT LOOKING AT THE NEIGHBOR CELLS OF THE GRID.

        'surface area fills each triangle with results
        Dim TM As New TIN.TriangleFillStruct(gw.Rows, gw.Cols, gw.Extent)
        Dim nodataValue As Single = gw.NoDataValue
        Dim rowValue() As Single = gw.rowValue

        Dim colCenterX() As Double = gw.GridCentersX
        Dim rowCenterY() As Double = gw.GridCentersY

        'for each surface
        Dim feature As Feature
        Dim row As DataRow
        Dim ustreamXRSresults As FractionValueTable
        Dim dstreamXRSresults As FractionValueTable
        Dim ustreamXRSrow As DataRow
        Dim dstreamXRSrow As DataRow
        Dim ustreamXSID As Integer
        Dim dstreamXSId As Integer
        Dim ustreamLBank As Double
        Dim ustreamRBank As Double
        Dim dstreamLBank As Double
        Dim dstreamRBank As Double

        Dim x0 As Double
        Dim y0 As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim triangleIndex As Integer

        Dim r As Integer
        Dim minC As Integer
        Dim maxC As Integer
        Dim iUStreamV As Single
        Dim iDStreamV As Single
        Dim m As Double
        Dim uXRSFraction As Single
        Dim dXRSFraction As Single
        Dim rowCellValue As Single
        Dim originalCellValue As Single
        Dim c As Integer
        Dim mPlane As TIN.Plane
        Dim d As Double
        Dim iv As Double
        Dim encroachmentLimit As Single

        For Each row In surface.FeatureTable.Rows
            feature = surface.GetFeature(row)

            If TypeOf feature Is TIN Then
                Dim surfaceTin As TIN = feature

                'get results
                ustreamXSID = row.Item("USXSID")
                dstreamXSId = row.Item("DSXSID")

                ' USXSID and DSXSID are used as row positions in the xs table, not looked up as
                ' IDs.
                ustreamXRSrow = xs.FeatureTable.Rows(ustreamXSID)
                dstreamXRSrow = xs.FeatureTable.Rows(dstreamXSId)
                ustreamXRSresults = ustreamXRSrow.Item(sResult)
                dstreamXRSresults = dstreamXRSrow.Item(sResult)

                'continue only if both have results
                If ustreamXRSresults.ResultsExist AndAlso dstreamXRSresults.ResultsExist Then

                    'get bank stations
                    ustreamLBank = ustreamXRSrow.Item("LBank")
                    ustreamRBank = ustreamXRSrow.Item("RBank")
                    dstreamLBank = dstreamXRSrow.Item("LBank")
                    dstreamRBank = dstreamXRSrow.Item("RBank")

                    'for each triangle in the feature
                    For triangleIndex = 0 To surfaceTin.TriangleCount - 1
                        surfaceTin.TriangleXYs(triangleIndex, x0, y1, x1, y2, x2, y0)

                        TM.BeginLines()
                        TM.Line(x0, y1, x1, y2)
                        TM.Line(x1, y2, x2, y0)
                        TM.Line(x2, y0, x0, y1)

                        ' The row range is empty when the triangle covers no cell centres.
                        If TM.LineMinRow <= TM.LineMaxRow Then
                            mPlane = surfaceTin.TrianglePlane(triangleIndex)

                            For r = TM.LineMinRow To TM.LineMaxRow
                                If TM(r) Then
                                    d = TM.CellCenterY(r)
                                    minC = TM.LineMinCol(r)
                                    maxC = TM.LineMaxCol(r)
                                    ' Only columns minC to maxC are read and written back, so
                                    ' cells outside the triangle keep their values.
                                    gw.ReadRow(r, rowValue, minC, maxC)

                                    For c = minC To maxC
                                        iv = mPlane.Z(colCenterX(c), rowCenterY(r))
                                        ' iv is the upstream weight, clamped to 0..1. With iv
                                        ' 0.25, an upstream value of 10 and a downstream value of
                                        ' 12, the cell gets 0.25*10 + 0.75*12 = 11.5.
                                        If iv < 0 Then
                                            iv = 0.0#
                                        ElseIf iv > 1 Then
                                            iv = 1
                                        End If
                                        m = mPlane.M(colCenterX(c), rowCenterY(r))

                                        ' m runs from -1 to 1 between the banks. Beyond that is
                                        ' the overbank, and it is clamped to -2..2.
                                        If m < -2.0# Then
                                            m = -2.0#
                                        ElseIf m > 2.0# Then
                                            m = 2.0#
                                        End If

                                        'need to translate m to the up/dstream XRS's 
                                        'changing the depth to position in the XRS, reporting a value of v, then changing it back

                                        uXRSFraction = XSFraction(m, ustreamLBank, ustreamRBank)
                                        dXRSFraction = XSFraction(m, dstreamLBank, dstreamRBank)

                                        iUStreamV = ustreamXRSresults.Value(uXRSFraction)
                                        iDStreamV = dstreamXRSresults.Value(dXRSFraction)
                                        originalCellValue = iUStreamV * iv + iDStreamV * (1 - iv)

                                        'need to check if the cell is in the encroachment region of either xs
                                        'if it is, then set to undefined
                                        If m <= -1.0# Then
                                            If ustreamXRSresults.EncroachmentLeftExists AndAlso dstreamXRSresults.EncroachmentLeftExists Then
                                                encroachmentLimit = ustreamXRSresults.EncroachmentLeft * iv + dstreamXRSresults.EncroachmentLeft * (1 - iv)
                                                If m <= encroachmentLimit Then originalCellValue = nodataValue
                                            End If
                                        ElseIf m >= 1.0# Then
                                            If ustreamXRSresults.EncroachmentRightExists AndAlso dstreamXRSresults.EncroachmentRightExists Then
                                                encroachmentLimit = ustreamXRSresults.EncroachmentRight * iv + dstreamXRSresults.EncroachmentRight * (1 - iv)
                                                If m >= encroachmentLimit Then originalCellValue = nodataValue
                                            End If
                                        End If

                                        'apply the interpolated value to the grid cell
                                        rowCellValue = rowValue(c)
                                        ' Where triangles overlap or a value is already present,
                                        ' the larger value wins. A nodata cell is always replaced.
                                        If rowCellValue = nodataValue Then
                                            rowValue(c) = originalCellValue
                                        ElseIf rowCellValue < originalCellValue Then
                                            rowValue(c) = originalCellValue
                                        End If

                                    Next
                                    gw.WriteRow(r, rowValue, minC, maxC)
                                End If
                            Next
                        End If
                    Next
                End If

            End If
        Next

        'for each polygon surface area
        If sa IsNot Nothing Then
            ' Storage areas are filled after the TINs, using the one Single value GetResults
            ' stored per row.
            For Each row In sa.FeatureTable.Rows
                feature = sa.GetFeature(row)
                If TypeOf feature Is Polygon Then
                    Dim poly As Polygon = feature
                    If gw.PolygonSetup(poly) Then
                        gw.PolygonFill(row.Item(sResult))
                    End If
                End If
            Next
        End If

    End Sub

    Private Function XSFraction(ByVal m As Double, ByVal LBank As Double, ByVal RBank As Double) As Single

        'm is in (-2,2), outside (-1,1) extrapolation is required
        If m < -1.0# Then
            Return (2.0# + m) * LBank
        ElseIf m < 1.0# Then
            Return LBank + (RBank - LBank) * (m + 1.0#) / 2.0#
        Else
            Return RBank + (1.0# - RBank) * (m - 1.0#)
        End If

    End Function

End Class
