Imports RasMapperLib.Utility
Imports RasMapperLib.Utility.Ops

Public Class RASXSInterpolationSurface
  Inherits TinFeatureLayer
  Implements IGeometryLayer

  ''' <summary>
  ''' These names are stored in the HDF file. Renaming them stops existing files from loading their
  ''' XS references.
  ''' </summary>
  Public Const sUSXSID As String = "USXSID"
  Public Const sDSXSID As String = "DSXSID"

  ''' <summary>
  ''' The hash is stored as an attribute on this group, so deleting the group also removes the hash.
  ''' </summary>
  Public Const HashAttributeName As String = "Source Data Hash"
  Public Const HDFGroupName As String = "Geometry/Cross Section Interpolation Surfaces"
  Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
      Get
          Return HDFGroupName
      End Get
  End Property

  Private Const sNormalizedTIN As String = "Normalized M TIN"
  Private Const sPlotNormalizedTIN As String = "Plot M Normalized TIN"
  Public Const sHiddenLengthForCourants As String = "Channel Length"

  Private _hasComputedLengthsForCourant As Boolean = False

  'state used by dataframe to determine if there are problems with the interpolation surface.
  Private _currentProblems As New List(Of String)
  Private _currentProblemJunctionTime As Date = Date.MinValue
  Private _currentProblemRiverTime As Date = Date.MinValue
  Private _currentProbemXSTime As Date = Date.MinValue

  Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
  Public Overrides Property SimpleFeatureTypeName As String = "XSIS"

  Public Overrides ReadOnly Property AllowExportAsShapefile As Boolean = True
  Public Overrides ReadOnly Property AllowEditing As Boolean = False

  ''' <summary>
  ''' Creates the interpolation surface layer stored in the geometry's source file.
  ''' </summary>
  Public Sub New(ByVal geometry As RASGeometry)
    MyBase.New("Interpolation Surface", geometry.SourceFilename)
    _Geometry = geometry
  End Sub

  Protected Overrides Sub LoadDefaultAttributeColumns()
    MyBase.LoadDefaultAttributeColumns()
    'Specific to the interpolation surface
    AddAttributeColumn(sUSXSID, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
    AddAttributeColumn(sDSXSID, GetType(Integer), Nothing, DataColumnViewState.FreeRange)

    ' This column is held in memory only. HDFSaveFeatureTable writes just the TINs and the two XS
    ' IDs.
    AddAttributeColumn(sNormalizedTIN, GetType(Tin), Nothing, DataColumnViewState.Invisible)
    AddAttributeColumn(sHiddenLengthForCourants, GetType(Double), Nothing, DataColumnViewState.GrayedOut)
  End Sub

  Protected Sub HDFLoadFeatureTable(ByVal hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

    HDF5Storage.ReadTINFeatures(Me, hr, HDFGroupName + "/TIN")

    HDF5Storage.ReadColumns(Me, hr, HDFGroupName + "/XSIDs", { sUSXSID, sDSXSID })

    ' The normalized TINs are not stored in the file, so they are rebuilt from the loaded TINs on
    ' every load.
    LoadNormalizedMTIN()
  End Sub

  Private Sub LoadNormalizedMTIN()

    For ifid As Integer = 0 To FeatureCount() - 1
      Dim isTin As Tin = Tin(ifid)
      If isTin Is Nothing Then Continue For
      Dim stripMap As New StreamMtoStripM(isTin)

      Dim mPoints As New PointMs(isTin.PointMCount)
      For i As Integer = 0 To isTin.PointMCount - 1
        Dim pt As PointM = isTin.PointM(i)
        pt.M = stripMap.MStrip(pt)
        mPoints.Add(pt)
      Next

      ' The triangles are cloned so the normalized TIN does not share its triangle list with the
      ' stored TIN.
      SetNormalizedMTIN(ifid, New Tin(mPoints, isTin.Triangles.Clone))
    Next
  End Sub

  Protected Sub HDFSaveFeatureTable(ByVal hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    ' With no surfaces the whole group is deleted, including the hash attribute stored on it,
    ' instead of writing empty datasets.
    If FeatureCount() = 0 Then
      hw.Delete(HDFGroupName)
      Return
    End If
    hw.CreateGroup(HDFGroupName)
    HDF5Storage.WriteTINFeatures(Me, hw, HDFGroupName + "/TIN")

    HDF5Storage.WriteColumns(Me, hw, HDFGroupName + "/XSIDs", {sUSXSID, sDSXSID})
  End Sub

  Protected Overrides Sub XMLLoadMetadata(xmlLayer As System.Xml.XmlElement)
    MyBase.XMLLoadMetadata(xmlLayer)
    ' Only a layer still on the default fill is switched to the M colour scale over -2..2, so any
    ' other fill survives loading.
    If RasMapperLib.SurfaceFill.DefaultFill.Matches(SurfaceFill) Then
      SurfaceFill = ColorScales.Interpolation.ToSurfaceFill(InterpolationMDefaultValues, True)
    End If
  End Sub

  Protected Overrides Sub OnFeatureChanged(ByVal args As FeatureChangedEventArgs)
    MyBase.OnFeatureChanged(args)
    _renderOrder = Nothing
  End Sub

  ''' <summary>
  ''' Interpolation Surface (and all MapLayers) has a list of plot options.
  ''' Things like "Cache all Boundaries of Sub interpolations", or "show eulerian flow arrows"...
  ''' The list of plot options should be the same regardless of the state of the surface.
  ''' </summary>
  ''' <returns></returns>
  Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
    Dim options As List(Of PlotOption) = MyBase.GetStaticPlotOptions
    options.Add(New PlotOption(sPlotNormalizedTIN, "", False))
    Return options
  End Function

  ''' <summary>
  ''' Temporary variable.  We should restructure so private of the SurfaceFeatureLayer is public.
  ''' </summary>
  Private _hotSwapFeature As Boolean = False

  Public Overrides Sub PlotLayer(plot As Plot, g As System.Drawing.Graphics)
    FeatureTable()
    If SelectedPlotOptions.Contains(New PlotOption(sPlotNormalizedTIN, "", False)) Then
      _hotSwapFeature = True
    End If
    MyBase.PlotLayer(plot, g)
    _hotSwapFeature = False
  End Sub

  Public Overrides Function Feature(fId As Integer) As Feature
    ' While the flag is set, every Feature lookup, including those made by the base plotting code,
    ' returns the normalized TIN. It must be cleared after plotting, or every later caller of
    ' Feature would get the normalized TIN.
    If _hotSwapFeature Then
      Return GetNormalizedMTIN(fId)
    End If
    Return MyBase.Feature(fId)
  End Function

  ''' <summary>
  ''' Holds the river to sea render order in terms of interpolation surface fid.
  ''' </summary>
  Dim _renderOrder As List(Of Integer)

  Public Function GetRenderOrder() As List(Of Integer)
    ' The order is computed once and reused until the surfaces change.
    If _renderOrder Is Nothing Then _renderOrder = ComputeRenderOrder()
    Return _renderOrder
  End Function

  ''' <summary>
  ''' Returns every surface fid exactly once. At each junction XS, the surface that continues the
  ''' same river is placed ahead of all other fids, and the remaining fids follow in fid order.
  ''' </summary>
  Private Function ComputeRenderOrder() As List(Of Integer)
    ' Create histogram by xsid of interpolation surface fid
    Dim xsToUpstreamISFidMap(_Geometry.XS.FeatureCount - 1) As List(Of Integer)
    Dim xsToDownstreamISFidMap(_Geometry.XS.FeatureCount - 1) As List(Of Integer)
    For i As Integer = 0 To _Geometry.XS.FeatureCount - 1
      xsToUpstreamISFidMap(i) = New List(Of Integer)
      xsToDownstreamISFidMap(i) = New List(Of Integer)
    Next

    'Keep track of which surfaces go into a given XS.
    For i As Integer = 0 To FeatureCount() - 1
      Dim us As Integer = GetUpstreamXSID(i)
      Dim ds As Integer = GetDownstreamXSID(i)
      ' A surface whose upstream XS is us lies downstream of that XS, which is why the map names
      ' are crossed. IDs outside the XS range are ignored.
      If (us >= 0 AndAlso us < xsToDownstreamISFidMap.Count) Then xsToDownstreamISFidMap(us).Add(i)
      If (ds >= 0 AndAlso ds < xsToUpstreamISFidMap.Count) Then xsToUpstreamISFidMap(ds).Add(i)
    Next

    Dim bankLineFidsList As New List(Of Integer)

    ' Put interpolation surfaces in rendering order
    For xsid As Integer = 0 To _Geometry.XS.FeatureCount - 1

      ' Get FIDs of which surfaces come into and out of this XS
      Dim upstreamFids As List(Of Integer) = xsToUpstreamISFidMap(xsid)
      Dim fids As List(Of Integer) = xsToDownstreamISFidMap(xsid)

      ' Only need to build bank line if there was an inflow or outflow (i.e. more than one surface feeding into or out of the cross section)
      If upstreamFids.Count > 1 Then
        If fids.Count <= 1 Then

          ' Find surface of inflow with same river name.
          Dim riverName As String = _Geometry.XS.GetRiverName(xsid)
          Dim foundInt As Integer = -1
          For Each i As Integer In upstreamFids
            Dim x As Integer = GetUpstreamXSID(i)
            If _Geometry.XS.GetRiverName(x) = riverName Then
              foundInt = i
              Exit For
            End If
          Next

          ' Save this first value for progressing left to right
          If foundInt <> -1 Then
            bankLineFidsList.Add(foundInt)
          End If

        End If

      ElseIf fids.Count > 1 Then

        ' Find surface of outflow with same river name.
        Dim riverName As String = _Geometry.XS.GetRiverName(xsid)
        Dim foundInt As Integer = -1
        For Each i As Integer In fids
          Dim x As Integer = GetDownstreamXSID(i)
          If _Geometry.XS.GetRiverName(x) = riverName Then
            foundInt = i
            Exit For
          End If
        Next

        ' Save this first value for progressing left to right
        If foundInt <> -1 Then
          bankLineFidsList.Add(foundInt)
        End If

      End If

    Next

    ' Put the remaining surfaces in the map
    bankLineFidsList.AddRange(Enumerable.Range(0, FeatureCount))

    ' Distinct drops the second copies added by the full range, so the chosen junction surfaces
    ' stay ahead.
    Return bankLineFidsList.Distinct.ToList
  End Function

  Public Function GetUpstreamXSID(fid As Integer) As Integer
    Return FeatureTable.GetInteger(fid, sUSXSID, 0)
  End Function

  Public Function GetDownstreamXSID(fid As Integer) As Integer
    Return FeatureTable.GetInteger(fid, sDSXSID, 0)
  End Function

  Public Function GetNormalizedMTIN(fid As Integer) As Tin
    Dim value As Object = FeatureRow(fid).Item(sNormalizedTIN)
    If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
    Return TryCast(value, Tin)
  End Function

  Private Sub SetNormalizedMTIN(fid As Integer, normalizedTin As Tin)
    FeatureRow(fid).Item(sNormalizedTIN) = normalizedTin
  End Sub

  Public Sub EnsureLengthsForCourant()
    ' Lengths are derived only for result files. Cells that are never set read back as NaN in
    ' GetLengthsForCourant.
    If Not Geometry.IsResultFile Then Return
    If Me.FeatureCount = 0 Then Return
    If _hasComputedLengthsForCourant Then Return
    ' The flag is set before the work, so a failure part-way through is not retried on the next
    ' call.
    _hasComputedLengthsForCourant = True

    ' Get cross section length for defaults for each interpolation surface
    For i As Integer = 0 To FeatureCount - 1
      Dim xsid As Integer = Me.GetUpstreamXSID(i)
      Me.SetLengthsForCourant(i, Geometry.XS.GetChannelLength(xsid))
    Next

    ' If we have junctions, see if we can replace junction entries
    If Geometry.Junctions.FeatureCount <> 0 Then
      ' Any exception in the junction pass is swallowed, leaving the lengths set up to that point.
      Try
        Dim rm As Mapping.RiverMap = Geometry.CreateRiverMap(True)
        For Each river As Mapping.RiverMap.River In rm.Rivers
          For Each reach As Mapping.RiverMap.Reach In river.Reaches
            If reach.ID <> -1 Then
              Dim xs As Mapping.RiverMap.CrossSection = reach.DownstreamCrossSection
              If xs.ID >= 0 Then
                Dim xsid As Integer = xs.ID
                Dim j As Mapping.RiverMap.Junction = TryCast(reach.DownstreamConnection, Mapping.RiverMap.Junction)
                If j IsNot Nothing Then
                  For Each usreach As Mapping.RiverMap.Reach In j.DSReaches
                    If usreach IsNot Nothing AndAlso usreach.ID >= 0 Then
                      Dim usXS As Mapping.RiverMap.CrossSection = usreach.UpstreamCrossSection
                      If usXS IsNot Nothing AndAlso usXS.ID >= 0 Then
                        Dim usxsid As Integer = usXS.ID

                        ' Only the first surface joining the two XSs is updated.
                        For i As Integer = 0 To FeatureCount - 1
                          Dim xsid1 As Integer = Me.GetUpstreamXSID(i)
                          Dim xsid2 As Integer = Me.GetDownstreamXSID(i)
                          If xsid1 = xsid AndAlso xsid2 = usxsid Then
                            Me.SetLengthsForCourant(i, Geometry.River.GetDownstreamXSDistance(reach.ID) + Geometry.River.GetUpstreamXSDistance(usreach.ID))
                            Exit For
                          End If
                        Next
                      End If
                    End If
                  Next

                  Dim len As Double = Geometry.River.GetDownstreamXSDistance(reach.ID)
                  Me.SetLengthsForCourant(xs.ID, len)
                End If
              End If
            End If
          Next
        Next
      Catch ex As Exception
      End Try
    End If
  End Sub

  Public Function GetLengthsForCourant(fid As Integer) As Double
    EnsureLengthsForCourant()
    Return FeatureTable.GetDouble(fid, sHiddenLengthForCourants, Double.NaN)
  End Function

  Public Sub SetLengthsForCourant(ByVal fID As Integer, ByVal len As Double)
    FeatureRow(fID).Item(sHiddenLengthForCourants) = len
  End Sub

  Protected Overrides Sub LoadContextMenuItems(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    MyBase.LoadContextMenuItems(sender, e)

    If Geometry.IsResultFile Then Exit Sub
    If Not Geometry.IsEditing Then Exit Sub

    Dim miComputeIS As New System.Windows.Forms.ToolStripMenuItem("Compute XS Interpolation Surface", Nothing,
                                                                  Sub(ob As Object, ev As EventArgs)
                                                                    Using New WaitCursor(SharedData.RasMapper)
                                                                      ComputeInterpolationSurface()
                                                                    End Using
                                                                    SharedData.RASMapperReplot(Nothing)
                                                                  End Sub)
    Me.ContextMenuStrip.Items.Insert(4, miComputeIS)
    ' The item is enabled only when both XSs and rivers exist, since ComputeInterpolationSurface
    ' returns False otherwise.
    miComputeIS.Enabled = False
    If Geometry.XS.FeatureCount > 0 AndAlso Geometry.River.FeatureCount > 0 Then miComputeIS.Enabled = True
  End Sub

  ''' <summary>
  ''' Recomputes only when the source hash has changed. When no hash can be computed (result file,
  ''' no XSs or no rivers), it returns True without rebuilding.
  ''' </summary>
  Public Function EnsureInterpolationSurface() As Boolean

    If HashNeedToRecompute() Then
      Return ComputeInterpolationSurface()
    End If

    ' With no cross sections, any stored group is removed so no stale surfaces remain in the file.
    If Geometry.XS.FeatureCount = 0 Then
      Using hw As New H5Assist.H5Writer(Geometry.SourceFilename, True, False)
        hw.Delete(HDFGroupName)
      End Using
    End If

    Return True
  End Function

  ''' <summary>
  ''' Returns true if the project geometry data hash does not match the result data hash.
  ''' </summary>
  Private Function HashNeedToRecompute() As Boolean
    Dim newHash As Byte() = ComputeSourceDataHash()
    ' Without a source hash there is nothing to compare, so no recompute is requested.
    If IsNothing(newHash) Then Return False
    Dim oldHash As Byte() = ReadStoredHash()
    If Hash.HashEquals(newHash, oldHash) Then Return False
    Return True
  End Function

  ''' <summary>
  ''' Returns the project geometry data hash.
  ''' </summary>
  Private Function ComputeSourceDataHash() As Byte()
    Dim geom As RASGeometry = Geometry
    If geom Is Nothing Then Return Nothing
    With geom
      If .XS.FeatureCount = 0 Then Return Nothing
      If .River.FeatureCount = 0 Then Return Nothing

      If .IsResultFile Then Return Nothing
      Dim junctions As RASJunction = .Junctions
      Dim river As RASRiver = .River
      Dim xs As RASXS = .XS

      ' The hash covers river, bank lines, edge lines, XSs and junctions in this fixed order.
      ' Changing the order or the set changes every hash and forces a recompute on the next check.
      Dim sourceHash As New Hash
      .River.MD5HashAppend(sourceHash)
      .BankLines.MD5HashAppend(sourceHash)
      .EdgeLines.MD5HashAppend(sourceHash)
      .XS.MD5HashAppend(sourceHash)
      .Junctions.MD5HashAppend(sourceHash)
      Return sourceHash.HashBytes
    End With
  End Function

  ''' <summary>
  ''' Reads the stored hash from file and returns it.
  ''' </summary>
  Private Function ReadStoredHash() As Byte()
    If Not IO.File.Exists(Me.SourceFilename) Then Return Nothing
    Using hr As New H5Assist.H5Reader(Me.SourceFilename)
      ' Nothing is returned unless the file, the group and the attribute all exist.
      If hr.ExistsAsGroup(HDFGroupName) AndAlso hr.ExistsAsAttribute(HDFGroupName, HashAttributeName) Then
        Dim storedHash As Byte() = Nothing
        If hr.TryReadAttribute(HDFGroupName, HashAttributeName, storedHash) Then
          Return storedHash
        End If
      End If
    End Using
    Return Nothing
  End Function

  'Messages for identifying potential error problems with the Interpolation Surface
  ''' <summary>
  ''' Examines the last set of points and derives any problems that there may be
  ''' with the interpolation surface.
  ''' </summary>
  Private Sub ComputeListOfProblems()
    Dim _isTable = FeatureTable()

    _currentProblems.Clear()

    With Geometry
      Dim _junct = .Junctions
      Dim _river = .River
      Dim _rxs = .XS

      Dim _rxsTable = _rxs.FeatureTable

      ' The times are recorded before any early exit, so they always describe the data this list
      ' was checked against.
      _currentProblemJunctionTime = _junct.FeaturesTime()
      _currentProblemRiverTime = _river.FeaturesTime()
      _currentProbemXSTime = _rxs.FeaturesTime()

      If _rxs.FeatureCount = 0 Then Exit Sub
      'hack to see if we have an interpolation surface currently
      If _isTable.Rows.Count = 0 Then
        _currentProblems.Add("There are no stored interpolation surface")
        Exit Sub
      End If

      Dim USColIndex = _isTable.Columns.IndexOf(sUSXSID)
      Dim DSColIndex = _isTable.Columns.IndexOf(sDSXSID)

      If USColIndex = -1 OrElse DSColIndex = -1 Then
        'This should always be true.
        _currentProblems.Add("Interpolation surface layer does not have proper XS reference attributes")
        Exit Sub
      End If

      Dim _rxscount = _rxs.FeatureCount

      'mark every cross section that has an interpolation surface
      '    this identifies every cross section that has at least one surface
      Dim hasISs(_rxscount - 1) As Boolean

      Dim uXS, dXS As Integer
      For Each r As Data.DataRow In _isTable.Rows
        uXS = Utility.Form.DataRowItemToInteger(r, USColIndex, Integer.MinValue)
        dXS = Utility.Form.DataRowItemToInteger(r, DSColIndex, Integer.MinValue)

        ' A missing cell reads as Integer.MinValue and lands here. Each message is added only
        ' once.
        If uXS < 0 OrElse dXS < 0 Then
          'Recovery but should not need to be needed.
          If Not _currentProblems.Contains("Interpolation surface not in geometry") Then _currentProblems.Add("Interpolation surface not in geometry")
        ElseIf uXS >= _rxscount OrElse dXS >= _rxscount Then
          'The renumbered XS left invalid references and the FeatureTable needs to be recomputed.
          If Not _currentProblems.Contains("Interpolation surface has XS(s) with incorrect fID references") Then _currentProblems.Add("Interpolation surface has XS(s) with incorrect fID references")
        Else
          ' Only rows with both IDs in range mark their XSs.
          hasISs(uXS) = True
          hasISs(dXS) = True
        End If
      Next

      'If an XS is not referenced by any surface then it is missing from the interpolation surface.
      Dim missingXS As New List(Of Integer)

      For i = 0 To _rxs.FeatureCount - 1
        If hasISs(i) = False Then
          missingXS.Add(i)
        End If
      Next

      If missingXS.Count > 0 Then
        _currentProblems.Add("Stored Interpolation Surface does not contain XS'(s) at:")

        Dim xIndex = _rxsTable.Columns.IndexOf("River")
        Dim yIndex = _rxsTable.Columns.IndexOf("Reach")
        Dim sIndex = _rxsTable.Columns.IndexOf("River Station")

        For i = 0 To missingXS.Count - 1
          Dim fID As Integer = missingXS(i)
          Dim row As Data.DataRow = _rxsTable.Rows(fID)
          Dim x = Utility.Form.DataRowItemToString(row, xIndex)
          Dim y = Utility.Form.DataRowItemToString(row, yIndex)
          Dim s = Utility.Form.DataRowItemToString(row, sIndex)
          _currentProblems.Add("   " + x.PadRight(18) + y.PadRight(18) + s)
          'if there is too large a list
          If i > 10 Then
            ' The check runs after a row is added, so at most 12 rows are listed before the
            ' ellipsis, which ends the whole method.
            _currentProblems.Add("   ...")
            Exit Sub
          End If
        Next
      End If

    End With
  End Sub

  ''' <summary>
  ''' Rebuilds every surface from scratch: one per pair of consecutive XSs along each river, then
  ''' one per upstream-to-downstream XS pair around each junction. Any exception reports a message
  ''' and returns False, so a single failing pair abandons the whole run.
  ''' </summary>
  Public Function ComputeInterpolationSurface() As Boolean

    Dim g As RASGeometry = Me.Geometry

    With g
      Dim fid As Integer
      Dim junct As RASJunction = .Junctions
      Dim river As RASRiver = .River
      Dim xs As RASXS = .XS

      ' Without XSs or rivers nothing can be built, so any stored surfaces are removed from the
      ' file.
      If xs.FeatureCount = 0 OrElse river.FeatureCount = 0 Then
        Using hw As New H5Assist.H5Writer(Me.SourceFilename, True, False)
          hw.Delete(HDFGroupName)
        End Using
        Return False
      End If

      Try
        ' Bank and edge lines must exist before building, because GetExistingStreamLinePoints
        ' matches against them. The final hash is taken after this step, so it covers any lines
        ' generated here.
        .BankLines.EnsureBankLines()
        .EdgeLines.EnsureEdgeLines()

        'Delete the entire table and start from scratch -- but accelerate it.
        Using New FeatureTableReloadSuppressor(Me)
          ResetFeatureTable()
          Console.WriteLine("LAYER=" + Name)
          SharedData.ReportMessage("Computing XS Interpolation Surface", False, False)

          Dim sw As New Stopwatch
          sw.Start()

          Dim sf As New SurfaceFactory(g)

          ' Count cross sections
          Dim totalSurfaces As Integer = 0
          For fid = 0 To river.FeatureCount - 1
            totalSurfaces += .RiverXSIntersections(fid).Count
          Next

          Dim currentCount As Integer = 0

          ' Create data structures to hold interpolation data to speed interpolation
          Dim usXS As New XSInterpolationData(g)
          Dim dsXS As New XSInterpolationData(g)

          ' Preallocate data
          Dim streamLine As New PointMs
          Dim leftIntConstraint As New PointMs
          Dim rightIntConstraint As New PointMs

          ' Create interpolation surfaces
          For fid = 0 To river.FeatureCount - 1

            ' Get geo references
            Dim riverGeom As Polyline = river.GetPolyline(fid)
            Dim xsIntersects As List(Of PolylineIntersection) = .RiverXSIntersections(fid)

            ' Process any section of river encased by two XSs
            For i = 1 To xsIntersects.Count - 1

              ' Get the river and XS intersection point
              Dim xsIntersect1 As PolylineIntersection = xsIntersects(i - 1)
              Dim xsIntersect2 As PolylineIntersection = xsIntersects(i)

              ' Get the section of river between the two XSs
              riverGeom.PointSubsection(xsIntersect1.APointOnPolyline, xsIntersect2.APointOnPolyline, streamLine)
              streamLine.FilterXY(g.FilterToleranceTIN)

              ' Get the XS numbers that cover this section of river
              Dim i1 As Integer = xsIntersect1.BPolylineIndex
              Dim i2 As Integer = xsIntersect2.BPolylineIndex

              ' A river that meets the same XS at two consecutive intersections yields no surface
              ' and no progress step.
              If i1 <> i2 Then
                ' Add the interpolation surface feature
                usXS.SetXS(i1)
                dsXS.SetXS(i2)
                Dim surfaceTin As Tin = sf.XStoXSSurface(i1, i2, streamLine, xsIntersect1, xsIntersect2, usXS, dsXS)
                If surfaceTin IsNot Nothing Then
                  AddInterpolationSurface(surfaceTin, i1, i2)
                End If

                'update progress
                currentCount += 1
                Console.WriteLine("PROGRESS=" + CStr(currentCount / totalSurfaces))
              End If

            Next i

          Next fid

          If junct IsNot Nothing AndAlso junct.FeatureCount > 0 Then

            ' Generate TINs for this junction
            For fid = 0 To junct.FeatureCount - 1
              ' The XSs around a junction are treated as a closed ring, so index 0 follows the
              ' last index.
              Dim xs2 As List(Of XStoJunction) = junct.XSsAroundJunction(fid)
              Dim junctionInclusiveStream(xs2.Count - 1) As PointMs
              For S = 0 To xs2.Count - 1
                Dim prevS As Integer = S - 1
                If prevS < 0 Then prevS = xs2.Count - 1

                Dim atS As XStoJunction = xs2(S)
                Dim prevAtS As XStoJunction = xs2(prevS)

                'get the shared intersection point
                'atS's XS should be up downstream of its intersection with the junction.
                streamLine.Clear()
                streamLine.AddRange(atS.XStoJunction)
                streamLine.AddRangeReverse(prevAtS.XStoJunction)
                streamLine.FilterXY(g.FilterToleranceTIN)

                'In 1-D Solution the main stream segments between XSs terminate at the first and last XS...
                'not exactly at the centroid of Centerline, LOB, and ROB.

                Dim ppts As New PointMs
                If atS.XSupstreamOfJunction Then
                  ppts.Add(atS.XSPolyline.FirstPointM) 'Pick up downstream from start of XS
                Else
                  ppts.Add(atS.XSPolyline.LastPointM) 'Pick up downstream from end of XS
                End If

                If prevAtS.XSupstreamOfJunction Then
                  ppts.Add(prevAtS.XSPolyline.LastPointM) 'Work up to end of XS of prev
                Else
                  ppts.Add(prevAtS.XSPolyline.FirstPointM) 'Work up to front of XS of prev
                End If

                junctionInclusiveStream(S) = ppts
              Next

              For S1 = 0 To xs2.Count - 1
                For S2 = 0 To xs2.Count - 1
                  If S1 <> S2 Then

                    Dim atS1 As XStoJunction = xs2(S1)
                    Dim atS2 As XStoJunction = xs2(S2)

                    Dim doTIN As Boolean
                    ' Surfaces are built only from an XS upstream of the junction to one
                    ' downstream of it. For example, with XSs 0 and 1 upstream and XS 2
                    ' downstream, the pairs (0,2) and (1,2) give two surfaces.
                    doTIN = atS1.XSupstreamOfJunction
                    doTIN = doTIN And (Not atS2.XSupstreamOfJunction)
                    If doTIN Then

                      'left Bank Interploator
                      leftIntConstraint.Clear()

                      'first list from currS (S1) to nextS up, backward up the stream until S2...
                      leftIntConstraint.AddRange(junctionInclusiveStream(S1))
                      ' This walks the ring backwards from S1, adding each XS and its gap, and
                      ' stops on reaching S2 without adding it. The direction in which each XS
                      ' polyline is added depends on XSupstreamOfJunction.
                      Dim nextS As Integer = S1
                      Do
                        nextS -= 1
                        If nextS = -1 Then nextS = xs2.Count - 1
                        If nextS = S2 Then Exit Do

                        'check to see if next one is streaming away
                        Dim nextGuy = xs2(nextS)
                        If nextGuy.XSupstreamOfJunction Then
                          leftIntConstraint.AddRangeReverse(nextGuy.XSPolyline)
                        Else
                          leftIntConstraint.AddRange(CType(nextGuy.XSPolyline, IPoints))
                        End If

                        leftIntConstraint.AddRange(junctionInclusiveStream(nextS))
                      Loop
                      leftIntConstraint.FilterXY(g.FilterToleranceTIN)

                      'right bank interpolator...
                      rightIntConstraint.Clear()
                      ' This walks forward from S1, adding gaps and XSs in the opposite direction
                      ' to the left walk. The gap of S2 then closes the line.
                      nextS = S1
                      Do
                        nextS += 1
                        If nextS = xs2.Count Then nextS = 0
                        If nextS = S2 Then Exit Do

                        rightIntConstraint.AddRangeReverse(junctionInclusiveStream(nextS))
                        Dim nextGuy = xs2(nextS)
                        If nextGuy.XSupstreamOfJunction Then
                          rightIntConstraint.AddRange(CType(nextGuy.XSPolyline, IPoints))
                        Else
                          rightIntConstraint.AddRangeReverse(nextGuy.XSPolyline)
                        End If
                      Loop
                      rightIntConstraint.AddRangeReverse(junctionInclusiveStream(S2))
                      rightIntConstraint.FilterXY(g.FilterToleranceTIN)

                      Dim intS1 As PolylineIntersection = atS1.Intersection
                      Dim intS2 As PolylineIntersection = atS2.Intersection

                      Dim i1 As Integer = intS1.BPolylineIndex
                      Dim i2 As Integer = intS2.BPolylineIndex
                      usXS.SetXS(i1)
                      dsXS.SetXS(i2)

                      streamLine.Clear()
                      streamLine.AddRange(atS1.XStoJunction)
                      streamLine.AddRangeReverse(atS2.XStoJunction)
                      streamLine.FilterXY(g.FilterToleranceTIN)

                      Dim surfaceTin As Tin = sf.XStoXSSurface(i1, i2, streamLine, intS1, intS2, usXS, dsXS, leftIntConstraint, rightIntConstraint)

                      If surfaceTin IsNot Nothing Then AddInterpolationSurface(surfaceTin, i1, i2)

                      'update progress
                      currentCount += 1
                      Console.WriteLine("PROGRESS=" + CStr(currentCount / totalSurfaces))

                    End If
                  End If
                Next
              Next

            Next
          End If
          sw.Stop()
          SharedData.ReportMessage("XS Interpolation Surface generated in " + CStr(sw.ElapsedMilliseconds) + " ms", True, False)
          LoadNormalizedMTIN()
          _renderOrder = Nothing
          SaveFeatureTable()
          ' The hash is written only after a complete build. A run that throws never records a
          ' hash for this source data.
          Using hw As New H5Assist.H5Writer(Me.SourceFilename, True, False)
            hw.WriteAttribute(HDFGroupName, HashAttributeName, ComputeSourceDataHash)
          End Using

          'update progress
          Console.WriteLine("PROGRESS=1")

          Return True
        End Using

      Catch ex As Exception
        SharedData.ReportMessage("Error generating interpolation surface", False, False)
        SharedData.ReportMessage("  " + ex.Message, False, False)
        Return False
      End Try
    End With

  End Function

  Private Sub AddInterpolationSurface(surfaceTin As Tin, usxsid As Integer, dsxsid As Integer)
    Dim row As DataRow = AddFeature(surfaceTin)
    row(sUSXSID) = usxsid
    row(sDSXSID) = dsxsid
  End Sub

  ''' <summary>
  ''' Maps each cross section to the interpolation surface upstream and downstream of it (-1 if none).
  ''' </summary>
  Public Sub XSIDsToISIDMap(ByRef usISID As Integer(), ByRef dsISID As Integer())
    Dim xs As RASXS = Geometry.XS
    ' With no XSs, the arrays are left as they were passed in.
    If xs.FeatureCount = 0 Then Return
    ReDim usISID(xs.FeatureCount - 1)
    ReDim dsISID(xs.FeatureCount - 1)
    Utility.Math.ArraySetAll(usISID, -1)
    Utility.Math.ArraySetAll(dsISID, -1)
    For fid As Integer = 0 To FeatureCount() - 1
      FeatureRow(fid)
      Dim usxsid As Integer = GetUpstreamXSID(fid)
      Dim dsxsid As Integer = GetDownstreamXSID(fid)
      ' When several surfaces share an XS, as at junctions, the highest fid is kept.
      If usxsid >= 0 AndAlso usxsid < dsISID.Length Then dsISID(usxsid) = fid
      If dsxsid >= 0 AndAlso dsxsid < usISID.Length Then usISID(dsxsid) = fid
    Next
  End Sub

#Region "Interpolation Data Structure"

  ''' <summary>
  ''' Data structure to provide fast access to variables used in interpolation process
  ''' This structure will avoid large memory allocations inside of inner loops.
  ''' </summary>
  Private Class XSInterpolationData

    Private _geom As RASGeometry
    Private _filterTolerance As Double

    Private _xs As RASXS
    Private _xsid As Integer
    Private _row As DataRow
    Private _polyline As Polyline
    Private _banks As BankProperties

    Public Sub New(geom As RASGeometry)
      _geom = geom
      _xs = geom.XS
      _filterTolerance = geom.FilterToleranceTIN
    End Sub

    ''' <summary>
    ''' Must be called before ComputeParts for each pair. The bank and edge crossings are sorted
    ''' with CompareB.
    ''' </summary>
    Public Sub SetXS(xsid As Integer)
      _xsid = xsid
      _polyline = _xs.GetPolyline(xsid)
      _banks = _geom.XS.GetBankProperties(xsid)
      BankIntersections = _geom.XSIntersectBanks(xsid)
      EdgeIntersections = _geom.XSIntersectEdges(xsid)
      BankIntersections.Sort(AddressOf PolylineIntersection.CompareB)
      EdgeIntersections.Sort(AddressOf PolylineIntersection.CompareB)
    End Sub

    Public ReadOnly Property XSID As Integer
      Get
        Return _xsid
      End Get
    End Property

    Public ReadOnly Property Polyline As Polyline
      Get
        Return _polyline
      End Get
    End Property

    Public ReadOnly Property Banks As BankProperties
      Get
        Return _banks
      End Get
    End Property

    Public LOB As New PointMs
    Public LCh As New PointMs
    Public RCh As New PointMs
    Public ROB As New PointMs


    Public BankIntersections As List(Of PolylineIntersection)
    Public EdgeIntersections As List(Of PolylineIntersection)

    ''' <summary>
    ''' Stamps a constant Z on all four parts. M runs -2..-1 over the left overbank, -1..0 and 0..1
    ''' over the two channel halves, and 1..2 over the right overbank.
    ''' </summary>
    Public Sub ComputeParts(z As Double, IntersectPoint As PointOnPolyline)

      _polyline.PointsBeforePoP(_banks.LeftBankPoint, LOB)
      _polyline.PointSubsection(_banks.LeftBankPoint, IntersectPoint, LCh)
      _polyline.PointSubsection(IntersectPoint, _banks.RightBankPoint, RCh)
      _polyline.PointsAfterPoP(_banks.RightBankPoint, ROB)

      LOB.FilterXY(_filterTolerance)
      LCh.FilterXY(_filterTolerance)
      RCh.FilterXY(_filterTolerance)
      ROB.FilterXY(_filterTolerance)

      LOB.SetLinearZM(z, z, -2, -1)
      LCh.SetLinearZM(z, z, -1, 0)
      RCh.SetLinearZM(z, z, 0, 1)
      ROB.SetLinearZM(z, z, 1, 2)

    End Sub

    Public Function Description() As String
      Return "River: " + River() + "  Reach: " + Reach() + "  River Station: " + RS()
    End Function

    Public Function River() As String
      Return _xs.GetRiverName(_xsid)
    End Function

    Public Function Reach() As String
      Return _xs.GetReachName(_xsid)
    End Function

    Public Function RS() As String
      Return _xs.GetRiverStationName(_xsid)
    End Function

  End Class

#End Region

  Private Class SurfaceFactory

    'We will need to bail this can of worms wide open to get decent surfaces.
    'They are currently limited to being ribbons
    'Uses a bunch of arbitrary heuristics for it.

    Private osf As OffsetStreamLinesFactory
    Private filterToleranceTIN As Double
    Private Banks As RASBankLines
    Private Edges As RASEdgeLines

    Private Rstream As New PointMs
    Private RBstream As New PointMs
    Private stream As New PointMs
    Private LBstream As New PointMs
    Private Lstream As New PointMs
    Private perimeterPointMs As New PointMs
    Private breakLines As New List(Of PointMs)

    Private intersections As New List(Of PointIntersect)
    Private region As New PointMs
    Private merged As New PointMs

    Public Sub New(geom As RASGeometry)
      filterToleranceTIN = geom.FilterToleranceTIN
      Banks = geom.BankLines
      Edges = geom.EdgeLines
      ' Offset lines use twice the XY filter tolerance.
      osf = New OffsetStreamLinesFactory(geom.FilterToleranceXY * 2)
    End Sub

    ''' <summary>
    ''' Given two XSes, (reduced form), and coordinatesMap populates the stream and region coordinatesMap for the pair of XSes between 
    ''' </summary>
    ''' <param name="usxsid">fId for the upstream XS</param>
    ''' <param name="dsxsid">fId for the downstream XS</param>
    ''' <returns></returns>
    Public Function XStoXSSurface(
          usxsid As Integer, dsxsid As Integer,
          stream As PointMs,
          usIntersect As PolylineIntersection,
          dsIntersect As PolylineIntersection,
          us As XSInterpolationData,
          ds As XSInterpolationData,
          Optional leftConstraint As PointMs = Nothing,
          Optional rightConstraint As PointMs = Nothing) As Tin

      ' The upstream XS gets Z = 1 and the downstream XS gets Z = 0. StreamMtoStripM later relies
      ' on these exact values to find the two edges.
      us.ComputeParts(1, usIntersect.BPointOnPolyline)
      ds.ComputeParts(0, dsIntersect.BPointOnPolyline)

      'LBstream, RBstream, Lstream, Rstream

      If GetExistingStreamLinePoints(us.Banks.LeftBankPoint, ds.Banks.LeftBankPoint, us.BankIntersections, ds.BankIntersections, Banks, LBstream) Then
        LBstream.FilterXY(filterToleranceTIN)
      Else
        osf.ComputeOffset(stream,
                          usIntersect.BPointOnPolyline, dsIntersect.BPointOnPolyline,
                          us.Polyline, us.Banks.LeftBankPoint,
                          ds.Polyline, ds.Banks.LeftBankPoint,
                          LBstream) 'offsetStream:POP
      End If

      If GetExistingStreamLinePoints(us.Banks.RightBankPoint, ds.Banks.RightBankPoint, us.BankIntersections, ds.BankIntersections, Banks, RBstream) Then
        RBstream.FilterXY(filterToleranceTIN)
      Else
        osf.ComputeOffset(stream,
                    usIntersect.BPointOnPolyline, dsIntersect.BPointOnPolyline,
                    us.Polyline, us.Banks.RightBankPoint,
                    ds.Polyline, ds.Banks.RightBankPoint,
                    RBstream) 'offsetStream:POP
      End If

      If GetExistingStreamLinePoints(us.Polyline.FirstPointOnPolyline, ds.Polyline.FirstPointOnPolyline, us.EdgeIntersections, ds.EdgeIntersections, Edges, Lstream) Then
        Lstream.FilterXY(filterToleranceTIN)
      Else
        osf.ComputeOffset(stream,
                    usIntersect.BPointOnPolyline, dsIntersect.BPointOnPolyline,
                    us.Polyline, us.Polyline.FirstPointOnPolyline,
                    ds.Polyline, ds.Polyline.FirstPointOnPolyline,
                    Lstream) 'offsetStream:POP
      End If

      If GetExistingStreamLinePoints(us.Polyline.LastPointOnPolyline, ds.Polyline.LastPointOnPolyline, us.EdgeIntersections, ds.EdgeIntersections, Edges, Rstream) Then
        Rstream.FilterXY(filterToleranceTIN)
      Else
        osf.ComputeOffset(stream,
                           usIntersect.BPointOnPolyline, dsIntersect.BPointOnPolyline,
                           us.Polyline, us.Polyline.LastPointOnPolyline,
                           ds.Polyline, ds.Polyline.LastPointOnPolyline,
                           Rstream) 'offsetStream:POP
      End If

      If leftConstraint IsNot Nothing Then MergeAtIntersections(Lstream, leftConstraint, True)
      If rightConstraint IsNot Nothing Then MergeAtIntersections(Rstream, rightConstraint, False)

      ' Only the stream line gets a fixed Z, running from 1 to 0. Bank and edge lines get a fixed
      ' M but a NaN Z, which SolveLaplaceZM fills in.
      Lstream.SetZM(Double.NaN, -2)
      LBstream.SetZM(Double.NaN, -1)
      stream.SetLinearZM(1, 0, 0, 0)
      RBstream.SetZM(Double.NaN, 1)
      Rstream.SetZM(Double.NaN, 2)

      Dim answerTin As Tin

      'hotspot: smaller is better.
      Dim maxEdgeLengths As Double = Utility.Math.Max3(stream.ComputeLength() / 2, us.Polyline.Length / 8, ds.Polyline.Length / 8)

      Dim filterTolerance As Double = filterToleranceTIN * 2
      Dim rTIN As DevelopmentTin = Nothing
      ' A ribbon TIN is used only when all five lines lie within twice the TIN filter tolerance of
      ' their end-to-end chords. Any bent line switches to the constrained Delaunay TIN.
      Try
        'IF points are mostly on straight lines then use ribbon else use DT
        If Not MostlyStraight(LBstream, filterTolerance) OrElse Not MostlyStraight(RBstream, filterTolerance) OrElse Not MostlyStraight(stream, filterTolerance) OrElse Not MostlyStraight(Lstream, filterTolerance) OrElse Not MostlyStraight(Rstream, filterTolerance) Then

          'Set-up closing stream to reflect the true nature of the Perimeter
          Rstream.Reverse()
          ' These lists are reversed in place so the perimeter runs around the region in one
          ' direction. This does not carry into the next pair because ComputeParts refills the XS
          ' parts.
          us.ROB.Reverse() : us.RCh.Reverse() : us.LCh.Reverse() : us.LOB.Reverse()

          perimeterPointMs.Clear()

          perimeterPointMs.AddRange(Lstream, False, True)
          perimeterPointMs.AddRange(ds.LOB)
          perimeterPointMs.AddRange(ds.LCh, True, False)
          perimeterPointMs.AddRange(ds.RCh, True, False)
          perimeterPointMs.AddRange(ds.ROB, True, False)

          perimeterPointMs.AddRange(Rstream, True, True)
          perimeterPointMs.AddRange(us.ROB)
          perimeterPointMs.AddRange(us.RCh, True, False)
          perimeterPointMs.AddRange(us.LCh, True, False)
          perimeterPointMs.AddRange(us.LOB, True, False)

          Dim breaklinePolylines As New List(Of Polyline)
          breaklinePolylines.Add(New Polyline(LBstream))
          breaklinePolylines.Add(New Polyline(stream))
          breaklinePolylines.Add(New Polyline(RBstream))

          ' For example, banks 60 apart upstream and 40 apart downstream give a thin-triangle
          ' limit of 20.
          Dim d1 As Double = LBstream.First.DistanceTo(RBstream.First)
          Dim d2 As Double = LBstream.Last.DistanceTo(RBstream.Last)
          Dim maxThinTriangleEdgeLength = System.Math.Min(d1, d2) * 0.5 'covers a full depth of 2
          Dim f As New DelaunayTINFactory(filterToleranceTIN)
          rTIN = f.ComputeTIN(New Polygon(perimeterPointMs),
                               breaklinePolylines,
                               Nothing, Nothing, True,
                               maxEdgeLengths,
                               Nothing, Nothing, Nothing, Nothing,
                               maxThinTriangleEdgeLength)
        Else
          'The creates an add-on-to-the-left triangle for each pass.
          'If LBStream is clockwise then LB Region is counter-clockwise.
          Dim LBRegion As PointMs = New PointMs
          LBRegion.AddRange(us.LOB)
          LBRegion.AddRange(us.LCh, True, False)
          LBRegion.AddRange(us.RCh, True, False)
          LBRegion.AddRange(us.ROB, True, False)

          Dim RBRegion = New PointMs
          RBRegion.AddRange(ds.LOB)
          RBRegion.AddRange(ds.LCh, True, False)
          RBRegion.AddRange(ds.RCh, True, False)
          RBRegion.AddRange(ds.ROB, True, False)

          Dim reg As New List(Of IPoints)
          reg.Add(LBRegion)
          reg.Add(RBRegion)
          rTIN = RibbonTINFactory.CreateTIN(filterToleranceTIN, reg)
        End If
      Catch ex As Exception
        ' The exception is rethrown with both XS descriptions. The catch in
        ' ComputeInterpolationSurface then ends the whole run with False.
        Throw New Exception("Error creating TIN for region between XS's:" + vbCr + us.Description + vbCr + ds.Description + vbCr + "error = " + ex.Message)
      End Try

      ' A missing TIN, or one with no triangles, returns Nothing, and the caller skips the pair.
      If rTIN IsNot Nothing AndAlso rTIN.Triangles.Count > 0 Then
        answerTin = rTIN.MakeCleanTin.SolveLaplaceZM()
      Else
        answerTin = Nothing
      End If

      Return answerTin

    End Function

    ''' <summary>
    ''' Returns true if every interior point lies within tolerance of the segment from the first to the last point.
    ''' </summary>
    ''' <param name="points"></param>
    ''' <param name="tolerance">tolerance</param>
    ''' <returns></returns>
    ''' <remarks>Point sets with fewer than three points are considered straight.</remarks>
    Private Function MostlyStraight(ByVal points As PointMs, tolerance As Double) As Boolean
      'Users should really be passing the filter tolerance used to filter these points

      Dim nc As Integer = points.Count
      If nc < 3 Then Return True

      ' For example, with a tolerance of 0.02, a single interior point 0.03 off the chord makes
      ' the line not straight.
      Dim s As New SegmentM(points.First, points.Last)
      For i = 1 To nc - 2
        Dim p = points(i)
        Dim c As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined
        If s.DistanceToPoint(p, c) > tolerance Then
          Return False
        End If
      Next
      Return True
    End Function

    Private Function GetExistingStreamLinePoints(
          usPoint As PointOnPolyline, dsPoint As PointOnPolyline,
          usIntersections As List(Of PolylineIntersection),
          dsIntersections As List(Of PolylineIntersection),
          layer As PolylineFeatureLayer,
          streamline As PointMs) As Boolean

      'Get the POPs for existing stream lines at these points
      'If there is an existing POP at usPoint and dsPoint that are join by Polyline of layer
      'Add The subsection points of layer to streamline
      'Return true if done
      Dim dist As Double = filterToleranceTIN * 100
      If usIntersections IsNot Nothing AndAlso dsIntersections IsNot Nothing Then
        For Each x As PolylineIntersection In usIntersections
          If x.Point.CloseTo(usPoint.PointM, dist) Then
            For Each y As PolylineIntersection In dsIntersections
              ' Both crossings must belong to the same line of the layer, and the first such line
              ' found is used.
              If x.APolylineIndex = y.APolylineIndex Then
                If y.Point.CloseTo(dsPoint.PointM, dist) Then
                  Dim pl As Polyline = layer.GetPolyline(x.APolylineIndex)
                  pl.PointSubsection(x.APointOnPolyline, y.APointOnPolyline, streamline)
                  Return True
                End If
              End If
            Next
          End If
        Next
      End If
      Return False
    End Function

    'I'm not convinced that the logic is perfectly correct with special attention to eliminating skinny triangles
    Private Sub MergeAtIntersections(a As PointMs, b As PointMs, takeRight As Boolean)
      ' Merging happens only when a and b share both end points. Otherwise a is kept as it is.
      If b.Count = 0 Then Return
      If a.First.EqualXY(b.First) Then
        If a.Last.EqualXY(b.Last) Then
          a.Intersections(b, intersections)
          ' With fewer than two crossings there is no enclosed piece, so a is left unchanged.
          If intersections.Count > 1 Then
            merged.Clear()
            For i As Integer = 1 To intersections.Count - 1
              Dim x1 As PointIntersect = intersections(i - 1)
              Dim x2 As PointIntersect = intersections(i)

              region.Clear()
              region.AddRange(a, x1.APointOnPolyline, x2.APointOnPolyline)
              region.AddRangeReverse(b, x1.BPointOnPolyline, x2.BPointOnPolyline)
              Dim area As Double = region.ComputeArea
              ' For each piece between consecutive crossings, the sign of the area enclosed by a
              ' and reversed b decides which line is kept. takeRight flips the test, so the left
              ' and right constraints keep opposite sides.
              If (takeRight And area > 0) Or (Not takeRight And area < 0) Then
                merged.AddRange(a, x1.APointOnPolyline, x2.APointOnPolyline)
              Else
                merged.AddRange(b, x1.BPointOnPolyline, x2.BPointOnPolyline)
              End If
            Next
            a.Clear()
            a.AddRange(merged)
          End If
        End If
      End If
    End Sub
  End Class

  Private Structure USDSXSID
    Dim usxsid As Integer
    Dim dsxsid As Integer
  End Structure

  ' Since storing one surface per XS can result in a LOT of surfaces,
  ' the surface that is interpolated for a given XS overlay is the interpolated surface
  ' that falls halfway between the cross sections.
  ''' <summary>
  ''' Allow you to create an interpolation surface for a given cross section
  ''' that is half way between the two closest cross sections that
  ''' also ties into the existing Interpolation surface set.
  ''' </summary>
  ''' <remarks>The surface never reads or writes itself to the stream file.</remarks>
  Public Class StreamMtoStripM
    Private _usM0 As Single
    Private _dsM0 As Single

    Public Sub New(ByVal tin As Tin)
      'the normalized TIN has mapped US, DS edges to M = -1, 1 respectively
      'It should have upstream LOB = -2 and downstream LOB shifted +1: 1, 2

      Dim usm0 As Integer = -1
      Dim usm_1 As Integer = -1
      Dim usm1 As Integer = -1
      Dim dsm0 As Integer = -1
      Dim dsm_1 As Integer = -1
      Dim dsm1 As Integer = -1
      For i As Integer = 0 To tin.Count - 1
        Dim pt As PointM = tin.PointM(i)
        ' Z = 1 marks the upstream edge and Z = 0 the downstream edge, as stamped by ComputeParts.
        ' On each edge the loop picks the points whose M is nearest 0 (stream), -1 (left bank) and
        ' 1 (right bank). Z is compared exactly, so points with any other Z are ignored.
        If pt.Z = 1 Then
          If usm0 = -1 OrElse System.Math.Abs(pt.M) < System.Math.Abs(tin.M(usm0)) Then usm0 = i
          If usm_1 = -1 OrElse System.Math.Abs(pt.M + 1) < System.Math.Abs(tin.M(usm_1) + 1) Then usm_1 = i
          If usm1 = -1 OrElse System.Math.Abs(pt.M - 1) < System.Math.Abs(tin.M(usm1) - 1) Then usm1 = i
        ElseIf pt.Z = 0 Then
          If dsm0 = -1 OrElse System.Math.Abs(pt.M) < System.Math.Abs(tin.M(dsm0)) Then dsm0 = i
          If dsm_1 = -1 OrElse System.Math.Abs(pt.M + 1) < System.Math.Abs(tin.M(dsm_1) + 1) Then dsm_1 = i
          If dsm1 = -1 OrElse System.Math.Abs(pt.M - 1) < System.Math.Abs(tin.M(dsm1) - 1) Then dsm1 = i
        End If
      Next
      ' A TIN with no points at exactly Z = 1 or Z = 0 has no edge to measure. The exception then
      ' leaves LoadNormalizedMTIN and stops the rest of the layer's normalization.
      If usm_1 = -1 OrElse usm0 = -1 OrElse usm1 = -1 OrElse dsm_1 = -1 OrElse dsm0 = -1 OrElse dsm1 = -1 Then
        Throw New Exception("Bad interpolation surface.")
      End If
      Dim usL As Single = tin.PointM(usm0).DistanceTo(tin.PointM(usm_1))
      Dim usH As Single = tin.PointM(usm0).DistanceTo(tin.PointM(usm1))
      Dim dsL As Single = tin.PointM(dsm0).DistanceTo(tin.PointM(dsm_1))
      Dim dsH As Single = tin.PointM(dsm0).DistanceTo(tin.PointM(dsm1))
      ' The stream point's share of the bank-to-bank distance is mapped onto -1..1. For example,
      ' usL = 30 and usH = 10 give 30 / 40 * 2 - 1 = 0.5, and equal halves give 0.
      _usM0 = CSng(usL / (usL + usH) * 2.0 - 1.0)
      _dsM0 = CSng(dsL / (dsL + dsH) * 2.0 - 1.0)
    End Sub

    Public Function MStrip(ByVal pt As PointM) As Double
      'the normalized MTIN has mapped Z to M so we remember the ZM already.
      If pt.M <= -1 Then
        Return pt.M
      ElseIf pt.M >= 1 Then
        Return pt.M
      ElseIf pt.M < 0 Then
        ' The M range -1..0 is stretched to -1.._usM0. At M = -1, 0 and 1 both branches return -1,
        ' the edge value and 1, so the mapping joins the unchanged overbanks without a jump. For
        ' example, M = -0.5 with _usM0 = 0.5 gives usM = -0.25.
        Dim usM As Double = pt.M * (_usM0 + 1.0) + _usM0
        Dim dsM As Double = pt.M * (_dsM0 + 1.0) + _dsM0
        Return usM * pt.Z + dsM * (1 - pt.Z)
      Else
        ' The M range 0..1 is stretched to _usM0..1 on the upstream edge and to _dsM0..1 on the
        ' downstream edge, and the two are then blended by Z. For example, M = 0.5, Z = 0.5, _usM0
        ' = 0.5 and _dsM0 = 0 give usM = 0.75 and dsM = 0.5, so the result is 0.625.
        Dim usM As Double = pt.M * (1.0 - _usM0) + _usM0
        Dim dsM As Double = pt.M * (1.0 - _dsM0) + _dsM0
        Return usM * pt.Z + dsM * (1 - pt.Z)
      End If
    End Function
  End Class

  Private Shared ReadOnly InterpolationDefaultValues() As Double = New Double() {0, 1}
  ''' <summary>
  ''' These are the M breakpoints: -2 left edge, -1 left bank, 0 stream line, 1 right bank and 2
  ''' right edge, matching the values set in XStoXSSurface.
  ''' </summary>
  Private Shared ReadOnly InterpolationMDefaultValues() As Double = New Double() {-2, -1, 0, 1, 2}

End Class
