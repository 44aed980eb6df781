' Extent defines axis-aligned bounds over X, Y, Z and M, where Double.NaN in a max field marks
' that dimension as absent. It builds boxes from numbers, points, other extents or XML, and
' derives new boxes by centering, scaling, widening or shifting. It answers containment questions
' and draws itself, clipping its four edges to the plot's visible extent when it is not wholly
' inside. FeatureCollection(Of FeatureType) keeps members in a read-only list in _collection and
' reports every bound, and HasZ/HasM, through the single Extent in _extent, which must be assigned
' before any of these is read.
Option Explicit On
Imports System.Xml
Imports RasMapperLib.utilMath


' This copy of Extent repeats the class that Extent.vb builds (Extent.Repeat.vb is another); it stays out of the
' build. FeatureCollection(Of FeatureType) below is built.
#If False Then
''' <summary>
''' Holds eight independent bounds; no constructor checks that a max is not below its min, so
''' callers supply ordered pairs.
''' </summary>
Public Class Extent
  Inherits Feature

#Region "Declarations"

  ''' <summary>
  ''' HasZ and HasM test only the max fields for NaN, so a NaN max is what marks a dimension as
  ''' missing.
  ''' </summary>
  Private _maxX As Double
  Private _minX As Double
  Private _maxY As Double
  Private _minY As Double
  Private _maxZ As Double
  Private _minZ As Double
  Private _maxM As Double
  Private _minM As Double

#End Region

