' Builds river edge lines from the river, cross-section and bank-line layers of the owning
' geometry and stores them as polylines in HDF. For each river, ComputeEdgeLines walks consecutive
' river/cross-section crossings. Between each pair of cross sections it picks a bank segment, or
' falls back to the river itself, and passes it to OffsetStreamLinesFactory, which yields points
' toward the start and toward the end of the cross sections. These points accumulate into two
' polylines per river. EnsureEdgeLines triggers this only when the layer is empty. A failure
' leaves the layer empty and unsaved.
Imports H5Assist
Imports ClipperLib
Imports Geospatial.GDALAssist

Imports H5Reader = H5Assist.H5Reader
Imports H5Writer = H5Assist.H5Writer

Public Class RASEdgeLines
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' Polylines are kept in the "Polyline" subgroup of this group, both on read and on write.
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/River Edge Lines"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Edge Lines"
        End Get
    End Property

    Public Sub New(geometry As RASGeometry)
        MyBase.New("Edge Lines", geometry.SourceFilename)
        Me.Geometry = geometry
    End Sub

    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

        HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polyline", False, False)

    End Sub

    ''' <summary>
    ''' The group is created first because the polyline dataset is written beneath it.
    ''' </summary>
    Protected Sub HDFSaveFeatureTable(ByVal hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

        hw.CreateGroup(HDFGroupName)

        HDF5Storage.WritePolylineFeatures(Me, hw, HDFGroupName & "/Polyline")

    End Sub

    Protected Overrides Sub LoadContextMenuItems(sender As Object, _
                                                e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
    End Sub


    ''' <summary>
    ''' Returns True without work when no recompute is needed. Otherwise it returns the result of
    ''' ComputeEdgeLines, which also saves by default.
    ''' </summary>
    Public Function EnsureEdgeLines() As Boolean
        If Me.NeedToRecompute Then
            Return Me.ComputeEdgeLines
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' A recompute is wanted only when cross sections exist, the geometry is not a result file and
    ''' this layer has no features. A layer that already holds lines, even stale ones, is never
    ''' rebuilt here.
    ''' </summary>
    Private Function NeedToRecompute() As Boolean

        Dim geom As RASGeometry = Me.Geometry

        If geom.XS.FeatureCount = 0 Then
            Return False
        ElseIf geom.IsResultFile Then
            Return False
        Else
            Return (Me.FeatureCount = 0)
        End If

    End Function

    ''' <summary>
    ''' Event-handler overload: runs the computation under a wait cursor and then replots,
    ''' discarding the Boolean result.
    ''' </summary>
    Private Sub ComputeEdgeLines(sender As Object, e As System.EventArgs)
        Using New WaitCursor(SharedData.RasMapper)
            Me.ComputeEdgeLines()
        End Using
        SharedData.RASMapperReplot(Nothing)
    End Sub

    Function ComputeEdgeLines(Optional save As Boolean = True) As Boolean
        Try
            ' The "LAYER=" and "PROGRESS=" lines go to standard output. Progress is the fraction
            ' of rivers started; with 4 rivers, the second writes 0.5.
            Console.WriteLine("LAYER=" & Name)

            Using New FeatureTableReloadSuppressor(Me)

                ' Clearing first makes a recompute replace the old lines instead of appending to
                ' them.
                Me.ResetFeatureTable()

                With Me.Geometry

                    Dim riv As RASRiver = .River
                    Dim xs As RASXS = .XS
                    Dim banks As RASBankLines = .BankLines

                    ' Bank lines must exist before XSIntersectBanks is read for each cross section
                    ' below.
                    banks.EnsureBankLines()

                    Dim xst As DataTable = xs.FeatureTable
                    Dim rivt As DataTable = riv.FeatureTable

                    ' If there are no cross sections or rivers, leave this layer empty.
                    If xst.Rows.Count = 0 Or rivt.Rows.Count = 0 Then
                        Return True
                    End If


                    ' The same tolerance filters points as they are appended, and twice its value
                    ' configures the offset factory.
                    Dim filterTol As Double = .FilterToleranceXY()

                    Dim fac As New OffsetStreamLinesFactory(filterTol * 2)

                    ' Buffers are reused across iterations. pt, ptRight and pA0 are output
                    ' targets, while leftPts and rightPts are cleared for each river.
                    Dim riverPtM As New PointMs
                    Dim pA0 As New PointMs
                    Dim pt As New PointMs
                    Dim ptRight As New PointMs
                    Dim leftPts As New PointMs
                    Dim rightPts As New PointMs

                    SharedData.ReportMessage("Computing Edge Lines", False, False)
                    Dim sw As New Stopwatch
                    sw.Start()


                    ' Each river contributes zero, one or two features: one per side that
                    ' collected points.
                    For ir As Integer = 0 To riv.FeatureCount - 1

                        Console.WriteLine("PROGRESS=" & CDbl(ir + 1) / CDbl(riv.FeatureCount))

                        Dim r0 As Polyline = TryCast(riv.Feature(ir), Polyline)


                        ' In these crossings A is the river and B is a cross section, so
                        ' BPolylineIndex is a row index into the cross-section table. Neighbouring
                        ' entries are treated as adjacent cross sections.
                        Dim ixs As List(Of PolylineIntersection) = .RiverXSIntersections(ir)

                        leftPts.Clear()
                        rightPts.Clear()

                        Dim xsRowA As DataRow
                        Dim xsRowB As DataRow


                        ' Each crossing is paired with the previous one. A river with fewer than
                        ' two crossings collects no points and adds no feature.
                        For ix As Integer = 1 To ixs.Count - 1

                            Dim ixA0 As PolylineIntersection = ixs(ix - 1)
                            Dim ixA1 As PolylineIntersection = ixs(ix)
                            Dim riverPtA0 As PointOnPolyline = ixA0.APointOnPolyline
                            Dim riverPtA1 As PointOnPolyline = ixA1.APointOnPolyline
                            Dim riverPtB0 As PointOnPolyline = ixA0.BPointOnPolyline
                            Dim riverPtB1 As PointOnPolyline = ixA1.BPointOnPolyline

                            ' riverPtM receives the river between the two crossings. It is the
                            ' offset source whenever no suitable bank pair is found on a side.
                            r0.PointSubsection(riverPtA0, riverPtA1, riverPtM)


                            Dim ix0 As Integer
                            Dim ix1 As Integer

                            ix0 = ixA0.BPolylineIndex
                            ix1 = ixA1.BPolylineIndex

                            ' Skip pairs that meet the same cross section
                            If ix0 = ix1 Then
                                Continue For
                            End If


                            xsRowA = xst.Rows(ix0)
                            xsRowB = xst.Rows(ix1)

                            Dim lineA As Polyline = xs.GetPolyline(ix0)
                            Dim lineB As Polyline = xs.GetPolyline(ix1)

                            ' In bank crossings A is the bank line and B is the cross section.
                            Dim ixsBanksA As List(Of PolylineIntersection) = _
                                                    .XSIntersectBanks(ix0)
                            Dim ixsBanksB As List(Of PolylineIntersection) = _
                                                    .XSIntersectBanks(ix1)


                            ixsBanksA.Sort(AddressOf PolylineIntersection.CompareB)
                            ixsBanksB.Sort(AddressOf PolylineIntersection.CompareB)


                            Dim ixL0 As Integer
                            Dim ixL1 As Integer
                            ' Double.MaxValue marks "no bank pair found" for that side and is
                            ' tested later to choose the river fallback.
                            Dim ixLdist As Double = Double.MaxValue

                            Dim ixR0 As Integer
                            Dim ixR1 As Integer
                            Dim ixRdist As Double = Double.MaxValue


                            ' Every bank crossing on cross section A is tried against every
                            ' crossing on cross section B. Only pairs on the same bank line count.
                            ' The score is the sum of each crossing's distance to the river
                            ' crossing on its cross section, and the lowest score per side wins.
                            ' For example, a pair scoring 10+12=22 loses to one scoring 5+6=11.
                            For ba0 As Integer = 0 To ixsBanksA.Count - 1
                                For ba1 As Integer = 0 To ixsBanksB.Count - 1

                                    If ixsBanksA(ba0).APolylineIndex = ixsBanksB(ba1).APolylineIndex Then

                                        Dim pot0 As PointOnPolyline = ixsBanksA(ba0).BPointOnPolyline
                                        Dim pot1 As PointOnPolyline = ixsBanksB(ba1).BPointOnPolyline

                                        Dim dist As Double = pot0.PointM.DistanceTo(riverPtB0.PointM) _
                                                + pot1.PointM.DistanceTo(riverPtB1.PointM)

                                        ' A bank pair is kept only when it lies on the same side
                                        ' of the river on both cross sections. A pair that
                                        ' switches sides matches neither case and is ignored.
                                        If pot0.LessThan(riverPtB0) AndAlso _
                                                pot1.LessThan(riverPtB1) Then
                                            ' CASE A

                                            If dist < ixLdist Then
                                                ixL0 = ba0
                                                ixL1 = ba1
                                                ixLdist = dist
                                            End If

                                        ElseIf riverPtB0.LessThan(pot0) AndAlso _
                                                riverPtB1.LessThan(pot1) Then
                                            ' CASE B

                                            If dist < ixRdist Then
                                                ixR0 = ba0
                                                ixR1 = ba1
                                                ixRdist = dist
                                            End If

                                        End If

                                    End If
                                Next

                            Next

                            ' Offsetting toward the first points of both cross sections builds the
                            ' side whose bank crossings fall before the river crossing (CASE A).
                            Dim X0A As PointOnPolyline = lineA.FirstPointOnPolyline
                            Dim X0B As PointOnPolyline = lineB.FirstPointOnPolyline

                            ' When a bank pair was found, the bank line between its two crossings
                            ' becomes the line to offset. Otherwise the river subsection is offset
                            ' between the river crossings.
                            If ixLdist < Double.MaxValue Then
                                banks.GetPolyline(ixsBanksA(ixL0).APolylineIndex).PointSubsection(ixsBanksA(ixL0).APointOnPolyline, _
                                                                        ixsBanksB(ixL1).APointOnPolyline, _
                                                                         pt)

                                fac.ComputeOffset(pt, _
                                          ixsBanksA(ixL0).BPointOnPolyline, _
                                          ixsBanksB(ixL1).BPointOnPolyline, _
                                          lineA, X0A, lineB, X0B, pA0)


                                leftPts.AddRange(pA0, filterTol)
                            Else
                                fac.ComputeOffset(riverPtM, riverPtB0, riverPtB1, lineA, X0A, lineB, X0B, pA0)
                                leftPts.AddRange(pA0, filterTol)
                            End If


                            ' The opposite side offsets toward the last points of both cross
                            ' sections, matching CASE B.
                            Dim X1A As PointOnPolyline = lineA.LastPointOnPolyline
                            Dim X1B As PointOnPolyline = lineB.LastPointOnPolyline


                            If ixRdist < Double.MaxValue Then
                                banks.GetPolyline(ixsBanksA(ixR0).APolylineIndex).PointSubsection(ixsBanksA(ixR0).APointOnPolyline, _
                                                                        ixsBanksB(ixR1).APointOnPolyline, _
                                                                         ptRight)


                                fac.ComputeOffset(ptRight, ixsBanksA(ixR0).BPointOnPolyline, ixsBanksB(ixR1).BPointOnPolyline, lineA, X1A, lineB, X1B, pA0)
                                rightPts.AddRange(pA0, filterTol)
                            Else
                                fac.ComputeOffset(riverPtM, riverPtB0, riverPtB1, lineA, X1A, lineB, X1B, pA0)
                                rightPts.AddRange(pA0, filterTol)
                            End If

                        Next

                        ' Each side is trimmed once, after all cross-section pairs of the river
                        ' have been appended.
                        leftPts.TrimSelfIntersections()
                        rightPts.TrimSelfIntersections()

                        If leftPts.Count > 0 Then
                            Me.AddFeature(New Polyline(leftPts))
                        End If

                        If rightPts.Count > 0 Then
                            Me.AddFeature(New Polyline(rightPts))
                        End If

                    Next


                    sw.Stop()

                    SharedData.ReportMessage("Edge Lines generated in " & sw.ElapsedMilliseconds & " ms", True, False)
                End With

                ' Saving happens only on success and when requested. The return inside the Using
                ' block still disposes the suppressor.
                If save Then Me.SaveFeatureTable()

                Return True

            End Using

        Catch ex As Exception
            ' Features added before the failure are cleared, so the layer is left empty,
            ' and nothing is saved.
            Me.ResetFeatureTable()
            ' Errors are reported and returned as False rather than rethrown.
            SharedData.ReportMessage("Error generating edge lines: " & ex.Message, False, False)
            Return False
        End Try

    End Function


    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor

        Return New EditLayers.RiverEdgeLinesEditor(Me)

    End Function


End Class
