' Holds the river bank (flow path) polylines of a RASGeometry, loaded from and saved to the "Flow
' Path Lines" dataset under Geometry/River Flow Paths. ComputeFlowPathLines rebuilds the layer
' from the river centerlines and cross sections. For each stream, it walks consecutive
' cross-section intersections and offsets the stream segment between them toward each cross
' section's left and right bank points. A line is broken wherever a bank station is missing, and
' the regenerated table is then saved. Missing bank stations are also recorded as fatal geometry
' errors.
Imports H5Assist

Public Class FlowPaths
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' Group path created on save. The feature dataset sits beneath it.
    ''' </summary>
    Public Const HDFGroupName = "Geometry/River Flow Paths"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public Overrides Property SimpleFeatureTypeName As String = "Flow Path"

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry() As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Flow Paths"
        End Get
    End Property

    Public Sub New(ByVal geometry As RASGeometry)
        MyBase.New("Flow Paths", geometry.SourceFilename)
        _Geometry = geometry
    End Sub

    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' Loading and saving use the same dataset path.
        HDF5Storage.ReadPolyFeatures(Me, hr, "Geometry/River Flow Paths/Flow Path Lines", False, False)
    End Sub

    Protected Sub HDFSaveFeatureTable(ByVal hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' The group is created on every save, even when the layer has no features.
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePolylineFeatures(Me, hw, "Geometry/River Flow Paths/Flow Path Lines")
    End Sub


    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
    End Sub

    Private Sub ComputeFlowPaths(sender As Object, e As EventArgs)
        Using New WaitCursor(SharedData.RasMapper)

        End Using
        MessageBox.Show("Not implemented yet")
        SharedData.RASMapperReplot(Nothing)
    End Sub

    ''' <summary>
    ''' This is the equivalent of the RAS Mapper "Compute Bank Lines" function. 
    ''' This took police in a command console, but has been moved here.
    ''' </summary>
    ''' <returns></returns>
    Public Function ComputeFlowPathLines() As Boolean

        ' Any exception is reported and the function returns False instead of throwing.
        Try
            Using New FeatureTableReloadSuppressor(Me)
                ' dump the bank lines, in preparation for a refresh
                ResetFeatureTable()

                Dim geom = Me.Geometry
                Dim streams = geom.River
                Dim xsecs = geom.XS
                Dim xtable = xsecs.FeatureTable
                Dim stable = streams.FeatureTable
                ' When there are no cross sections or no streams, the function returns True with
                ' the table already reset and without saving it.
                If (xtable.Rows.Count = 0) Or (stable.Rows.Count = 0) Then
                    Return True
                End If

                ' The filter tolerance is used twice: doubled, it configures the offset factory,
                ' and it is passed as the tolerance when offset points are appended to a bank
                ' line.
                Dim tol = geom.FilterToleranceXY
                Dim latFac = New OffsetStreamLinesFactory(tol * 2.0)

                Dim intersectStrPnts = New PointMs()

                Dim strPnt = New PointMs()

                Dim lPntNew = New PointMs()
                Dim rPntNew = New PointMs()

                SharedData.ReportMessage("Computing Bank Lines", False, False)
                Geometry.Errors.ClearErrors()

                Dim bnkStaErrorCategory = "Checking for Bank Stations"

                ' Validation pass only: cross sections missing one or both bank stations are
                ' recorded as fatal errors but still processed. The generation loop below handles
                ' them by breaking the bank line.
                For i = 0 To xsecs.FeatureCount - 1
                    Dim props = xsecs.GetBankProperties(i)
                    If Single.IsNaN(props.LeftBankFraction) AndAlso Single.IsNaN(props.RightBankFraction) Then
                        Geometry.Errors.AddError(New GeometryErrorCollection(xsecs,
                                                                          i,
                                                                          {New GeometryError("Missing both left and right bank stations",
                                                                                             bnkStaErrorCategory,
                                                                                             GeometryErrorLevel.Fatal)}))
                    ElseIf Single.IsNaN(props.LeftBankFraction) Then
                        Geometry.Errors.AddError(New GeometryErrorCollection(xsecs,
                                                                          i,
                                                                          {New GeometryError("Missing left bank station",
                                                                                             bnkStaErrorCategory,
                                                                                             GeometryErrorLevel.Fatal)}))
                    ElseIf Single.IsNaN(props.RightBankFraction) Then
                        Geometry.Errors.AddError(New GeometryErrorCollection(xsecs,
                                                                          i,
                                                                          {New GeometryError("Missing right bank station",
                                                                                             bnkStaErrorCategory,
                                                                                             GeometryErrorLevel.Fatal)}))
                    End If
                Next

                Dim sw = New Stopwatch()
                sw.Start()

                For i = 0 To stable.Rows.Count - 1
                    Console.WriteLine("PROGRESS=" & CStr((i + 1) / streams.FeatureCount))
                    ' Each consecutive pair of intersections on this stream defines one segment
                    ' between two cross sections.
                    Dim strPL = CType(streams.Feature(i), Polyline)
                    Dim intPnts = geom.RiverXSIntersections(i)

                    lPntNew.Clear()
                    rPntNew.Clear()
                    For j = 1 To intPnts.Count - 1
                        Dim inc0 = intPnts(j - 1)
                        Dim inc1 = intPnts(j)

                        Dim strPnt0 = inc0.APointOnPolyline
                        Dim strPnt1 = inc1.APointOnPolyline
                        Dim xsPnt0 = inc0.BPointOnPolyline
                        Dim xsPnt1 = inc1.BPointOnPolyline

                        ' Collects the stream points between the two intersection points into
                        ' intersectStrPnts, the input to the offset computation.
                        strPL.PointSubsection(strPnt0, strPnt1, intersectStrPnts)

                        Dim xs0Ind = inc0.BPolylineIndex
                        Dim xs1Ind = inc1.BPolylineIndex

                        ' A pair that hits the same cross section twice produces no bank points.
                        If xs0Ind <> xs1Ind Then
                            Dim xsRow0 = xtable.Rows(xs0Ind)
                            Dim xsRow1 = xtable.Rows(xs1Ind)

                            Dim xsegpl0 = TryCast(xsecs.Feature(xs0Ind), Polyline)
                            Dim xsegpl1 = TryCast(xsecs.Feature(xs1Ind), Polyline)

                            Dim bank0 = xsecs.GetBankProperties(xs0Ind)
                            Dim bank1 = xsecs.GetBankProperties(xs1Ind)

                            ' left side
                            If Single.IsNaN(bank0.LeftBankFraction) OrElse Single.IsNaN(bank1.LeftBankFraction) Then
                                ' stream segment contains an intersection without a left bank station
                                ' start a new left side
                                If lPntNew.Count > 0 Then
                                    ' A cross section without a left bank station ends the current
                                    ' left line. For example, with cross sections 1 to 4 and no
                                    ' left bank at 3, segment 1–2 builds points, segment 2–3 emits
                                    ' them as a feature, and segment 3–4 adds nothing, leaving no
                                    ' left line beyond cross section 2.
                                    AddFeature(New Polyline(lPntNew))
                                    lPntNew.Clear()
                                End If
                            Else
                                ' Offsets the stream subsection toward the two left bank points,
                                ' using the two cross-section polylines and their intersection
                                ' points. The result goes into strPnt and is appended to the
                                ' current left line.
                                latFac.ComputeOffset(intersectStrPnts, xsPnt0, xsPnt1, xsegpl0, bank0.LeftBankPoint, xsegpl1, bank1.LeftBankPoint, strPnt)
                                lPntNew.AddRange(strPnt, tol)
                            End If

                            ' right side
                            If Single.IsNaN(bank0.RightBankFraction) OrElse Single.IsNaN(bank1.RightBankFraction) Then
                                ' stream segment contains an intersection without a right bank station
                                ' start a new right side
                                If rPntNew.Count > 0 Then
                                    AddFeature(New Polyline(rPntNew))
                                    rPntNew.Clear()
                                End If
                            Else
                                ' Same offset as the left side, using the right bank points.
                                latFac.ComputeOffset(intersectStrPnts, xsPnt0, xsPnt1, xsegpl0, bank0.RightBankPoint, xsegpl1, bank1.RightBankPoint, strPnt)
                                rPntNew.AddRange(strPnt, tol)
                            End If
                        End If
                    Next

                    ' Lines still open at the end of the stream are emitted, so bank lines never
                    ' continue from one stream to the next.
                    If lPntNew.Count > 0 Then
                        AddFeature(New Polyline(lPntNew))
                    End If

                    If rPntNew.Count > 0 Then

                        AddFeature(New Polyline(rPntNew))
                    End If
                Next

                sw.Stop()
                SharedData.ReportMessage("Bank lines generated in " & CStr(sw.ElapsedMilliseconds) & " ms", True, False)

                ' Saves only after every stream has been processed.
                SaveFeatureTable()

                Return True
            End Using

        Catch ex As Exception
            SharedData.ReportMessage("Error generating Bank lines", False, False)
            Return False
        End Try

    End Function

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        ' Flow paths are edited with the dedicated FlowpathsEditor.
        Return New EditLayers.FlowpathsEditor(Me)
    End Function

End Class