#Region "Constructors"

  ''' <summary>
  ''' The 2D and 3D overloads pass NaN for the dimensions they lack, which makes HasZ/HasM report
  ''' False for them.
  ''' </summary>
  Public Sub New(ByVal maxX As Double, ByVal minX As Double, ByVal maxY As Double, ByVal minY As Double)
    Me.New(maxX, minX, maxY, minY, Double.NaN, Double.NaN, Double.NaN, Double.NaN)
  End Sub
  Public Sub New(ByVal maxX As Double, ByVal minX As Double, ByVal maxY As Double, ByVal minY As Double, _
                 ByVal maxZ As Double, ByVal minZ As Double)
    Me.New(maxX, minX, maxY, minY, maxZ, minZ, Double.NaN, Double.NaN)
  End Sub
  Public Sub New(ByVal maxX As Double, ByVal minX As Double, ByVal maxY As Double, ByVal minY As Double, _
                  ByVal maxZ As Double, ByVal minZ As Double, ByVal maxM As Double, ByVal minM As Double)
    Me._maxX = maxX
    Me._minX = minX
    Me._maxY = maxY
    Me._minY = minY
    Me._maxZ = maxZ
    Me._minZ = minZ
    Me._maxM = maxM
    Me._minM = minM
  End Sub
  ''' <summary>
  ''' A degenerate box with zero size in every dimension the point carries.
  ''' </summary>
  Public Sub New(ByVal point As Point)
    Me.New(point.X, point.X, point.Y, point.Y, point.Z, point.Z, point.M, point.M)
  End Sub
  ''' <summary>
  ''' Each max/min pair comes from utilMath's GetMaxValue/GetMinValue on the two points, so the
  ''' corners may be given in any order.
  ''' </summary>
  Public Sub New(ByVal firstPoint As Point, ByVal secondPoint As Point)
    _maxX = GetMaxValue(firstPoint.X, secondPoint.X, True)
    _minX = GetMinValue(firstPoint.X, secondPoint.X, True)
    _maxY = GetMaxValue(firstPoint.Y, secondPoint.Y, True)
    _minY = GetMinValue(firstPoint.Y, secondPoint.Y, True)
    _maxZ = GetMaxValue(firstPoint.Z, secondPoint.Z, True)
    _minZ = GetMinValue(firstPoint.Z, secondPoint.Z, True)
    _maxM = GetMaxValue(firstPoint.M, secondPoint.M, True)
    _minM = GetMinValue(firstPoint.M, secondPoint.M, True)
  End Sub
  ''' <summary>
  ''' The union of two boxes, formed per dimension with the same utilMath helpers as the two-point
  ''' constructor.
  ''' </summary>
  Public Sub New(ByVal firstExtent As Extent, ByVal secondExtent As Extent)
    _maxX = GetMaxValue(firstExtent.MaxX, secondExtent.MaxX, True)
    _minX = GetMinValue(firstExtent.MinX, secondExtent.MinX, True)
    _maxY = GetMaxValue(firstExtent.MaxY, secondExtent.MaxY, True)
    _minY = GetMinValue(firstExtent.MinY, secondExtent.MinY, True)
    _maxZ = GetMaxValue(firstExtent.MaxZ, secondExtent.MaxZ, True)
    _minZ = GetMinValue(firstExtent.MinZ, secondExtent.MinZ, True)
    _maxM = GetMaxValue(firstExtent.MaxM, secondExtent.MaxM, True)
    _minM = GetMinValue(firstExtent.MinM, secondExtent.MinM, True)
  End Sub
  Public Sub New(ByVal feature As Feature)
    Me.New(feature.MaxX, feature.MinX, feature.MaxY, feature.MinY, feature.MaxZ, feature.MinZ, feature.MaxM, feature.MinM)
  End Sub
  ''' <summary>
  ''' Reads only the four X/Y elements that xmlSave writes, so Z and M are always absent after a
  ''' load and a save/load round trip drops them.
  ''' </summary>
  Public Sub New(ByVal node As XmlNode)
    Me._maxX = utilXML.DoubleTextElement(node, "MaxX", Nothing)
    Me._minX = utilXML.DoubleTextElement(node, "MinX", Nothing)
    Me._maxY = utilXML.DoubleTextElement(node, "MaxY", Nothing)
    Me._minY = utilXML.DoubleTextElement(node, "MinY", Nothing)
    Me._maxZ = Double.NaN
    Me._minZ = Double.NaN
    Me._maxM = Double.NaN
    Me._minM = Double.NaN
  End Sub

#End Region

#Region "Constructing new Extents from existing Extent"

  ''' <summary>
  ''' Uniform over the X/Y box: for X 0..10, a NextDouble of 0.25 gives X 2.5; the returned point is
  ''' 2D.
  ''' </summary>
  Public Function RandomPoint(ByVal rand As System.Random) As Point
    Dim newX As Double = _minX + (Me.DeltaX * rand.NextDouble)
    Dim newY As Double = _minY + (Me.DeltaY * rand.NextDouble)
    Return New Point(newX, newY)
  End Function
  ''' <summary>
  ''' Keeps the box's size but moves its center onto the point; a dimension becomes NaN if either
  ''' the box or the point lacks it. A Nothing point throws, unlike RatioAboutPoint, which returns
  ''' Nothing.
  ''' </summary>
  Public Function CenterAtPoint(ByVal point As Point) As Extent
    If point Is Nothing Then Throw New ArgumentNullException("point")

    Dim MaxX, MaxY, MaxZ, MinX, MinY, MinZ, MaxM, MinM As Double
    MaxX = Double.NaN : MaxY = Double.NaN : MaxZ = Double.NaN : MaxM = Double.NaN
    MinX = Double.NaN : MinY = Double.NaN : MinZ = Double.NaN : MinM = Double.NaN

    If Not (Double.IsNaN(_maxX)) And Not (Double.IsNaN(point.X)) Then
      MaxX = point.X + (Me.DeltaX * 0.5)
      MinX = point.X - (Me.DeltaX * 0.5)
    End If
    If Not (Double.IsNaN(_maxY)) And Not (Double.IsNaN(point.Y)) Then
      MaxY = point.Y + (Me.DeltaY * 0.5)
      MinY = point.Y - (Me.DeltaY * 0.5)
    End If
    If Not (Double.IsNaN(_maxZ)) And Not (Double.IsNaN(point.Z)) Then
      MaxZ = point.Z + (Me.DeltaZ * 0.5)
      MinZ = point.Z - (Me.DeltaZ * 0.5)
    End If
    If Not (Double.IsNaN(_maxM)) And Not (Double.IsNaN(point.M)) Then
      MaxM = point.M + (Me.DeltaM * 0.5)
      MinM = point.M - (Me.DeltaM * 0.5)
    End If
    Return New Extent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, MaxM, MinM)
  End Function
  ''' <summary>
  ''' Midpoint per dimension, e.g. X 0..10 gives 5; absent dimensions stay NaN.
  ''' </summary>
  Public Function CenterPoint() As Point
    Dim curX As Double = Double.NaN
    Dim curY As Double = Double.NaN
    Dim curZ As Double = Double.NaN
    Dim curM As Double = Double.NaN
    If Not Double.IsNaN(_maxX) Then curX = (_maxX + _minX) * 0.5
    If Not Double.IsNaN(_maxY) Then curY = (_maxY + _minY) * 0.5
    If Not Double.IsNaN(_maxZ) Then curZ = (_maxZ + _minZ) * 0.5
    If Not Double.IsNaN(_maxM) Then curM = (_maxM + _minM) * 0.5
    Return New Point(curX, curY, curZ, curM)
  End Function
  ''' <summary>
  ''' The shorter overloads pass 0 for Z and M, so those bounds come back unchanged.
  ''' </summary>
  Public Function Offset(ByVal offsetX As Double, ByVal offsetY As Double) As Extent
    Return Me.Offset(offsetX, offsetY, 0, 0)
  End Function
  Public Function Offset(ByVal offsetX As Double, ByVal offsetY As Double, ByVal offsetZ As Double) As Extent
    Return Me.Offset(offsetX, offsetY, offsetZ, 0)
  End Function
  ''' <summary>
  ''' Widens each present dimension by the offset on both sides rather than shifting it: X 0..10
  ''' with offsetX 2 becomes -2..12, and a negative offset shrinks the box.
  ''' </summary>
  Public Function Offset(ByVal offsetX As Double, ByVal offsetY As Double, ByVal offsetZ As Double, ByVal offsetM As Double) As Extent
    Dim maxX, maxY, maxZ, minX, minY, minZ, maxM, minM As Double
    maxX = Double.NaN : maxY = Double.NaN : maxZ = Double.NaN : maxM = Double.NaN
    minX = Double.NaN : minY = Double.NaN : minZ = Double.NaN : minM = Double.NaN

    If Not Double.IsNaN(_maxX) Then maxX = _maxX + offsetX : minX = _minX - offsetX
    If Not Double.IsNaN(_maxY) Then maxY = _maxY + offsetY : minY = _minY - offsetY
    If Not Double.IsNaN(_maxZ) Then maxZ = _maxZ + offsetZ : minZ = _minZ - offsetZ
    If Not Double.IsNaN(_maxM) Then maxM = _maxM + offsetM : minM = _minM - offsetM

    Return New Extent(maxX, minX, maxY, minY, maxZ, minZ, maxM, minM)
  End Function
  ''' <summary>
  ''' Scales about the center: X 0..10 with fraction 2 gives center 5 and width 20, so -5..15. An
  ''' absent dimension keeps NaN because its assignments are skipped.
  ''' </summary>
  Public Function Ratio(ByVal fractionOfOriginal As Double) As Extent
    Dim curPoint As Point = Me.CenterPoint
    Dim maxX, maxY, maxZ, minX, minY, minZ, maxM, minM, dx, dy, dz, dM As Double
    maxX = Double.NaN : maxY = Double.NaN : maxZ = Double.NaN : maxM = Double.NaN
    minX = Double.NaN : minY = Double.NaN : minZ = Double.NaN : minM = Double.NaN

    If Not Double.IsNaN(_maxX) Then dx = Me.DeltaX * fractionOfOriginal : maxX = curPoint.X + (dx * 0.5) : minX = curPoint.X - (dx * 0.5)
    If Not Double.IsNaN(_maxY) Then dy = Me.DeltaY * fractionOfOriginal : maxY = curPoint.Y + (dy * 0.5) : minY = curPoint.Y - (dy * 0.5)
    If Not Double.IsNaN(_maxZ) Then dz = Me.DeltaZ * fractionOfOriginal : maxZ = curPoint.Z + (dz * 0.5) : minZ = curPoint.Z - (dz * 0.5)
    If Not Double.IsNaN(_maxM) Then dM = Me.DeltaM * fractionOfOriginal : maxM = curPoint.M + (dM * 0.5) : minM = curPoint.M - (dM * 0.5)
    Return New Extent(maxX, minX, maxY, minY, maxZ, minZ, maxM, minM)
  End Function
  ''' <summary>
  ''' Scales each edge's distance from the given point rather than from the center: X 0..10 about 2
  ''' with fraction 0.5 gives max 2+8*0.5=6 and min 2-2*0.5=1.
  ''' </summary>
  Public Function RatioAboutPoint(ByVal fractionOfOriginal As Double, ByVal point As Point) As Extent
    If point Is Nothing Then Return Nothing
    Dim MaxX, MaxY, MaxZ, MinX, MinY, MinZ, MaxM, MinM As Double
    MaxX = Double.NaN : MaxY = Double.NaN : MaxZ = Double.NaN : MaxM = Double.NaN
    MinX = Double.NaN : MinY = Double.NaN : MinZ = Double.NaN : MinM = Double.NaN
    If (Not Double.IsNaN(_maxX)) And (Not Double.IsNaN(point.X)) Then
      MaxX = point.X + ((_maxX - point.X) * fractionOfOriginal)
      MinX = point.X - ((point.X - _minX) * fractionOfOriginal)
    End If
    If (Not Double.IsNaN(_maxY)) And (Not Double.IsNaN(point.Y)) Then
      MaxY = point.Y + ((_maxY - point.Y) * fractionOfOriginal)
      MinY = point.Y - ((point.Y - _minY) * fractionOfOriginal)
    End If
    If (Not Double.IsNaN(_maxZ)) And (Not Double.IsNaN(point.Z)) Then
      MaxZ = point.Z + ((_maxZ - point.Z) * fractionOfOriginal)
      MinZ = point.Z - ((point.Z - _minZ) * fractionOfOriginal)
    End If
    If (Not Double.IsNaN(_maxM)) And (Not Double.IsNaN(point.M)) Then
      MaxM = point.M + ((_maxM - point.M) * fractionOfOriginal)
      MinM = point.M - ((point.M - _minM) * fractionOfOriginal)
    End If
    Return New Extent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, MaxM, MinM)
  End Function
  ''' <summary>
  ''' A pure translation keeps the result an Extent by adding each delta to both bounds; NaN bounds
  ''' stay NaN.
  ''' </summary>
  Public Overrides Function Transform(ByVal transformer As RasMapperLib.Transform) As Feature
    If TypeOf transformer Is Translate Then
      Dim translator As Translate = DirectCast(transformer, Translate)
      Return New Extent(_maxX + translator.DeltaX, _minX + translator.DeltaX, _maxY + translator.DeltaY, _minY + translator.DeltaY, _maxZ + translator.DeltaZ, _minZ + translator.DeltaZ, _maxM + translator.DeltaM, _minM + translator.DeltaM)
    Else
      ' Any other transform may rotate or skew, so the four corners go through a Polygon and the
      ' result is that Polygon's transform, not an Extent.
      Dim C(0 To 3) As Point
      C(0) = Me.UpperLeftPoint
      C(1) = Me.UpperRightPoint
      C(2) = Me.LowerRightPoint
      C(3) = Me.LowerLeftPoint
      Dim newPoly As New Polygon(C)
      Return newPoly.Transform(transformer)
    End If

  End Function

