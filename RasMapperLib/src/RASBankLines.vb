' Builds the river bank-line polyline layer of a geometry and reads and writes it in the geometry
' HDF file. NeedToRecompute checks the geometry, and EnsureBankLines uses it to decide whether
' ComputeBankLines should rebuild the layer. ComputeBankLines walks each river reach through
' consecutive river/cross-section intersections and offsets the river segment toward each
' cross-section's left and right bank points. It chains the results into one polyline per bank and
' starts a new polyline wherever a bank station is missing. The finished table is saved back
' through HDFSaveFeatureTable.
Imports System.ComponentModel
Imports H5Assist
Imports RasMapperLib.EditLayers

Public Class RASBankLines

    Inherits RasMapperLib.PolylineFeatureLayer

    Implements IGeometryLayer

    ''' <summary>
    ''' Root HDF group for this layer; the load and save methods build their dataset paths beneath
    ''' it.
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/River Bank Lines"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public Overrides Property SimpleFeatureTypeName As String = "Bankline"

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Bank Lines"
        End Get
    End Property

    Public Sub New(geometry As RASGeometry)
        MyBase.New("Bank Lines", geometry.SourceFilename)
        _Geometry = geometry
    End Sub

    ''' <summary>
    ''' Loads nothing if the group is absent. When a "Polyline Info" dataset exists, features are
    ''' read from the "/Polyline" layout. Otherwise the older "/Bank Lines" layout is read through
    ''' HDFLoadFeatureTable_503.
    ''' </summary>
    Protected Shadows Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        If hr.ExistsAsGroup(HDFGroupName) Then
            If hr.ExistsAsDataset(HDFGroupName & "/Polyline Info") Then
                HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polyline", False, False)
            Else
                HDFLoadFeatureTable_503(hr)
            End If
        End If
    End Sub

    Protected Sub HDFLoadFeatureTable_503(hr As H5Assist.H5Reader)
        HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Bank Lines", False, False)
    End Sub

    ''' <summary>
    ''' Always writes the "/Polyline" layout, so a layer loaded from the fallback layout is stored
    ''' in the newer layout on its next save.
    ''' </summary>
    Protected Shadows Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePolylineFeatures(Me, hw, HDFGroupName & "/Polyline")
    End Sub

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
    End Sub

    ''' <summary>
    ''' Returns True without work when no rebuild is needed; otherwise returns whatever
    ''' ComputeBankLines reports.
    ''' </summary>
    Public Function EnsureBankLines() As Boolean
        Dim bComputed As Boolean
        If NeedToRecompute() Then
            bComputed = ComputeBankLines()
        Else
            bComputed = True
        End If

        Return bComputed

    End Function

    '''<summary>
    ''' Determines if the layer should be recomputed or if it
    ''' should be used as-is.
    ''' </summary>
    ''' <returns>Returns true if the layer should be recomputed
    ''' or returns false if it should be left as-is.</returns>
    ''' <remarks>Cases in which the layer is not recomputed:
    ''' 1) It is the result of an executed geometry file.
    ''' 2) The XS features are empty.</remarks>
    Private Function NeedToRecompute() As Boolean
        ' A rebuild happens only when the layer is empty, the geometry is not a result file and
        ' cross sections exist. For example, a layer that already holds 3 features returns False
        ' even if the cross sections have changed.
        With Geometry
            If .IsResultFile Then
                Return False
            End If
            If .XS.FeatureCount = 0 Then
                Return False
            End If
            Return (FeatureCount = 0)
        End With
    End Function

    Public Function ComputeBankLines() As Boolean

        Try
            Console.WriteLine("LAYER=" & Name)

            ' The Using block disposes the suppressor on every exit, including the early Return
            ' and any exception caught below.
            Using New FeatureTableReloadSuppressor(Me)

                ' The table is cleared before any checks run, so the empty-input return below
                ' leaves the layer empty rather than stale.
                ResetFeatureTable()

                With Geometry

                    Dim RasRiv As RASRiver = .River
                    Dim RasXS As RASXS = .XS
                    Dim tblXS As System.Data.DataTable = RasXS.FeatureTable
                    Dim tblRiver As System.Data.DataTable = RasRiv.FeatureTable
                    Dim rXS As DataRow
                    Dim iXS As Integer
                    Dim iReach As Integer
                    ' With no cross sections or no reaches, this counts as success and nothing is
                    ' saved.
                    If tblXS.Rows.Count = 0 Or tblRiver.Rows.Count = 0 Then
                        Return True
                    End If

                    Dim FilterTolerance As Double = .FilterToleranceXY
                    ' The offset factory is built with twice the geometry XY filter tolerance; the
                    ' plain tolerance is passed to AddRange below.
                    Dim OffsetComputer As New OffsetStreamLinesFactory(FilterTolerance * 2)
                    Dim pPoint As New PointMs
                    Dim pOffsetPoint As New PointMs
                    Dim lstHXSPoints As New PointMs 'LeftBank HXS
                    Dim rstHXSPoints As New PointMs 'RightBank HXS

                    SharedData.ReportMessage("Computing Bank Lines", False, False)
                    Me.Geometry.Errors.ClearErrors()

                    ' This validation pass only records fatal errors per cross section and never
                    ' stops computation; missing banks are handled again in the reach loop by
                    ' breaking lines.
                    Dim errLevel As String = "Checking for Bank Stations"
                    For intCount As Integer = 0 To RasXS.FeatureCount - 1
                        Dim bankProps As BankProperties = RasXS.GetBankProperties(intCount)
                        If Single.IsNaN(bankProps.LeftBankFraction) AndAlso Single.IsNaN(bankProps.RightBankFraction) Then
                            Me.Geometry.Errors.AddError(New GeometryErrorCollection(RasXS, intCount,
                                                                                    {New GeometryError("Missing both left and right bank stations", errLevel, GeometryErrorLevel.Fatal)}))
                        ElseIf Single.IsNaN(bankProps.LeftBankFraction) Then
                            Me.Geometry.Errors.AddError(New GeometryErrorCollection(RasXS, intCount,
                                                                                    {New GeometryError("Missing left bank station", errLevel, GeometryErrorLevel.Fatal)}))
                        ElseIf Single.IsNaN(bankProps.RightBankFraction) Then
                            Me.Geometry.Errors.AddError(New GeometryErrorCollection(RasXS, intCount,
                                                                                    {New GeometryError("Missing right bank station", errLevel, GeometryErrorLevel.Fatal)}))

                        End If
                    Next

                    Dim pTimer As New Stopwatch
                    pTimer.Start()

                    ' Left and right accumulators are cleared per reach, so a bank line never
                    ' spans two reaches.
                    For iReach = 0 To tblRiver.Rows.Count - 1 ' Each row in the river reach layer (ie - each reach) 

                        ' Progress is a fraction of reaches done, e.g. iReach = 1 of 4 reaches
                        ' prints 2/4 = 0.5.
                        Console.WriteLine("PROGRESS=" & (iReach + 1) / RasRiv.FeatureCount)

                        Dim RivLine As Polyline = RasRiv.Feature(iReach)
                        Dim XSInts As List(Of PolylineIntersection) = .RiverXSIntersections(iReach)
                        lstHXSPoints.Clear()
                        rstHXSPoints.Clear()

                        ' Each consecutive pair of intersections forms one segment; a reach with
                        ' fewer than two intersections produces no bank lines.
                        For i As Integer = 1 To XSInts.Count - 1
                            Dim intBegin As PolylineIntersection = XSInts(i - 1)
                            Dim intEnd As PolylineIntersection = XSInts(i)
                            Dim SubsectionStartPoint As PointOnPolyline = intBegin.APointOnPolyline
                            Dim SubsectionEndPoint As PointOnPolyline = intEnd.APointOnPolyline
                            Dim RiverBegin As PointOnPolyline = intBegin.BPointOnPolyline
                            Dim RiverEnd As PointOnPolyline = intEnd.BPointOnPolyline

                            ' Fills pPoint with the river line's points between the two A-side
                            ' intersection points; the same pPoint is reused for both banks.
                            RivLine.PointSubsection(SubsectionStartPoint, SubsectionEndPoint, pPoint)

                            ' The B-side polyline index is used as the row and feature index into
                            ' the cross-section layer.
                            iXS = intBegin.BPolylineIndex
                            Dim iXSEnd As Integer = intEnd.BPolylineIndex

                            ' A segment whose two ends hit the same cross section is skipped
                            ' entirely.
                            If iXSEnd <> iXS Then
                                rXS = tblXS.Rows(iXS)
                                Dim rXSEnd As DataRow = tblXS.Rows(iXSEnd)
                                Dim XSLeft As Polyline = TryCast(RasXS.Feature(iXS), Polyline)
                                Dim XSRight As Polyline = TryCast(RasXS.Feature(iXSEnd), Polyline)
                                Dim BankPropsBeg As BankProperties = RasXS.GetBankProperties(iXS)
                                Dim BankPropsEnd As BankProperties = RasXS.GetBankProperties(iXSEnd)

                                ' If either end lacks a left bank, the current left line is closed
                                ' off as its own feature. For cross sections 0..4 with the left
                                ' bank missing at 2, segments 1-2 and 2-3 both close or skip, the
                                ' line from 0 to 1 is emitted, and a new line starts at segment
                                ' 3-4.
                                If Single.IsNaN(BankPropsBeg.LeftBankFraction) OrElse Single.IsNaN(BankPropsEnd.LeftBankFraction) Then

                                    If lstHXSPoints.Count > 0 Then
                                        Me.AddFeature(New Polyline(lstHXSPoints))
                                        lstHXSPoints.Clear()
                                    End If
                                Else

                                    ' XSLeft and XSRight are the start and end cross sections of
                                    ' the segment, not banks; the same pair is used for both left
                                    ' and right offsets.
                                    OffsetComputer.ComputeOffset(pPoint, RiverBegin, RiverEnd, XSLeft,
                                                                 BankPropsBeg.LeftBankPoint, XSRight, BankPropsEnd.LeftBankPoint, pOffsetPoint)
                                    lstHXSPoints.AddRange(pOffsetPoint, FilterTolerance)
                                End If

                                ' Right-bank gaps are handled independently of left-bank gaps, so
                                ' one side can be split while the other continues.
                                If Single.IsNaN(BankPropsBeg.RightBankFraction) OrElse Single.IsNaN(BankPropsEnd.RightBankFraction) Then
                                    If (rstHXSPoints.Count > 0) Then
                                        Me.AddFeature(New Polyline(rstHXSPoints))
                                        rstHXSPoints.Clear()
                                    End If

                                Else

                                    OffsetComputer.ComputeOffset(pPoint, RiverBegin, RiverEnd, XSLeft,
                                                                 BankPropsBeg.RightBankPoint, XSRight, BankPropsEnd.RightBankPoint, pOffsetPoint)
                                    rstHXSPoints.AddRange(pOffsetPoint, FilterTolerance)

                                End If
                            End If
                        Next

                        ' Flushes whatever is still open on each bank once the reach's segments
                        ' are done.
                        If lstHXSPoints.Count > 0 Then
                            Me.AddFeature(New Polyline(lstHXSPoints))
                        End If
                        If (rstHXSPoints.Count > 0) Then
                            Me.AddFeature(New Polyline(rstHXSPoints))
                        End If
                    Next

                    pTimer.Stop()
                    SharedData.ReportMessage("Bank lines generated in " & pTimer.ElapsedMilliseconds & " ms", True, False)

                    ' Saving happens only on this success path.
                    SaveFeatureTable()
                    Return True

                End With
            End Using

        Catch ex As Exception

            ' Any exception returns False without saving, and the table, already reset, may hold
            ' only part of the features.
            SharedData.ReportMessage("Error generating Bank lines", False, False)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Edits to this layer go through a BanklineEditor bound to this layer.
    ''' </summary>
    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New BanklineEditor(Me)
    End Function

End Class
