Imports ClipperLib
Imports System.IO

Public Class ContourBandRaster

  'Define contour bands. Represents cells having values that are >= MinRange and < MaxRange.
  Private _noData As Single = -9999

  Private _shpFilename As String

  Private _bandCount As Integer
  Private _bandMin() As Single
  Private _bandMax() As Single
  Private _bandXYFilename() As String
  ''' <summary>
  ''' One open writer per band. Records accumulate across every Contour call until Complete.
  ''' </summary>
  Private _bandBW() As BinaryWriter

  Private _currentRangeMin As Single
  Private _currentRangeMax As Single
  Private _currentBW As BinaryWriter

  'Save a contained polygon that can be used to exclude cells when processing higher elevation bands
  Private _containedPolygonFN As String
  Private _containedPolygonBW As BinaryWriter

  Private _currentXYFilename As String
  Private _currentRasterM As RasterM

  ''' <summary>
  ''' Single-band form, covering values from rangeMin up to but not including rangeMax.
  ''' </summary>
  Public Sub New(shapefilename As String, rangeMin As Single, rangeMax As Single)
    Me.New(shapefilename, {rangeMin}, {rangeMax})
  End Sub

  'This constructor supports the ability to createa series of coloured bands,
  '  which is required for extents polygons that describe max WSE and depth.
  Public Sub New(shapefilename As String, bandMin() As Single, bandMax() As Single)
    _shpFilename = shapefilename
    ' bandMax must have at least as many entries as bandMin.
    _bandCount = bandMin.Count
    ReDim _bandMin(0 To _bandCount - 1)
    ReDim _bandMax(0 To _bandCount - 1)
    ReDim _bandXYFilename(0 To _bandCount - 1)
    ReDim _bandBW(0 To _bandCount - 1)

    '-- Set up the contained polygon file.
    _containedPolygonFN = GetTempXYName()
    _containedPolygonFN = Path.ChangeExtension(_containedPolygonFN, ".contained.xy")
    _containedPolygonBW = New BinaryWriter(File.Open(_containedPolygonFN, FileMode.Create))

    ' Every band gets its own temp file, opened now and kept open until Complete or
    ' CloseBinaryWriters.
    For b = 0 To _bandCount - 1
      _bandMin(b) = bandMin(b)
      _bandMax(b) = bandMax(b)
      _bandXYFilename(b) = GetTempXYName()
      _bandBW(b) = New BinaryWriter(File.Open(_bandXYFilename(b), FileMode.Create))
    Next
  End Sub

  ''' <summary>
  ''' A new GUID name in the temp folder. Any existing file with that name is removed.
  ''' </summary>
  Private Shared Function GetTempXYName() As String
    Dim XYFilename = Path.GetTempPath & Path.DirectorySeparatorChar & Guid.NewGuid.ToString & ".xy"
    If File.Exists(XYFilename) Then File.Delete(XYFilename)
    Return XYFilename
  End Function

  ''' <summary>
  ''' Single.MaxValue and Single.MinValue mark open-ended bands and are written as "Max" and "Min".
  ''' </summary>
  Private Shared Function RangeName(v As Single) As String
    Dim vText As String = Format(v, "")
    If v = Single.MaxValue Then vText = "Max"
    If v = Single.MinValue Then vText = "Min"
    Return vText
  End Function

  Private Sub SetCurrentBand(b As Integer)
    _currentRangeMin = _bandMin(b)
    _currentRangeMax = _bandMax(b)
    _currentBW = _bandBW(b)
    _currentXYFilename = _bandXYFilename(b)
  End Sub

  'Generate polygons representing contours.
  Public Sub ContourTINValues(TIN As Tin, values() As Single, Optional ReportProgress As Action(Of Integer) = Nothing)
    ContourTIN(TIN, Function(i As Integer) As Single
                      Return values(i)
                    End Function, ReportProgress)
  End Sub
  Public Sub ContourTINZ(TIN As Tin)
    ContourTIN(TIN, Function(i As Integer) As Single
                      Return TIN.Z(i)
                    End Function)
  End Sub
  Public Sub ContourTINM(TIN As Tin)
    ContourTIN(TIN, Function(i As Integer) As Single
                      Return TIN.M(i)
                    End Function)
  End Sub

  'Generate polygons representing contours.
  Private Sub ContourTIN(tinModel As Tin, v As Func(Of Integer, Single), Optional ReportProgress As Action(Of Integer) = Nothing)
    If ReportProgress Is Nothing Then
      ReportProgress = Sub(i As Integer)
                       End Sub
    End If
    ReportProgress(0)

    ' An empty TIN returns after reporting 0 and never reports 100.
    If tinModel.TriangleCount = 0 Then Exit Sub
    Dim clip As New Clipper

    Dim pathCount As Integer
    Dim clipperPath As New List(Of IntPoint)
    Dim points As New PointMs()
    points.Capacity = 5

    'Determine indexing extents
    Dim spatialIndexDimensions As Integer = Math.Min(64, tinModel.TriangleCount / 1024 / 4)
    ' The size is TriangleCount / 4096, capped at 64. For example, 1,000,000 triangles give 64 and
    ' 10,000 give 2. Fewer than about 2048 round to 0 and are raised to 1.
    If spatialIndexDimensions <= 0 Then spatialIndexDimensions = 1

    'Create spatial index
    Dim binIndex = New SpatialIndex(Of Integer)(tinModel, spatialIndexDimensions)

    'Create spatial bins
    For t = 0 To tinModel.TriangleCount - 1
      binIndex.Add(tinModel.TriangleExtent(t), t)
    Next

    ReportProgress(10)
    Dim progressCounter As Integer = 10
    ' Each band takes an equal share of the progress after the first 10 percent.
    Dim stepProgress = 1 / _bandCount

    '-- Output the bands of a given depth in each call to Complete. Start with each bin separately (default configuration).
    For b = 0 To _bandCount - 1
      SetCurrentBand(b)

      'Create contours
      For i = 0 To binIndex.Bins.Count - 1
        Dim binProgress As Double = CDbl(i + 1) / CDbl(binIndex.Bins.Count)
        ReportProgress(progressCounter + (100 * binProgress * stepProgress))

        ' Each non-empty bin is merged on its own. Polygons from different bins are joined only by
        ' the later merge in Complete.
        If binIndex.Bins(i).Count = 0 Then Continue For

        clip.Clear()
        pathCount = 0

        For Each t In binIndex.Bins(i)

          'Get triangle
          Dim triangleID0 As Integer
          Dim triangleID1 As Integer
          Dim triangleID2 As Integer
          tinModel.TrianglePoints(t, triangleID0, triangleID1, triangleID2)

          Dim triangleElev0 As Single = v(triangleID0)
          Dim triangleElev1 As Single = v(triangleID1)
          Dim triangleElev2 As Single = v(triangleID2)

          ' No-data is an exact match with -9999. A triangle with any vertex at that value is
          ' dropped as a whole.
          If triangleElev0 = _noData OrElse triangleElev1 = _noData OrElse triangleElev2 = _noData Then Continue For

          Dim P0 As PointM = tinModel.PointM(triangleID0)
          Dim P1 As PointM = tinModel.PointM(triangleID1)
          Dim P2 As PointM = tinModel.PointM(triangleID2)

          If ContourBandTriangle(P0, triangleElev0, P1, triangleElev1, P2, triangleElev2, points) Then AddPointsToClipper(clip, pathCount, clipperPath, points)

        Next

        If pathCount = 0 Then Continue For
        Dim clipperPolygons As List(Of List(Of IntPoint)) = GeoProcessing.MergeClipperPoints(clip)

        'Write to file
        WriteClipperPolygonsToBinary(_currentBW, clipperPolygons)

      Next   'e.g. spatial bin collection

      progressCounter = progressCounter + (stepProgress * 100)
    Next  'Band

    ReportProgress(100)
  End Sub

  ''' <summary>
  ''' Appends to points the outline of the part of the triangle whose values lie in the current
  ''' band. Returns False when nothing of it is in the band, and then points is left as it was.
  ''' </summary>
  Private Function ContourBandTriangle(pt0 As PointM, v0 As Single, pt1 As PointM, v1 As Single, pt2 As PointM, v2 As Single, points As PointMs) As Boolean
    'Determines how to represent a triangle to the contour band, using the RasMapperLib.Utility.Math.MaxMin3 function.
    'This is done because a single triangle may be represented by several contours.
    Dim maxZ As Single, minZ As Single
    RasMapperLib.Utility.Math.MaxMin3(v0, v1, v2, maxZ, minZ)

    ' A flat triangle is tested against the half-open band [RangeMin, RangeMax) as a whole. The
    ' edge interpolation below would divide by zero on its edges.
    If minZ = maxZ Then
      '-- Triangle is parallel to XY plane.  
      Dim v As Single = minZ
      If _currentRangeMin <= v AndAlso _currentRangeMax > v Then
        points.Add(pt0)
        points.Add(pt1)
        points.Add(pt2)
        Return True
      Else
        Return False
      End If
    End If

    If _currentRangeMax <= minZ OrElse _currentRangeMin > maxZ Then
      '-- All values above or below this band
      Return False
    End If

    ' RangeMax > maxZ is strict. A triangle whose top vertex sits exactly on RangeMax goes through
    ' the edge path instead.
    If _currentRangeMin <= minZ AndAlso _currentRangeMax > maxZ Then
      '-- Entire triangle is represented by this band
      points.Add(pt0)
      points.Add(pt1)
      points.Add(pt2)
      Return True
    End If

    '-- Contoured triangle consists of between two and three faces.
    ContourBandTriangleEdge(pt0, v0, pt1, v1, points)
    ' The edges are walked 0→1, 1→2, 2→0, so the points appended in turn form one closed ring
    ' around the part of the triangle inside the band.
    ContourBandTriangleEdge(pt1, v1, pt2, v2, points)
    ContourBandTriangleEdge(pt2, v2, pt0, v0, points)

    Return True
  End Function

  ''' <summary>
  ''' Appends up to two points for one edge: its in-band start and end, each either a vertex or an
  ''' interpolated point. Appending them in A→B order keeps the ring's direction the same as the
  ''' triangle's.
  ''' </summary>
  Private Function ContourBandTriangleEdge(ptA As PointM, vA As Single, ptB As PointM, vB As Single, points As PointMs) As Boolean

    '-- Order the vertex values.
    Dim minZ As Single, maxZ As Single
    If vA < vB Then
      minZ = vA
      maxZ = vB
    Else
      minZ = vB
      maxZ = vA
    End If

    ' Unlike the half-open test in ContourBandTriangle, both ends are inclusive here. This lets an
    ' edge that ends exactly on RangeMax keep its vertex, so neighbouring triangles meet on the
    ' same boundary point.
    If _currentRangeMax < minZ OrElse _currentRangeMin > maxZ Then
      '-- All values above or below this band
      Return False
    ElseIf _currentRangeMin <= minZ AndAlso _currentRangeMax >= maxZ Then
      '-- Triangle edge is fully represented by this band
      points.AddNew(ptA)
      points.AddNew(ptB)
      Return True
    End If

    '-- Create new points as appropriate, with the intent of ensuring a counter clockwise rotation 
    '   for the points at the interface between two different bands.
    Dim valueDelta = vB - vA
    ' valueDelta is never zero here. When vA = vB the edge's min and max are equal, so the checks
    ' above have already returned, either as out of band or as fully inside.
    If vA < vB Then
      '-- Add appropriate points to represent the minZ and maxZ values.
      If _currentRangeMin <= vA Then
        points.AddNew(ptA)
      Else
        '-- Interpolate between vertices for the desired points
        Dim fraction = (_currentRangeMin - vA) / valueDelta
        ' This is the fraction of the way from A to B where the value reaches RangeMin. For
        ' example, with vA = 2, vB = 6 and RangeMin = 3, the fraction is (3 - 2) / 4 = 0.25.
        points.AddNew(ptA.AtFractionBetween(ptB, fraction))
      End If

      If _currentRangeMax >= vB Then
        points.AddNew(ptB)
      Else
        '-- Interpolate between vertices for the desired points
        Dim fraction = (_currentRangeMax - vA) / valueDelta
        ' Measured from A like the point before it, so the two points stay in order along the
        ' edge. For example, with vA = 2, vB = 6 and RangeMax = 5, the fraction is 3 / 4 = 0.75.
        points.AddNew(ptA.AtFractionBetween(ptB, fraction))
      End If

    Else
      '-- Add appropriate points to represent the minZ and maxZ values.
      If _currentRangeMax >= vA Then
        points.AddNew(ptA)
      Else
        '-- Interpolate between vertices for the desired points
        Dim fraction = (_currentRangeMax - vA) / valueDelta
        ' For a falling edge both numerator and denominator are negative. For example, with vA =
        ' 6, vB = 2 and RangeMax = 5, the fraction is (5 - 6) / (2 - 6) = 0.25.
        points.AddNew(ptA.AtFractionBetween(ptB, fraction))
      End If

      If _currentRangeMin <= vB Then
        points.AddNew(ptB)
      Else
        '-- Interpolate between vertices for the desired points
        Dim fraction = (_currentRangeMin - vA) / valueDelta
        points.AddNew(ptA.AtFractionBetween(ptB, fraction))
      End If
    End If

    Return True

  End Function

  '''Use stair-steps to create triangles for Raster contours
  Public Sub ContourRaster(raster As RasterM, values() As Single)

    Dim clip = New Clipper
    Dim clipperPathCount As Integer                    'Accumulates next clipper ID
    Dim clipperPath As New List(Of IntPoint)           'Accumulates current path
    _currentRasterM = raster

    Dim cellRows As Integer = raster.Rows
    Dim cellCols As Integer = raster.Cols

    Dim points As New PointMs()
    ' Flags blocks in the current row that lie entirely inside the band. They are merged into
    ' rectangles after the row instead of being split into triangles.
    Dim buffer(0 To cellCols - 1) As Boolean

    For b = 0 To _bandCount - 1
      SetCurrentBand(b)

      clip.Clear()
      clipperPathCount = 0

      ' Each block spans four neighbouring cell centres, so rows and columns stop one short of the
      ' raster edge. A raster with fewer than 2 rows or columns produces no paths.
      For i = 0 To cellRows - 2
        RasMapperLib.Utility.Math.ArraySetAll(buffer, False)

        'Process contiguous set of triangles.
        For j = 0 To cellCols - 2

          ' values is row-major with Cols entries per row and must hold at least Rows * Cols
          ' values. For example, with Cols = 100, i = 2 and j = 5, the corners are 205, 206, 306
          ' and 305.
          Dim rasterID As Integer = j + i * cellCols
          Dim q00 As Single = values(rasterID)
          Dim q10 As Single = values(rasterID + 1)
          Dim q11 As Single = values(rasterID + cellCols + 1)
          Dim q01 As Single = values(rasterID + cellCols)

          '-- Create Clipper segments 
          '   q10  q11
          '   q00  q01
          '
          '  Count the number of non-NoData values
          Dim cnt As Integer = 0
          If q00 <> _noData Then cnt += 1
          If q10 <> _noData Then cnt += 1
          If q11 <> _noData Then cnt += 1
          If q01 <> _noData Then cnt += 1

          If cnt = 4 Then
            '-- All values are non-NoData

            '-- Determine Min and Max value of this cell
            Dim v0 As Single = q00
            If v0 > q10 Then v0 = q10
            If v0 > q11 Then v0 = q11
            If v0 > q01 Then v0 = q01
            Dim v1 As Single = q00
            If v1 < q10 Then v1 = q10
            If v1 < q11 Then v1 = q11
            If v1 < q01 Then v1 = q01

            If v1 = v0 Then
              '--Flat cell.
              Dim v As Single = v1
              If _currentRangeMin <= v AndAlso _currentRangeMax > v Then
                buffer(j) = True
              Else
                'All cell values are outside this band
              End If
            Else
              '-- Start by comparing with the flat values.
              If _currentRangeMax <= v0 OrElse _currentRangeMin > v1 Then
                'All values are outside of this Band.
              ElseIf _currentRangeMin <= v0 AndAlso _currentRangeMax > v1 Then
                'Entire cell is in this band.
                buffer(j) = True
              Else
                '-- Process as four triangles around the cell with the mean value as the centroid
                Dim mid As Single = CSng((q00 + q10 + q11 + q01) * 0.25)

                'Render one triangle for each leg of the cell.
                Dim p00 = RenderBlockPointA(i, j)
                Dim p10 = RenderBlockPointB(i, j)
                Dim p11 = RenderBlockPointC(i, j)
                Dim p01 = RenderBlockPointD(i, j)
                Dim pMid = RenderBlockPointE(i, j)

                ' mid, the plain mean of the four corners (for example 1, 2, 3, 4 give 2.5), is
                ' used as the value at pMid. The four triangles each pair one side of the block
                ' with that centre.
                If ContourBandTriangle(p10, q10, p00, q00, pMid, mid, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
                If ContourBandTriangle(p11, q11, p10, q10, pMid, mid, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
                If ContourBandTriangle(p01, q01, p11, q11, pMid, mid, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
                If ContourBandTriangle(p00, q00, p01, q01, pMid, mid, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)

              End If
            End If

          ElseIf cnt = 3 Then
            '-- 3 Non-NoData values: Process as 2 triangles

            Dim sum As Single = 0
            If q00 <> _noData Then sum += q00
            If q10 <> _noData Then sum += q10
            If q11 <> _noData Then sum += q11
            If q01 <> _noData Then sum += q01
            ' Blocks with 2 or fewer valid corners add nothing. With 3 valid corners, only the two
            ' triangles whose outer corners are both valid are drawn, and the missing corner is
            ' never read.
            Dim mean As Single = sum / 3

            'Render one triangle for each leg of the cell.
            Dim p0 = RenderBlockPointA(i, j)
            Dim p1 = RenderBlockPointB(i, j)
            Dim p2 = RenderBlockPointC(i, j)
            Dim p3 = RenderBlockPointD(i, j)
            Dim pMid = RenderBlockPointE(i, j)

            ' Each branch keeps the two block sides that do not touch the missing corner.
            If q00 = _noData Then
              '-- down the middle
              If ContourBandTriangle(p2, q11, p1, q10, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
              If ContourBandTriangle(p3, q01, p2, q11, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
            ElseIf q10 = _noData Then
              '-- down the middle
              If ContourBandTriangle(p3, q01, p2, q11, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
              If ContourBandTriangle(p0, q00, p3, q01, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
            ElseIf q11 = _noData Then
              '-- down the middle
              If ContourBandTriangle(p1, q10, p0, q00, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
              If ContourBandTriangle(p0, q00, p3, q01, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
            ElseIf q01 = _noData Then
              '-- down the middle
              If ContourBandTriangle(p1, q10, p0, q00, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
              If ContourBandTriangle(p2, q11, p1, q10, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
            End If

          End If
        Next

        'Check remaining buffer array for cells and add to clipper
        Dim c0 As Integer = 0
        Dim c1 As Integer = 0

        ' buffer(cellCols - 1) is never set, because j stops at cellCols - 2. That False entry
        ' ends the run scan below before buffer(c1 + 1) can go past the array.
        Do While c0 <> cellCols
          If buffer(c0) = True Then

            c1 = c0
            Do While buffer(c1 + 1)
              c1 += 1
            Loop

            ' One rectangle covers a whole run of flagged blocks, from the left edge of block c0
            ' to the right edge of block c1. For example, blocks 3 to 7 become one 4-point path
            ' instead of five.
            points.Add(RenderBlockPointA(i, c0))
            points.Add(RenderBlockPointD(i, c0))
            points.Add(RenderBlockPointC(i, c1))
            points.Add(RenderBlockPointB(i, c1))
            AddPointsToClipper(clip, clipperPathCount, clipperPath, points)

            c0 = c1 + 1
          Else
            c0 += 1
          End If

        Loop
      Next

      'Write to file after each band.
      Dim clipperPolygons As List(Of List(Of IntPoint)) = GeoProcessing.MergeClipperPoints(clip)
      ' Paths from every row of the band are merged at once, so adjacent rows join across their
      ' shared edges.
      WriteClipperPolygonsToBinary(_currentBW, clipperPolygons)
    Next

  End Sub


  ''' <summary>Builds contours using block outlines.</summary>
  Public Sub ContourRaster_CompletedPolygonOptimization(raster As RasterM, values() As Single)

    'Defines a single grid, with a variable number of cells.
    '  Each cell compares its value to the band, and then draws triangles representing that band.
    '  For each block, if all values are within the contour band, we make the block a part of the band.
    '  This improves performance of the polygon merge that follows.
    If _bandCount <> 1 Then Throw New NotImplementedException

    ' The contained/not-contained split and the second merge below assume a single band.
    Dim clip = New Clipper
    Dim clipperPathCount As Integer                    'Accumulates next clipper ID
    Dim clipperPath As New List(Of IntPoint)           'Accumulates current path
    _currentRasterM = raster

    Dim cellRows As Integer = _currentRasterM.Rows
    Dim cellCols As Integer = _currentRasterM.Cols

    Dim points As New PointMs()
    Dim buffer(0 To cellCols - 1) As Boolean

    For b = 0 To _bandCount - 1
      SetCurrentBand(b)

      clip.Clear()
      clipperPathCount = 0

      For i = 0 To cellRows - 2
        RasMapperLib.Utility.Math.ArraySetAll(buffer, False)

        'Process contiguous set of triangles.
        For j = 0 To cellCols - 2

          Dim rasterID As Integer = j + i * cellCols
          Dim q00 As Single = values(rasterID)
          Dim q10 As Single = values(rasterID + 1)
          Dim q11 As Single = values(rasterID + cellCols + 1)
          Dim q01 As Single = values(rasterID + cellCols)

          '-- Create Clipper segments 
          '   q10  q11
          '   q00  q01
          '
          '  Count the number of non-NoData values
          Dim cnt As Integer = 0
          If q00 <> _noData Then cnt += 1
          If q10 <> _noData Then cnt += 1
          If q11 <> _noData Then cnt += 1
          If q01 <> _noData Then cnt += 1

          If cnt = 4 Then
            '-- All valures are non-NoData

            '-- Determine Min and Max value of this cell
            Dim v0 As Single = q00
            If v0 > q10 Then v0 = q10
            If v0 > q11 Then v0 = q11
            If v0 > q01 Then v0 = q01
            Dim v1 As Single = q00
            If v1 < q10 Then v1 = q10
            If v1 < q11 Then v1 = q11
            If v1 < q01 Then v1 = q01

            If v1 = v0 Then
              '--Flat cell.
              Dim v As Single = v1
              If _currentRangeMin <= v AndAlso _currentRangeMax > v Then
                buffer(j) = True
              Else
                'All cell values are outside this band
              End If
            Else
              '-- Start by comparing with the flat values.
              If _currentRangeMax <= v0 OrElse _currentRangeMin > v1 Then
                'All values are outside of this Band.
              ElseIf _currentRangeMin <= v0 AndAlso _currentRangeMax > v1 Then
                'Entire cell is in this band.
                buffer(j) = True

              Else
                '-- Process as four triangles around the cell with the mean value as the centroid
                Dim mid As Single = CSng((q00 + q10 + q11 + q01) * 0.25)

                'Render one triangle for each leg of the cell.
                Dim p00 = RenderBlockPointA(i, j)
                Dim p10 = RenderBlockPointB(i, j)
                Dim p11 = RenderBlockPointC(i, j)
                Dim p01 = RenderBlockPointD(i, j)
                Dim pMid = RenderBlockPointE(i, j)

                If ContourBandTriangle(p10, q10, p00, q00, pMid, mid, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
                If ContourBandTriangle(p11, q11, p10, q10, pMid, mid, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
                If ContourBandTriangle(p01, q01, p11, q11, pMid, mid, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
                If ContourBandTriangle(p00, q00, p01, q01, pMid, mid, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)

              End If
            End If

          ElseIf cnt = 3 Then
            '-- 3 Non-NoData values: Process as 2 triangles

            Dim sum As Single = 0
            If q00 <> _noData Then sum += q00
            If q10 <> _noData Then sum += q10
            If q11 <> _noData Then sum += q11
            If q01 <> _noData Then sum += q01
            Dim mean As Single = sum / 3

            'Render one triangle for each leg of the cell.
            Dim p0 = RenderBlockPointA(i, j)
            Dim p1 = RenderBlockPointB(i, j)
            Dim p2 = RenderBlockPointC(i, j)
            Dim p3 = RenderBlockPointD(i, j)
            Dim pMid = RenderBlockPointE(i, j)

            If q00 = _noData Then
              '-- down the middle
              If ContourBandTriangle(p2, q11, p1, q10, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
              If ContourBandTriangle(p3, q01, p2, q11, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
            ElseIf q10 = _noData Then
              '-- down the middle
              If ContourBandTriangle(p3, q01, p2, q11, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
              If ContourBandTriangle(p0, q00, p3, q01, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
            ElseIf q11 = _noData Then
              '-- down the middle
              If ContourBandTriangle(p1, q10, p0, q00, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
              If ContourBandTriangle(p0, q00, p3, q01, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
            ElseIf q01 = _noData Then
              '-- down the middle
              If ContourBandTriangle(p1, q10, p0, q00, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
              If ContourBandTriangle(p2, q11, p1, q10, pMid, mean, points) Then AddPointsToClipper(clip, clipperPathCount, clipperPath, points)
            End If

          End If
        Next

        'Check remaining buffer array for cells and add to clipper
        Dim c0 As Integer = 0
        Dim c1 As Integer = 0

        Do While c0 <> cellCols
          If buffer(c0) = True Then

            c1 = c0
            Do While buffer(c1 + 1)
              c1 += 1
            Loop

            points.Add(RenderBlockPointA(i, c0))
            points.Add(RenderBlockPointD(i, c0))
            points.Add(RenderBlockPointC(i, c1))
            points.Add(RenderBlockPointB(i, c1))
            AddPointsToClipper(clip, clipperPathCount, clipperPath, points)

            c0 = c1 + 1

          Else
            c0 += 1
          End If

        Loop
      Next

      'Merge the clipper polygons
      Dim clipperPolygons As List(Of List(Of IntPoint)) = GeoProcessing.MergeClipperPoints(clip)

      'Check for polygons that are entirely included in a larger polygon. Remove these from the file. This reduces the number of vertices 

      Dim newClip As New Clipper
      ' The merged polygons are fed into a fresh Clipper and merged a second time before the
      ' containment split.
      Dim newClipPathCount = 0
      For Each polygonPath In clipperPolygons
        AddLongPointsToClipper(newClip, newClipPathCount, polygonPath)
      Next

      clipperPolygons = GeoProcessing.MergeClipperPoints(newClip)

      '-- Contained Polygons
      Dim contained As List(Of List(Of IntPoint)) = Nothing
      Dim notContained As List(Of List(Of IntPoint)) = Nothing
      ' Contained polygons go to a separate file. Only not-contained polygons are written to the
      ' band file that is merged later.
      ContainedPolygons(clipperPolygons, _currentRasterM, contained, notContained)

      '-- Write Contained and !contained polygons to binary file
      WriteClipperPolygonsToBinary(_currentBW, notContained)    'The unique, uncontained polygons.
      WriteClipperPolygonsToBinary(_containedPolygonBW, contained)

    Next
  End Sub

  Public Shared Sub DebugPrint(pts As List(Of List(Of IntPoint)))
    For Each d In pts
      For Each item In d
      Next
      Dim f1 = d.First
    Next
  End Sub

  ''' <summary>
  ''' Splits merged polygons by whether their bounding box lies strictly inside the box spanned by
  ''' the first and last cell centres.
  ''' </summary>
  Private Shared Sub ContainedPolygons(merged As List(Of List(Of IntPoint)), raster As RasterM, ByRef contained As List(Of List(Of IntPoint)), ByRef notContained As List(Of List(Of IntPoint)))

    contained = New List(Of List(Of IntPoint))
    notContained = New List(Of List(Of IntPoint))

    'Get corners of raster extent
    Dim RasterExtents As New PointMs
    RasterExtents.Add(raster.CellCenter(0, 0))
    RasterExtents.Add(raster.CellCenter(raster.Rows - 1, raster.Cols - 1))

    'Convert extents to ClipperLib long points
    Dim cExtents As New List(Of IntPoint)
    ' The scale factor 1000 must match the one used everywhere else in this class. For example, x
    ' = 1234.567 becomes 1234567.
    GeoProcessing.ConvertDoublePointsToLongPoints(RasterExtents, cExtents, 1000)
    Dim LTX As Long = cExtents(0).X
    Dim LTY As Long = cExtents(0).Y
    Dim RBX As Long = cExtents(1).X
    Dim RBY As Long = cExtents(1).Y

    For Each polygonPath In merged
      '-- Establish extents
      Dim MaxX As Long = Long.MinValue, MaxY As Long = Long.MinValue
      Dim MinX As Long = Long.MaxValue, MinY As Long = Long.MaxValue
      For Each p In polygonPath
        If p.X > MaxX Then MaxX = p.X
        If p.Y > MaxY Then MaxY = p.Y
        If p.X < MinX Then MinX = p.X
        If p.Y < MinY Then MinY = p.Y
      Next

      ' The test is strict: a polygon whose bounding box reaches the first or last cell centre
      ' counts as not contained. It also requires row 0 to have the larger Y; if row 0 has the
      ' smaller Y, no polygon passes.
      If LTX < MinX AndAlso LTY > MaxY AndAlso RBX > MaxX AndAlso RBY < MinY Then
        '-- Polygon extents are bound by LT and RB corners of RasterExtents
        contained.Add(polygonPath)
      Else
        notContained.Add(polygonPath)
      End If

    Next

  End Sub

  Public Function RenderBlockPointA(rbrow As Integer, rbcol As Integer) As PointM
    Return New PointM(_currentRasterM.CellCenterX(rbcol), _currentRasterM.CellCenterY(rbrow))   'A1
  End Function

  Public Function RenderBlockPointB(rbrow As Integer, rbcol As Integer) As PointM
    Return New PointM(_currentRasterM.CellCenterX(rbcol + 1), _currentRasterM.CellCenterY(rbrow))    'B1
  End Function

  Public Function RenderBlockPointC(rbrow As Integer, rbcol As Integer) As PointM
    Return New PointM(_currentRasterM.CellCenterX(rbcol + 1), _currentRasterM.CellCenterY(rbrow + 1))   'C1
  End Function

  Public Function RenderBlockPointD(rbrow As Integer, rbcol As Integer) As PointM
    Return New PointM(_currentRasterM.CellCenterX(rbcol), _currentRasterM.CellCenterY(rbrow + 1))      'D1
  End Function

  Public Function RenderBlockPointE(rbrow As Integer, rbcol As Integer) As PointM
    ' Uses cell bounds rather than centres, giving the point between the four cell centres that
    ' form the block.
    Return New PointM(_currentRasterM.CellMaxX(rbcol), _currentRasterM.CellMinY(rbrow))                'E1   Centre point of block.
  End Function

  ''' <summary>
  ''' Closes every writer, so this must be the last call on the instance. It writes one feature per
  ''' non-empty band, labelled with that band's range.
  ''' </summary>
  Public Function Complete() As PolygonFeatureLayer
    ShapefileStorage.Delete(_shpFilename)

    Dim cFeatureLayer As New PolygonFeatureLayer("Contour Bands")
    Dim attrRangeMin As String = "Range Min"
    Dim attrRangeMax As String = "Range Max"
    cFeatureLayer.AddAttributeColumn(attrRangeMin, GetType(String), Nothing, DataColumnViewState.FreeRange)
    cFeatureLayer.AddAttributeColumn(attrRangeMax, GetType(String), Nothing, DataColumnViewState.FreeRange)

    ' Contained polygons are not used by this path, so their file is closed and deleted.
    _containedPolygonBW.Close()

    '-- Remove the contained polygon file.
    If File.Exists(_containedPolygonFN) Then File.Delete(_containedPolygonFN)

    For b = 0 To _bandCount - 1

      'Close the binary writer for the xy file
      SetCurrentBand(b)
      ' The writer is closed before the length check and the merge, so the file holds all its
      ' bytes.
      _currentBW.Close()

      '-- Skip empty XY files
      Dim fi As New FileInfo(_currentXYFilename)
      If fi.Length = 0 Then Continue For

      'Merge polygons from the stream. Add merged polygons to the shapefile.
      Scripting.MergePolygonCommand.ExecuteOutOfProcess(_currentXYFilename)
      ' The merge result is read from the file name given by CreateOutputFilename. If that file is
      ' missing, the band is skipped without error.
      Dim mergeXYFilename = CreateOutputFilename(_currentXYFilename)
      If File.Exists(mergeXYFilename) Then
        'Add new polygons to output
        Dim pts As New List(Of List(Of IntPoint))
        Using br = New BinaryReader(File.Open(mergeXYFilename, FileMode.Open))
          Do While br.BaseStream.Position < br.BaseStream.Length
            Dim polygonPath As New List(Of IntPoint)
            Dim clipperCount = br.ReadInt32
            If polygonPath.Capacity < clipperCount Then polygonPath.Capacity = clipperCount
            For p = 1 To clipperCount
              Dim x = br.ReadInt64
              Dim y = br.ReadInt64
              polygonPath.Add(New IntPoint(x, y))
            Next
            pts.Add(polygonPath)
          Loop
        End Using
        If pts.Count > 0 Then
          ' The scale 1000 undoes the one applied in AddPointsToClipper.
          Dim plg = GeoProcessing.ConvertClipperPointsToPolygon(pts, Double.NaN, 1000)
          Dim attr = cFeatureLayer.AddFeature(plg)
          attr(attrRangeMin) = RangeName(_currentRangeMin)
          attr(attrRangeMax) = RangeName(_currentRangeMax)
        End If
      End If

      'Delete intermediate files
      File.Delete(_currentXYFilename)
      File.Delete(mergeXYFilename)
    Next

    'Assign filename for cFeatureLayer. 
    cFeatureLayer.SourceFilename = _shpFilename
    cFeatureLayer.Save()
    Return cFeatureLayer
  End Function

  ''' <summary>
  ''' Concatenates the band file of every instance, merges them once, then appends each instance's
  ''' contained polygons unmerged. Writes a single feature, using the file name and range of the
  ''' first instance. Returns Nothing when there is no data.
  ''' </summary>
  Public Shared Function MergeContoursWriteShapefile(cbrs As IList(Of ContourBandRaster)) As FeatureLayer

    'Merge most recent non-overlapping polygons in each contour band raster
    If cbrs.IsNullOrEmpty Then Throw New ArgumentNullException("cbrs")

    'Close the file streams
    For Each cbr In cbrs
      cbr.CloseBinaryWriters()
    Next

    'Consolidate the band files
    Dim bandN As Integer = cbrs.First._bandCount

    '--Ensure that each CBR has the same number of bands
    For c = 1 To cbrs.Count - 1
      If cbrs(c)._bandCount <> bandN Then Throw New ArgumentException("Each ContourBandRaster must have the same number of bands.", "cbrs")
    Next
    ' Only one band per instance is handled.
    If bandN <> 1 Then Throw New NotImplementedException

    '-- For the band, collect the relevant files
    Dim shpFilename As String = cbrs.First._shpFilename
    Dim rangeMin As Single = cbrs.First._bandMin.First
    Dim rangeMax As Single = cbrs.First._bandMax.First
    ' The names are copied out before cbrs is released, because only these paths are needed from
    ' here on.
    Dim filenames As List(Of String) = cbrs.Select(Function(cbr) cbr._bandXYFilename.First).ToList
    Dim inclFilenames As List(Of String) = cbrs.Select(Function(cbr) cbr._containedPolygonFN).ToList
    cbrs = Nothing

    Dim combinedXY As String = GetTempXYName()
    ' Byte-wise concatenation is valid because each record carries its own point count.
    Using bw As New BinaryWriter(File.Open(combinedXY, FileMode.Create))
      Dim buffer(0 To 1024 * 1024 - 1) As Byte      '1 MB buffer
      For Each xyFilename In filenames
        If File.Exists(xyFilename) Then
          Using br As New BinaryReader(File.OpenRead(xyFilename))
            Dim cnt As Integer = 0
            cnt = br.Read(buffer, 0, buffer.Count)
            Do While cnt > 0
              bw.Write(buffer, 0, cnt)
              cnt = br.Read(buffer, 0, buffer.Count)
            Loop
          End Using
          File.Delete(xyFilename)
        End If
      Next
    End Using

    Dim fl As FeatureLayer

    'Remove the old files
    ShapefileStorage.Delete(shpFilename)

    Dim cFeatureLayer As New PolygonFeatureLayer("Contour Bands")
    Dim attrRangeMin As String = "Range Min"
    Dim attrRangeMax As String = "Range Max"
    cFeatureLayer.AddAttributeColumn(attrRangeMin, GetType(String), Nothing, DataColumnViewState.FreeRange)
    cFeatureLayer.AddAttributeColumn(attrRangeMax, GetType(String), Nothing, DataColumnViewState.FreeRange)


    Dim fiCombine = New FileInfo(combinedXY)
    ' Nothing is returned for empty input (no band and no contained polygons). The old shapefile
    ' has already been deleted at this point.
    If fiCombine.Length = 0 AndAlso inclFilenames.All(Function(f) Not File.Exists(f) OrElse New FileInfo(f).Length = 0) Then
      fl = Nothing
    Else
      Scripting.MergePolygonCommand.ExecuteOutOfProcess(combinedXY)

      Dim combinedMergedXY As String = CreateOutputFilename(combinedXY)
      If Not File.Exists(combinedMergedXY) Then Throw New Exception("Compute maps failed to create inundation boundary " & Path.GetFileName(shpFilename))

      'Write to the merged file, the segments used for boooleans
      Using bw As New BinaryWriter(File.Open(combinedMergedXY, FileMode.Append))
        'Add the contained polygon files
        Dim buffer(0 To 1024 * 1024 - 1) As Byte      '1 MB buffer
        ' Contained polygons are added after the merge, so they are written to the output without
        ' being merged again.
        For Each xyFilename In inclFilenames
          'Add the file's contents to the combinedMergedXY file
          If File.Exists(xyFilename) Then
            Using br As New BinaryReader(File.OpenRead(xyFilename))
              Dim cnt As Integer = 0
              cnt = br.Read(buffer, 0, buffer.Count)
              Do While cnt > 0
                bw.Write(buffer, 0, cnt)
                cnt = br.Read(buffer, 0, buffer.Count)
              Loop
            End Using
            File.Delete(xyFilename)
          End If
        Next


      End Using


      'Read the combinedMergedXY file
      Dim paths As New List(Of List(Of IntPoint))

      Using br = New BinaryReader(File.Open(combinedMergedXY, FileMode.Open))
        Do While br.BaseStream.Position < br.BaseStream.Length
          Dim clipperCount = br.ReadInt32
          Dim polygonPath As New List(Of IntPoint)(clipperCount)
          For p = 1 To clipperCount
            Dim x = br.ReadInt64
            Dim y = br.ReadInt64
            polygonPath.Add(New IntPoint(x, y))
          Next
          paths.Add(polygonPath)
        Loop
      End Using

      File.Delete(combinedXY)
      File.Delete(combinedMergedXY)

      'Add new polygons to output
      If paths.Count <= 0 Then
        fl = Nothing

      Else
        ' The full collection runs just before the large polygon conversion.
        GC.Collect(0, GCCollectionMode.Forced)
        GC.Collect(1, GCCollectionMode.Forced)
        GC.Collect(2, GCCollectionMode.Forced)
        Dim plg = GeoProcessing.ConvertClipperPointsToPolygon_MEMORYREUSE(paths, Double.NaN, 1000)

        Dim attr = cFeatureLayer.AddFeature(plg)
        attr(attrRangeMin) = RangeName(rangeMin)
        attr(attrRangeMax) = RangeName(rangeMax)

        'Assign filename for cFeatureLayer. 
        cFeatureLayer.SourceFilename = shpFilename
        cFeatureLayer.Save()

        'Assigning the output
        fl = cFeatureLayer
      End If

    End If

    Return fl

  End Function

  Private Sub CloseBinaryWriters()
    _containedPolygonBW.Close()
    For b = 0 To _bandCount - 1
      _bandBW(b).Close()
    Next
  End Sub

  ''' <summary>
  ''' Converts points at scale 1000 and adds them as one closed path. intPolygon is cleared so the
  ''' caller can reuse it.
  ''' </summary>
  Private Sub AddPointsToClipper(clip As Clipper, ByRef clipperPathCount As Integer, intPolygon As List(Of IntPoint), points As PointMs)
    GeoProcessing.ConvertDoublePointsToLongPoints(points, intPolygon, 1000)
    AddLongPointsToClipper(clip, clipperPathCount, intPolygon)
  End Sub

  ''' <summary>
  ''' The first path of each merge is the subject and every later path is a clip path. The caller
  ''' must reset clipperPathCount to 0 together with clip.Clear().
  ''' </summary>
  Private Shared Sub AddLongPointsToClipper(clip As Clipper, ByRef clipperPathCount As Integer, intPolygon As List(Of IntPoint))
    If clipperPathCount = 0 Then
      clip.AddPath(intPolygon, PolyType.ptSubject, True)
    Else
      clip.AddPath(intPolygon, PolyType.ptClip, True)
    End If
    clipperPathCount += 1
    intPolygon.Clear()
  End Sub

  Private Shared Sub WriteClipperPolygonsToBinary(bw As BinaryWriter, polygons As List(Of List(Of IntPoint)))
    If polygons Is Nothing Then Exit Sub

    'Write to file
    For Each polygonPath In polygons
      ' Record layout is an Int32 point count followed by Int64 X and Y for each point. For
      ' example, a triangle takes 4 + 3 × 16 = 52 bytes.
      bw.Write(polygonPath.Count)
      For Each cip In polygonPath
        bw.Write(cip.X)
        bw.Write(cip.Y)
      Next
    Next
  End Sub

  ''' <summary>
  ''' Merge output sits next to its input with ".out" appended. Complete and
  ''' MergeContoursWriteShapefile rely on this name.
  ''' </summary>
  Public Shared Function CreateOutputFilename(filename As String) As String
    Return filename & ".out"
  End Function

  ''' <summary>
  ''' Reads every record, merges them, and writes the result to CreateOutputFilename(xyfilename).
  ''' </summary>
  Public Shared Sub ExternalProcessMerge(xyfilename As String)
    Dim clip As New Clipper
    Dim clipperPathCount As Integer

    Using br = New BinaryReader(File.Open(xyfilename, FileMode.Open))
      Dim clipperPath As New List(Of IntPoint)
      clipperPathCount = 0

      Do While br.BaseStream.Position < br.BaseStream.Length

        Dim clipperCount = br.ReadInt32

        If clipperPath.Capacity < clipperCount Then
          clipperPath.Capacity = clipperCount
        End If

        For p = 1 To clipperCount
          Dim x = br.ReadInt64
          Dim y = br.ReadInt64
          clipperPath.Add(New IntPoint(x, y))
        Next

        ' Points are read into the reused list and cleared by AddLongPointsToClipper, so capacity
        ' grows only to the largest record.
        AddLongPointsToClipper(clip, clipperPathCount, clipperPath)

      Loop

    End Using

    'Merge the clipper polygons
    Dim clipperPolygons As List(Of List(Of IntPoint)) = GeoProcessing.MergeClipperPoints(clip)

    'Write to file
    Dim mergeXYFilename = CreateOutputFilename(xyfilename)
    Using bw As New BinaryWriter(File.Open(mergeXYFilename, FileMode.Create))
      WriteClipperPolygonsToBinary(bw, clipperPolygons)
    End Using

    If True Then
      clip = Nothing
      GC.Collect()
    End If

  End Sub

  ''' <summary>
  ''' Needs at least one record, since Last throws InvalidOperationException on an empty list. Here
  ''' the last path read becomes the subject.
  ''' </summary>
  Public Shared Sub ExternalProcessMergeNew(xyfilename As String)
    Dim clip As New Clipper

    Dim clipperPaths As New List(Of List(Of IntPoint))

    Using br = New BinaryReader(File.Open(xyfilename, FileMode.Open))
      Do While br.BaseStream.Position < br.BaseStream.Length

        Dim clipperCount = br.ReadInt32
        Dim clipperPath As New List(Of IntPoint)(clipperCount)

        For p = 1 To clipperCount
          Dim x = br.ReadInt64
          Dim y = br.ReadInt64
          clipperPath.Add(New IntPoint(x, y))
        Next
        clipperPaths.Add(clipperPath)
      Loop
      clip.AddPath(clipperPaths.Last, PolyType.ptSubject, True)
      clipperPaths.RemoveAt(clipperPaths.Count - 1)
      If clipperPaths.Count > 0 Then clip.AddPaths(clipperPaths, PolyType.ptClip, True)
    End Using

    'Merge the clipper polygons
    Dim clipperPolygons As List(Of List(Of IntPoint)) = GeoProcessing.MergeClipperPoints(clip)

    'Write to file
    Dim mergeXYFilename = CreateOutputFilename(xyfilename)
    Using bw As New BinaryWriter(File.Open(mergeXYFilename, FileMode.Create))
      WriteClipperPolygonsToBinary(bw, clipperPolygons)
    End Using

    If True Then
      clip = Nothing
      GC.Collect()
    End If

  End Sub

End Class