#End Region

#Region "Constructing new Extents from existing Extent. Destructive to Extent object."

  ''' <summary>
  ''' Shifts X and Y by the offsets and keeps the size; Z and M are copied unchanged into the new
  ''' object, and Me is not altered.
  ''' </summary>
  Public Function Translate(ByVal offsetX As Double, ByVal offsetY As Double) As Extent
    Dim curMX As Double = Double.NaN
    Dim curMY As Double = Double.NaN
    Dim curMN As Double = Double.NaN
    Dim curNN As Double = Double.NaN
    If Not Double.IsNaN(_maxX) Then curMX = _maxX + offsetX : curMN = _minX + offsetX
    If Not Double.IsNaN(_maxY) Then curMY = _maxY + offsetY : curNN = _minY + offsetY
    Return New Extent(curMX, curMN, curMY, curNN, _maxZ, _minZ, _maxM, _minM)
  End Function
  ''' <summary>
  ''' Pads one axis so the box's height/width ratio matches the plot rectangle's. The result is
  ''' built with the 4-argument constructor, so Z and M are dropped.
  ''' </summary>
  Public Function IsotropicExtent(ByVal plotRectangle As Rectangle) As Extent
    Dim newMaxX, newMaxY, newMinX, newMinY As Double
    Dim CurPoint As Point
    ' Rectangle sides are Integers, but VB's / yields a Double, so the ratio is not truncated.
    Dim CurAspect As Double = plotRectangle.Height / plotRectangle.Width
    ' A zero-width box would divide by zero in the quadrant ratio, so width is taken from height
    ' alone.
    If Me.DeltaX = 0 Then
      'pad the x side
      CurPoint = Me.CenterPoint
      Dim padDeltaX As Double = Me.DeltaY / CurAspect
      newMaxX = CurPoint.X + (padDeltaX * 0.5)
      newMinX = CurPoint.X - (padDeltaX * 0.5)
      newMaxY = _maxY
      newMinY = _minY
      Return New Extent(newMaxX, newMinX, newMaxY, newMinY)
    Else
      Dim CurQuadrantAspect As Double = Me.DeltaY / Me.DeltaX
      CurPoint = Me.CenterPoint
      ' Example: plot 200 wide by 100 high gives 0.5; box X 0..10, Y 0..10 gives 1; since 0.5 < 1,
      ' X widens to 10/0.5=20, so -5..15 with Y unchanged.
      If CurAspect < CurQuadrantAspect Then
        'pad the x side
        Dim newDeltaX As Double = Me.DeltaY / CurAspect
        newMaxX = CurPoint.X + (newDeltaX * 0.5)
        newMinX = CurPoint.X - (newDeltaX * 0.5)
        newMaxY = _maxY
        newMinY = _minY
      Else
        'pad the y side
        newMaxX = _maxX
        newMinX = _minX
        Dim newDeltaY As Double = Me.DeltaX * CurAspect
        newMaxY = CurPoint.Y + (newDeltaY * 0.5)
        newMinY = CurPoint.Y - (newDeltaY * 0.5)
      End If
      Return New Extent(newMaxX, newMinX, newMaxY, newMinY)
    End If
  End Function

#End Region

#Region "Extracting Points from Extent"
  ''' <summary>
  ''' Corner points are 2D; upper means max Y.
  ''' </summary>
  Public Function UpperLeftPoint() As Point
    Return New Point(_minX, _maxY)
  End Function
  Public Function UpperRightPoint() As Point
    Return New Point(_maxX, _maxY)
  End Function
  Public Function LowerLeftPoint() As Point
    Return New Point(_minX, _minY)
  End Function
  Public Function LowerRightPoint() As Point
    Return New Point(_maxX, _minY)
  End Function
#End Region

#Region "Descriptive Questions"
  ''' <summary>
  ''' Tests only bounding-box overlap through MBROverlaps, whatever kind of feature is passed.
  ''' </summary>
  Public Overloads Function Overlaps(ByVal feature As Feature) As Boolean
    Return MBROverlaps(feature)
  End Function
  ''' <summary>
  ''' Bounds are inclusive, so points on an edge count as inside; any NaN bound makes its
  ''' comparisons false, so that bound never rejects.
  ''' </summary>
  Public Overloads Function Contains(ByVal x As Double, ByVal y As Double) As Boolean
    If x < _minX Then Return False
    If x > _maxX Then Return False
    If y < _minY Then Return False
    If y > _maxY Then Return False
    Return True
  End Function
  Public Overloads Function Contains(ByVal point As Point) As Boolean
    If point Is Nothing Then Return False
    If point.X < _minX Then Return False
    If point.X > _maxX Then Return False
    If point.Y < _minY Then Return False
    If point.Y > _maxY Then Return False
    Return True
  End Function
  ''' <summary>
  ''' Compares only X and Y bounds, inclusively; Z and M are ignored.
  ''' </summary>
  Public Overloads Function Contains(ByVal extent As Feature) As Boolean
    If extent Is Nothing Then Return False
    If extent.MinX < _minX Then Return False
    If extent.MaxX > _maxX Then Return False
    If extent.MinY < _minY Then Return False
    If extent.MaxY > _maxY Then Return False
    Return True
  End Function
#End Region

#Region "Extent Size"
  ''' <summary>
  ''' Returns 0 for an absent dimension, so methods that multiply by a delta give no size there
  ''' instead of NaN.
  ''' </summary>
  Public Function DeltaX() As Double
    If Double.IsNaN(_maxX) OrElse Double.IsNaN(_minX) Then
      Return 0.0
    Else
      Return MaxX - MinX
    End If
  End Function
  Public Function DeltaY() As Double
    If Double.IsNaN(_maxY) OrElse Double.IsNaN(_minY) Then
      Return 0.0
    Else
      Return _maxY - _minY
    End If
  End Function
  Public Function DeltaZ() As Double
    If Double.IsNaN(_maxZ) OrElse Double.IsNaN(_minZ) Then
      Return 0.0
    Else
      Return _maxZ - _minZ
    End If
  End Function
  Public Function DeltaM() As Double
    If Double.IsNaN(_maxM) OrElse Double.IsNaN(_minM) Then
      Return 0.0
    Else
      Return _maxM - _minM
    End If
  End Function
  ''' <summary>
  ''' Diagonal length of the X/Y box, e.g. deltas 3 and 4 give 5.
  ''' </summary>
  Public Function DeltaXY() As Double
    Return (DeltaX() ^ 2 + DeltaY() ^ 2) ^ 0.5
  End Function
#End Region

#Region "File Input/Output"

  ''' <summary>
  ''' Writes only X/Y, matching the XmlNode constructor.
  ''' </summary>
  Public Overloads Sub xmlSave(ByVal doc As XmlDocument, ByVal node As XmlNode)
    utilXML.AddTextElement(doc, node, "MaxX", CStr(_maxX))
    utilXML.AddTextElement(doc, node, "MinX", CStr(_minX))
    utilXML.AddTextElement(doc, node, "MaxY", CStr(_maxY))
    utilXML.AddTextElement(doc, node, "MinY", CStr(_minY))
  End Sub

#End Region

#Region "Overridden Methods"
  ''' <summary>
  ''' PointLabel adds a suffix from HasZ/HasM; FeatureCollection.ToString counts members by this
  ''' text.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return "Extent" & PointLabel(Me.HasZ, Me.HasM)
  End Function
  ''' <summary>
  ''' Pairs are written max,min per dimension, with Z and M only when present.
  ''' </summary>
  Public Overrides ReadOnly Property SummaryText() As String
    Get
      Dim myString As String = Me.MaxX.ToString & "," & Me.MinX.ToString & " "
      myString = myString & Me.MaxY.ToString & "," & Me.MinY.ToString & " "
      If Me.HasZ Then myString = myString & Me.MaxZ.ToString & "," & Me.MinZ.ToString & " "
      If Me.HasM Then myString = myString & Me.MaxM.ToString & "," & Me.MinM.ToString & " "
      Return myString
    End Get
  End Property

  Public Overrides Function EqualXY(ByVal feature As Feature) As Boolean
    If feature Is Nothing Then Return False
    ' Exact equality; since NaN never equals NaN, a box with an absent X or Y never matches.
    If _maxX = feature.MaxX AndAlso _minX = feature.MinX AndAlso _maxY = feature.MaxY AndAlso _minY = feature.MinY Then
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Returns True only when the selection state changed, so callers can redraw just the changed
  ''' features.
  ''' </summary>
  Public Overrides Function SpatialSelect(ByVal point As Point, ByVal nearDistance As Double) As Boolean
    Dim prevSelected As Boolean = _selected
    _selected = Me.Overlaps(point)
    Return (prevSelected <> _selected)
  End Function
  Public Overrides Function SpatialSelect(ByVal extent As Extent) As Boolean
    Dim prevSelected As Boolean = _selected
    _selected = Me.Overlaps(extent)
    Return (prevSelected <> _selected)
  End Function

#End Region

#Region "Properties"
  ''' <summary>
  ''' Checks only the max bound, consistent with the constructors that set max and min NaN together.
  ''' </summary>
  Public Overrides ReadOnly Property HasZ() As Boolean
    Get
      Return Not (Double.IsNaN(_maxZ))
    End Get
  End Property
  Public Overrides ReadOnly Property HasM() As Boolean
    Get
      Return Not (Double.IsNaN(_maxM))
    End Get
  End Property
  Public Overrides ReadOnly Property MaxX() As Double
    Get
      Return _maxX
    End Get
  End Property
  Public Overrides ReadOnly Property MinX() As Double
    Get
      Return _minX
    End Get
  End Property
  Public Overrides ReadOnly Property MaxY() As Double
    Get
      Return _maxY
    End Get
  End Property
  Public Overrides ReadOnly Property MinY() As Double
    Get
      Return _minY
    End Get
  End Property
  Public Overrides ReadOnly Property MaxZ() As Double
    Get
      Return _maxZ
    End Get
  End Property
  Public Overrides ReadOnly Property MinZ() As Double
    Get
      Return _minZ
    End Get
  End Property
  Public Overrides ReadOnly Property MaxM() As Double
    Get
      Return _maxM
    End Get
  End Property
  Public Overrides ReadOnly Property MinM() As Double
    Get
      Return _minM
    End Get
  End Property
  ''' <summary>
  ''' Drawn as an outline with the pen only: no point symbol, fill or surface.
  ''' </summary>
  Public Overrides ReadOnly Property UsesPointSymbol() As Boolean
    Get
      Return False
    End Get
  End Property
  Public Overrides ReadOnly Property UsesPen() As Boolean
    Get
      Return True
    End Get
  End Property
  Public Overrides ReadOnly Property UsesBrush() As Boolean
    Get
      Return False
    End Get
  End Property
  Public Overrides ReadOnly Property UsesSurfaceFill() As Boolean
    Get
      Return False
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Normal and selected drawing differ only in the pen passed on: the layer's pen or the plot's
  ''' selected pen.
  ''' </summary>
  Public Overrides Function PlotFeature(ByVal plot As Plot, ByVal layer As Layer, ByVal g As Drawing.Graphics) As Boolean
    Return PlotFeatureWithThisPen(plot, layer.Pen, g)
  End Function
  Public Overrides Function PlotSelectedFeature(ByVal Plot As Plot, ByVal Layer As Layer, ByVal g As System.Drawing.Graphics) As Boolean
    Return PlotFeatureWithThisPen(Plot, Plot.SelectedPen, g)
  End Function

  ''' <summary>
  ''' Returns True whenever some part of the box can lie on the plot, and False when the box misses
  ''' the visible extent entirely.
  ''' </summary>
  Public Function PlotFeatureWithThisPen(ByVal plot As Plot, ByVal pen As System.Drawing.Pen, ByVal g As System.Drawing.Graphics) As Boolean
    Dim PlotWidth, PlotHeight, PlotUpperLeftX, PlotUpperLeftY, i As Integer
    ' When fully visible, one rectangle is drawn from the min X/max Y pixel corner; CInt rounds
    ' the scaled width and height to whole pixels.
    If plot.ExtentUsed.Contains(CType(Me, Feature)) Then
      PlotUpperLeftX = plot.GetPixelPointX(_minX)
      PlotUpperLeftY = plot.GetPixelPointY(_maxY)
      PlotWidth = CInt(plot.GetPixelScaleX() * Me.DeltaX())
      PlotHeight = CInt(plot.GetPixelScaleY() * Me.DeltaY())
      g.DrawRectangle(pen, PlotUpperLeftX, PlotUpperLeftY, PlotWidth, PlotHeight)
      Return True
    Else
      ' A partly visible box can't go to DrawRectangle, because off-screen coordinates could
      ' exceed pixel range, so each edge is clipped on its own.
      If plot.ExtentUsed.Overlaps(Me) = True Then
        Dim thisSegment As Segment
        ' Each case sets both endpoints in full, so coordinates clipped in one pass never leak
        ' into the next.
        For i = 0 To 3
          Select Case i
            Case 0 'left vertical line
              thisSegment.A.X = _minX : thisSegment.A.Y = _minY
              thisSegment.B.X = _minX : thisSegment.B.Y = _maxY
            Case 1 'top horizontal line
              thisSegment.A.X = _minX : thisSegment.A.Y = _maxY
              thisSegment.B.X = _maxX : thisSegment.B.Y = _maxY
            Case 2 'right vertical line
              thisSegment.A.X = _maxX : thisSegment.A.Y = _maxY
              thisSegment.B.X = _maxX : thisSegment.B.Y = _minY
            Case 3 'bottom horizontal line
              thisSegment.A.X = _maxX : thisSegment.A.Y = _minY
              thisSegment.B.X = _minX : thisSegment.B.Y = _minY
          End Select
          ' ClipToExtent trims the segment to the plot's extent; only a segment it accepts is
          ' converted to pixels.
          If thisSegment.ClipToExtent(plot.ExtentUsed) Then
            Dim pixelPoint1 As Drawing.Point = plot.CreatePixelPoint(thisSegment.A)
            Dim pixelPoint2 As Drawing.Point = plot.CreatePixelPoint(thisSegment.B)
            ' Skips edges that collapse to a single pixel after rounding.
            If pixelPoint1.X <> pixelPoint2.X OrElse pixelPoint1.Y <> pixelPoint2.Y Then
              g.DrawLine(pen, pixelPoint1, pixelPoint2)
            End If
          End If
        Next
        Return True
      Else
        Return False
      End If
    End If
  End Function

End Class
#End If

#Region "FeatureCollections"
''' <summary>
''' Subclasses fill _collection and _extent; this base only reports bounds and a text summary.
''' </summary>
<Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class FeatureCollection(Of FeatureType)
  Inherits Feature
  ''' <summary>
  ''' Read-only to outside code through Collection; subclasses assign it.
  ''' </summary>
  Protected _collection As ObjectModel.ReadOnlyCollection(Of FeatureType)
  ''' <summary>
  ''' Supplies every bound and the HasZ/HasM answers; if it is Nothing, those members throw
  ''' NullReferenceException.
  ''' </summary>
  Protected _extent As Rasmapperlib.Extent
  ''' <summary>
  ''' Cache for ToString; it starts as Nothing, which VB treats as equal to "".
  ''' </summary>
  Private _ToString As String

  Public Sub New()
  End Sub

  Public ReadOnly Property Collection() As ObjectModel.ReadOnlyCollection(Of FeatureType)
    Get
      Return _collection
    End Get
  End Property

  ''' <summary>
  ''' Counts members by their ToString text and lists each distinct text once, in dictionary
  ''' enumeration order, with an "s" when it occurs more than once: two "Point" and one "Polyline"
  ''' give "Points,Polyline".
  ''' </summary>
  Public Overrides Function ToString() As String
    ' The result is kept after the first non-empty build, so replacing _collection later does not
    ' change it; an empty collection yields "" and is rebuilt on each call.
    If _ToString = "" Then
      Dim TheseTypes As New Generic.Dictionary(Of String, Integer)
      For Each thisFeature As FeatureType In Collection
        Dim ThisString As String = thisFeature.ToString()
        If TheseTypes.Keys.Contains(ThisString) Then
          TheseTypes(ThisString) += 1
        Else
          TheseTypes.Add(ThisString, 1)
        End If
      Next
      For Each pair As Generic.KeyValuePair(Of String, Integer) In TheseTypes
        If Len(_ToString) <> 0 Then _ToString += ","
        _ToString += pair.Key
        ' Plural is formed only by appending "s", whatever the type text is.
        If pair.Value > 1 Then _ToString += "s"
      Next
    End If
    Return _ToString
  End Function
  ''' <summary>
  ''' Summary text and ToString are the same cached string.
  ''' </summary>
  Public Overrides ReadOnly Property SummaryText() As String
    Get
      Return ToString()
    End Get
  End Property


  ''' <summary>
  ''' Z/M presence follows the stored extent, not the members.
  ''' </summary>
  Public Overrides ReadOnly Property HasZ() As Boolean
    Get
      Return _extent.HasZ
    End Get
  End Property
  Public Overrides ReadOnly Property HasM() As Boolean
    Get
      Return _extent.HasM
    End Get
  End Property

  ''' <summary>
  ''' All bounds delegate to _extent, so they are only as current as the last extent a subclass
  ''' assigned.
  ''' </summary>
  Public Overrides ReadOnly Property MaxX() As Double
    Get
      Return _extent.MaxX()
    End Get
  End Property
  Public Overrides ReadOnly Property MinX() As Double
    Get
      Return _extent.MinX()
    End Get
  End Property
  Public Overrides ReadOnly Property MaxY() As Double
    Get
      Return _extent.MaxY()
    End Get
  End Property
  Public Overrides ReadOnly Property MinY() As Double
    Get
      Return _extent.MinY()
    End Get
  End Property
  Public Overrides ReadOnly Property MaxZ() As Double
    Get
      Return _extent.MaxZ()
    End Get
  End Property
  Public Overrides ReadOnly Property MinZ() As Double
    Get
      Return _extent.MinZ()
    End Get
  End Property
  Public Overrides ReadOnly Property MaxM() As Double
    Get
      Return _extent.MaxM()
    End Get
  End Property
  Public Overrides ReadOnly Property MinM() As Double
    Get
      Return _extent.MinM()
    End Get
  End Property


End Class
#End Region
