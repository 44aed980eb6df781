' Extent is an immutable box that bounds X and Y, and optionally Z and M. A NaN bound marks a
' dimension the box does not have. Constructors build it from explicit bounds, points, other
' extents, arrays or XML. The bounds are ReadOnly fields set only in constructors, so operations
' such as Offset, Ratio, Translate, IntersectionXY and UnionXY hand back an Extent (sometimes Me)
' and never change this one. Union and intersection treat NaN bounds as transparent through
' ReplaceOrMin and ReplaceOrMax. Text round-trips through ToArgString/FromArgString and XML
' through XMLSave/XMLLoad, and drawing maps the box onto raster rows and columns.
Imports System.Globalization
Imports System.Xml
Imports RasMapperLib.Utilities

''' <summary>
''' As a Feature, an extent can be hashed, compared, labelled and plotted next to other geometry;
''' the overrides below supply those behaviours for a plain box outline.
''' </summary>
Public Class Extent
    Inherits Feature

    ''' <summary>
    ''' Bounds are stored as max/min pairs per axis. A dimension counts as present only when its max
    ''' is not NaN, because HasZ, HasM, CenterPoint and the transforms test only the max field.
    ''' </summary>
    Private ReadOnly _maxY As Double
    Private ReadOnly _minY As Double
    Private ReadOnly _maxX As Double
    Private ReadOnly _minX As Double
    Private ReadOnly _maxZ As Double
    Private ReadOnly _minZ As Double
    Private ReadOnly _maxM As Double
    Private ReadOnly _minM As Double

    ''' <summary>
    ''' Left/Right/Top/Bottom use a Y-up convention: Top is the largest Y and Bottom the smallest.
    ''' </summary>
    Public ReadOnly Property Left As Double
        Get
            Return _minX
        End Get
    End Property

    Public ReadOnly Property Right As Double
        Get
            Return _maxX
        End Get
    End Property

    Public ReadOnly Property Top As Double
        Get
            Return _maxY
        End Get
    End Property

    Public ReadOnly Property Bottom As Double
        Get
            Return _minY
        End Get
    End Property

    ''' <summary>
    ''' Unlike DeltaX, Width has no NaN guard, so an extent without X bounds reports NaN here rather
    ''' than 0.
    ''' </summary>
    Public ReadOnly Property Width As Double
        Get
            Return _maxX - _minX
        End Get
    End Property

    Public ReadOnly Property Height As Double
        Get
            Return _maxY - _minY
        End Get
    End Property

    ''' <summary>
    ''' A missing bound yields 0 instead of NaN, so DeltaXY, MaxDeltaXY, GeometricMeanDeltaXY and
    ''' CenterAtPoint see a zero size rather than propagating NaN.
    ''' </summary>
    Public ReadOnly Property DeltaX As Double
        Get
            If Double.IsNaN(_maxX) OrElse Double.IsNaN(_minX) Then Return 0
            Return MaxX - MinX
        End Get
    End Property

    Public ReadOnly Property DeltaY As Double
        Get
            If Double.IsNaN(_maxY) OrElse Double.IsNaN(_minY) Then Return 0
            Return _maxY - _minY
        End Get
    End Property

    Public ReadOnly Property DeltaZ As Double
        Get
            If Double.IsNaN(_maxZ) OrElse Double.IsNaN(_minZ) Then Return 0
            Return _maxZ - _minZ
        End Get
    End Property

    Public ReadOnly Property DeltaM As Double
        Get
            If Double.IsNaN(_maxM) OrElse Double.IsNaN(_minM) Then Return 0
            Return _maxM - _minM
        End Get
    End Property

    ''' <summary>
    ''' Diagonal length of the XY box, e.g. DeltaX 3 and DeltaY 4 give 5.
    ''' </summary>
    Public ReadOnly Property DeltaXY As Double
        Get
            Return (DeltaX ^ 2 + DeltaY ^ 2) ^ 0.5
        End Get
    End Property

    ''' <summary>
    ''' Corner points follow the Y-up convention, so UpperLeft pairs the smallest X with the largest
    ''' Y.
    ''' </summary>
    Public ReadOnly Property UpperLeft As PointM
        Get
            Return New PointM(_minX, _maxY)
        End Get
    End Property

    Public ReadOnly Property UpperRight As PointM
        Get
            Return New PointM(_maxX, _maxY)
        End Get
    End Property

    Public ReadOnly Property LowerLeft As PointM
        Get
            Return New PointM(_minX, _minY)
        End Get
    End Property

    Public ReadOnly Property LowerRight As PointM
        Get
            Return New PointM(_maxX, _minY)
        End Get
    End Property

    ''' <summary>
    ''' Midside points sit halfway along each edge, e.g. X 0..10 and Y 0..4 give UpperMidside (5, 4)
    ''' and LeftMidside (0, 2).
    ''' </summary>
    Public ReadOnly Property UpperMidside As PointM
        Get
            Return New PointM((_minX + _maxX) * 0.5, _maxY)
        End Get
    End Property

    Public ReadOnly Property LeftMidside As PointM
        Get
            Return New PointM(_minX, (_maxY + _minY) * 0.5)
        End Get
    End Property

    Public ReadOnly Property RightMidside As PointM
        Get
            Return New PointM(_maxX, (_maxY + _minY) * 0.5)
        End Get
    End Property

    Public ReadOnly Property LowerMidside As PointM
        Get
            Return New PointM((_minX + _maxX) * 0.5, _minY)
        End Get
    End Property

    Public ReadOnly Property Middle As PointM
        Get
            Return New PointM((_minX + _maxX) * 0.5, (_maxY + _minY) * 0.5)
        End Get
    End Property

    ''' <summary>
    ''' These flags tell symbology code that an extent is drawn with a pen only, which matches
    ''' PlotFeature reading nothing but symbology.Pen.
    ''' </summary>
    Public Overrides ReadOnly Property UsesPointSymbol As Boolean
        Get
            Return _UsesPointSymbol
        End Get
    End Property
    Private _UsesPointSymbol As Boolean = False

    Public Overrides ReadOnly Property UsesPen As Boolean
        Get
            Return _UsesPen
        End Get
    End Property
    Private _UsesPen As Boolean = True

    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return _UsesBrush
        End Get
    End Property
    Private _UsesBrush As Boolean = False

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property
    Private _UsesSurfaceFill As Boolean = False

    ''' <summary>
    ''' Backs Count; nothing in this class assigns it after initialisation, so an extent always
    ''' reports 1.
    ''' </summary>
    Private _Count As Integer = 1

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return _Count
        End Get
    End Property

    ''' <summary>
    ''' Presence of Z is judged by the max bound alone; HasM below does the same for M.
    ''' </summary>
    Public Overrides ReadOnly Property HasZ As Boolean
        Get
            Return Not Double.IsNaN(_maxZ)
        End Get
    End Property

    Public Overrides ReadOnly Property HasM As Boolean
        Get
            Return Not Double.IsNaN(_maxM)
        End Get
    End Property

    Public Overrides ReadOnly Property MaxX As Double
        Get
            Return _maxX
        End Get
    End Property

    Public Overrides ReadOnly Property MinX As Double
        Get
            Return _minX
        End Get
    End Property

    Public Overrides ReadOnly Property MaxY As Double
        Get
            Return _maxY
        End Get
    End Property

    Public Overrides ReadOnly Property MinY As Double
        Get
            Return _minY
        End Get
    End Property

    Public Overrides ReadOnly Property MaxZ As Double
        Get
            Return _maxZ
        End Get
    End Property

    Public Overrides ReadOnly Property MinZ As Double
        Get
            Return _minZ
        End Get
    End Property

    Public Overrides ReadOnly Property MaxM As Double
        Get
            Return _maxM
        End Get
    End Property

    Public Overrides ReadOnly Property MinM As Double
        Get
            Return _minM
        End Get
    End Property

    ''' <summary>
    ''' True when all four XY bounds are numbers; infinite bounds still count as defined here,
    ''' unlike IsFinite.
    ''' </summary>
    Public Overrides ReadOnly Property MaxMinXYDefined As Boolean
        Get
            If Double.IsNaN(_maxX) OrElse Double.IsNaN(_minX) OrElse Double.IsNaN(_maxY) OrElse Double.IsNaN(_minY) Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property MaxDeltaXY As Double
        Get
            Return System.Math.Max(DeltaX, DeltaY)
        End Get
    End Property

    ''' <summary>
    ''' Copies all eight bounds, including NaN ones, so a missing Z or M stays missing.
    ''' </summary>
    Public Sub New(ext As IExtent)
        Me.New(ext.MaxX, ext.MinX, ext.MaxY, ext.MinY, ext.MaxZ, ext.MinZ, ext.MaxM, ext.MinM)
    End Sub

    ''' <summary>
    ''' Builds a zero-size extent at the point: each min equals its max.
    ''' </summary>
    Public Sub New(point As Point)
        Me.New(point.X, point.X, point.Y, point.Y, point.Z, point.Z, point.M, point.M)
    End Sub

    ''' <summary>
    ''' XY-only form; Z and M are set to NaN so HasZ and HasM are False.
    ''' </summary>
    Public Sub New(maxX As Double, minX As Double, maxY As Double, minY As Double)
        Me.New(maxX, minX, maxY, minY, Double.NaN, Double.NaN, Double.NaN, Double.NaN)
    End Sub

    Public Sub New(maxX As Double, minX As Double, maxY As Double, minY As Double, maxZ As Double, minZ As Double)
        Me.New(maxX, minX, maxY, minY, maxZ, minZ, Double.NaN, Double.NaN)
    End Sub

    Public Sub New(firstPoint As Point, secondPoint As Point)
        Me.New(firstPoint.PointM, secondPoint.PointM)
    End Sub

    ''' <summary>
    ''' Each axis gets its max and min from the two points through the Utilities.Math helpers, so
    ''' the corners can be passed in either order.
    ''' </summary>
    Public Sub New(firstPoint As PointM, secondPoint As PointM)
        _maxX = Utilities.Math.GetMaxValue(firstPoint.X, secondPoint.X, True)
        _minX = Utilities.Math.GetMinValue(firstPoint.X, secondPoint.X, True)
        _maxY = Utilities.Math.GetMaxValue(firstPoint.Y, secondPoint.Y, True)
        _minY = Utilities.Math.GetMinValue(firstPoint.Y, secondPoint.Y, True)
        _maxZ = Utilities.Math.GetMaxValue(firstPoint.Z, secondPoint.Z, True)
        _minZ = Utilities.Math.GetMinValue(firstPoint.Z, secondPoint.Z, True)
        _maxM = Utilities.Math.GetMaxValue(firstPoint.M, secondPoint.M, True)
        _minM = Utilities.Math.GetMinValue(firstPoint.M, secondPoint.M, True)
    End Sub

    ''' <summary>
    ''' Example: center (10, 20) with wd 4 and ht 2 gives X 8..12 and Y 19..21; Z and M are NaN.
    ''' </summary>
    Public Sub New(centerPoint As PointM, wd As Double, ht As Double)
        Me.New(centerPoint.X + wd * 0.5, centerPoint.X - wd * 0.5, centerPoint.Y + ht * 0.5, centerPoint.Y - ht * 0.5)
    End Sub

    ''' <summary>
    ''' Each bound is seeded with the opposite extreme of Double so the first real value replaces
    ''' it. Nothing entries are skipped. A bound still holding its seed after the loop means no
    ''' input supplied it, and it becomes NaN; an empty call therefore gives an all-NaN extent.
    ''' Example: X 0..5 and X 3..8 combine to X 0..8.
    ''' </summary>
    Public Sub New(ParamArray extents As IExtent())
        _maxX = Double.MinValue
        _minX = Double.MaxValue
        _maxY = Double.MinValue
        _minY = Double.MaxValue
        _maxZ = Double.MinValue
        _minZ = Double.MaxValue
        _maxM = Double.MinValue
        _minM = Double.MaxValue

        For Each ext In extents
            If ext Is Nothing Then Continue For
            _maxX = Utilities.Math.GetMaxValue(_maxX, ext.MaxX, True)
            _minX = Utilities.Math.GetMinValue(_minX, ext.MinX, True)
            _maxY = Utilities.Math.GetMaxValue(_maxY, ext.MaxY, True)
            _minY = Utilities.Math.GetMinValue(_minY, ext.MinY, True)
            _maxZ = Utilities.Math.GetMaxValue(_maxZ, ext.MaxZ, True)
            _minZ = Utilities.Math.GetMinValue(_minZ, ext.MinZ, True)
            _maxM = Utilities.Math.GetMaxValue(_maxM, ext.MaxM, True)
            _minM = Utilities.Math.GetMinValue(_minM, ext.MinM, True)
        Next

        If _maxX = Double.MinValue Then _maxX = Double.NaN
        If _minX = Double.MaxValue Then _minX = Double.NaN
        If _maxY = Double.MinValue Then _maxY = Double.NaN
        If _minY = Double.MaxValue Then _minY = Double.NaN
        If _maxZ = Double.MinValue Then _maxZ = Double.NaN
        If _minZ = Double.MaxValue Then _minZ = Double.NaN
        If _maxM = Double.MinValue Then _maxM = Double.NaN
        If _minM = Double.MaxValue Then _minM = Double.NaN
    End Sub

    ''' <summary>
    ''' Plain comparisons mean a NaN coordinate never replaces a bound. An empty sequence leaves the
    ''' Double.MinValue/MaxValue seeds in place rather than NaN, which HasNullValues detects. Z and
    ''' M are always NaN.
    ''' </summary>
    Public Sub New(points As IEnumerable(Of Point2Double))
        _maxX = Double.MinValue
        _minX = Double.MaxValue
        _maxY = Double.MinValue
        _minY = Double.MaxValue

        For Each point In points
            If point.X > _maxX Then _maxX = point.X
            If point.X < _minX Then _minX = point.X
            If point.Y > _maxY Then _maxY = point.Y
            If point.Y < _minY Then _minY = point.Y
        Next
        _maxZ = Double.NaN
        _minZ = Double.NaN
        _maxM = Double.NaN
        _minM = Double.NaN
    End Sub

    ''' <summary>
    ''' Same scan as the Point2Double overload: only X and Y of each point are read, and an empty
    ''' input keeps the seed values.
    ''' </summary>
    Public Sub New(points As IEnumerable(Of PointM))
        _maxX = Double.MinValue
        _minX = Double.MaxValue
        _maxY = Double.MinValue
        _minY = Double.MaxValue
        For Each point In points
            If point.X > _maxX Then _maxX = point.X
            If point.X < _minX Then _minX = point.X
            If point.Y > _maxY Then _maxY = point.Y
            If point.Y < _minY Then _minY = point.Y
        Next
        _maxZ = Double.NaN
        _minZ = Double.NaN
        _maxM = Double.NaN
        _minM = Double.NaN
    End Sub

    ''' <summary>
    ''' Takes the eight bounding values the feature reports, so any feature's bounding box can be
    ''' copied this way.
    ''' </summary>
    Public Sub New(feature As Feature)
        Me.New(feature.MaxX, feature.MinX, feature.MaxY, feature.MinY, feature.MaxZ, feature.MinZ, feature.MaxM, feature.MinM)
    End Sub

    ''' <summary>
    ''' Reads only the four XY elements; Z and M stay NaN even when the node holds them, unlike
    ''' XMLLoad.
    ''' </summary>
    Public Sub New(node As XmlNode)
        _maxX = XML.DoubleTextElement(node, "MaxX", Nothing)
        _minX = XML.DoubleTextElement(node, "MinX", Nothing)
        _maxY = XML.DoubleTextElement(node, "MaxY", Nothing)
        _minY = XML.DoubleTextElement(node, "MinY", Nothing)
        _maxZ = Double.NaN
        _minZ = Double.NaN
        _maxM = Double.NaN
        _minM = Double.NaN
    End Sub

    ''' <summary>
    ''' Primary constructor: values are stored exactly as given, with no reordering or checks, so a
    ''' caller can create min greater than max (Offset with a negative distance does this).
    ''' </summary>
    Public Sub New(maxX As Double, minX As Double, maxY As Double, minY As Double, maxZ As Double, minZ As Double, maxM As Double, minM As Double)
        _maxX = maxX
        _minX = minX
        _maxY = maxY
        _minY = minY
        _maxZ = maxZ
        _minZ = minZ
        _maxM = maxM
        _minM = minM
    End Sub

    ''' <summary>
    ''' Constructs an extent from an array containing [minX, maxX, minY, maxY]
    ''' </summary>
    ''' <param name="a"></param>
    Public Sub New(ByVal a As Double())
        ' Min/Max within each pair make the order inside a pair irrelevant. Example: {5, 1, 2, 9}
        ' gives X 1..5 and Y 2..9. The array needs at least four elements.
        _minX = System.Math.Min(a(0), a(1))
        _maxX = System.Math.Max(a(0), a(1))
        _minY = System.Math.Min(a(2), a(3))
        _maxY = System.Math.Max(a(2), a(3))
        _maxZ = Double.NaN
        _minZ = Double.NaN
        _maxM = Double.NaN
        _minM = Double.NaN
    End Sub

    ''' <summary>
    ''' A Nothing extent is not valid; otherwise validity is IsFinite.
    ''' </summary>
    Public Shared Function IsValid(ByVal ext As Extent) As Boolean
        Return Not IsNullOrInfinite(ext)
    End Function

    ''' <summary>
    ''' Nothing counts as null, so callers can test possibly-missing extents without a separate null
    ''' check.
    ''' </summary>
    Public Shared Function IsNullOrInfinite(ByVal ext As Extent) As Boolean
        If ext Is Nothing Then Return True
        If ext.IsFinite Then Return False Else Return True
    End Function

    ''' <summary>
    ''' Verifies that exents have all finite extents with non-null values
    ''' </summary>
    ''' <returns></returns>
    Public Function IsFinite() As Boolean
        ' Each bound is checked only in its outward direction: the low side against negative
        ' infinity and -1.0E+256, the high side against positive infinity and EffectivelyInfinite.
        ' The shared Infinite extent fails the second test.
        If Double.IsNaN(MinX) OrElse Double.IsNaN(MaxX) OrElse Double.IsNaN(MinY) OrElse Double.IsNaN(MaxY) Then
            Return False
        End If

        If Double.IsNegativeInfinity(MinX) OrElse Double.IsPositiveInfinity(MaxX) OrElse Double.IsNegativeInfinity(MinY) OrElse Double.IsPositiveInfinity(MaxY) Then
            Return False
        End If

        If MinX < -1.0E+256 OrElse MaxX > EffectivelyInfinite OrElse MinY < -1.0E+256 OrElse MaxY > EffectivelyInfinite Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Besides NaN, this catches the untouched Double.MaxValue/MinValue seeds that the
    ''' point-sequence constructors leave behind when given no points.
    ''' </summary>
    Public Function HasNullValues() As Boolean
        If Double.IsNaN(MinX) OrElse Double.IsNaN(MaxX) OrElse Double.IsNaN(MinY) OrElse Double.IsNaN(MaxY) OrElse
           MinX = Double.MaxValue OrElse MinY = Double.MaxValue OrElse MaxX = Double.MinValue OrElse MaxY = Double.MinValue Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Starts from a copy, then widens an axis about the original center only when it is narrower
    ''' than requested; a width or height of 0 or less skips that axis. The height step reads
    ''' result.Right/Left so a width change made first is kept. Example: X 0..2 with width 10 gives
    ''' center 1 and X -4..6. Any widened result is rebuilt with the XY-only constructor, so Z and M
    ''' become NaN.
    ''' </summary>
    Public Function EnforceMinDimensions(ByVal width As Double, ByVal height As Double) As Extent
        Dim result As Extent = New Extent(Me)

        If width > 0 AndAlso DeltaX < width Then
            Dim centerPM As PointM = CenterPointM()
            result = New Extent(centerPM.X + width / 2, centerPM.X - width / 2, result.Top, result.Bottom)
        End If

        If height > 0 AndAlso DeltaY < height Then
            Dim centerPM As PointM = CenterPointM()
            result = New Extent(result.Right, result.Left, centerPM.Y + height / 2, centerPM.Y - height / 2)
        End If

        Return result
    End Function

    Public Function EnforceMinWidth(ByVal width As Double) As Extent
        Return EnforceMinDimensions(width, 0)
    End Function

    Public Function EnforceMinHeight(ByVal height As Double) As Extent
        Return EnforceMinDimensions(0, height)
    End Function

    ''' <summary>
    ''' If the ratio of dx to dy is less than ratio, increases the smaller dimension so the new ratio is met.
    ''' </summary>
    ''' <param name="ratio"></param>
    ''' <returns></returns>
    Public Function EnforceMinDXDYRatio(ByVal ratio As Double) As Extent
        ' The longer side decides the required length of the shorter one. Example: DeltaX 10,
        ' DeltaY 2, ratio 0.5 require height 5, so EnforceMinHeight grows Y to 5 about the center.
        ' Equal sides take the Else branch. When the ratio is already met, the same instance is
        ' returned, not a copy.
        If DeltaX > DeltaY Then
            Dim newY As Double = DeltaX * ratio

            If DeltaY < newY Then
                Return EnforceMinHeight(newY)
            End If
        Else
            Dim newX As Double = DeltaY * ratio

            If DeltaX < newX Then
                Return EnforceMinWidth(newX)
            End If
        End If
        Return Me
    End Function

    ''' <summary>
    ''' Hashes the bounds in min/max order per axis, X, Y, Z, M, which differs from the max/min
    ''' order the constructors take; NaN bounds are included as they are.
    ''' </summary>
    Public Overrides Sub MD5HashAppend(ByVal hash As Hash)
        hash.Add(New Double() {_minX, _maxX, _minY, _maxY, _minZ, _maxZ, _minM, _maxM})
    End Sub

    ''' <summary>
    ''' Returns the same order the Double() constructor reads, so the array round-trips through it.
    ''' </summary>
    Public Function MinXMaxXMinYMaxY() As Double()
        Return {_minX, _maxX, _minY, _maxY}
    End Function

    Public Shared Function XMLNodeName() As String
        Return "Extent"
    End Function

    ''' <summary>
    ''' Creates a child element named by XMLNodeName and writes the values into it. XY bounds are
    ''' always written; Z and M pairs only when HasZ/HasM. Double.ToString() without a culture
    ''' formats with the current culture, unlike ToArgString.
    ''' </summary>
    Public Sub XMLSave(ByVal doc As XmlDocument, ByVal sourceElement As XmlElement)
        Dim ExtentsNode As XmlNode = doc.CreateElement(XMLNodeName)
        sourceElement.AppendChild(ExtentsNode)

        XML.AddTextElementSanitized(doc, ExtentsNode, "MaxX", _maxX.ToString())
        XML.AddTextElementSanitized(doc, ExtentsNode, "MinX", _minX.ToString())
        XML.AddTextElementSanitized(doc, ExtentsNode, "MaxY", _maxY.ToString())
        XML.AddTextElementSanitized(doc, ExtentsNode, "MinY", _minY.ToString())

        If HasZ Then
            XML.AddTextElementSanitized(doc, ExtentsNode, "MaxZ", _maxZ.ToString())
            XML.AddTextElementSanitized(doc, ExtentsNode, "MinZ", _minZ.ToString())
        End If

        If HasM Then
            XML.AddTextElementSanitized(doc, ExtentsNode, "MaxM", _maxM.ToString())
            XML.AddTextElementSanitized(doc, ExtentsNode, "MinM", _minM.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Writes the four XY bounds straight into the given node, with no wrapping element and no Z or
    ''' M.
    ''' </summary>
    Public Sub XMLSave(ByVal doc As XmlDocument, ByVal node As XmlNode)
        XML.AddTextElementSanitized(doc, node, "MaxX", _maxX.ToString())
        XML.AddTextElementSanitized(doc, node, "MinX", _minX.ToString())
        XML.AddTextElementSanitized(doc, node, "MaxY", _maxY.ToString())
        XML.AddTextElementSanitized(doc, node, "MinY", _minY.ToString())
    End Sub

    ''' <summary>
    ''' Expects the node that directly holds the MaxX/MinX children, i.e. the element XMLSave
    ''' creates, not its parent. All eight values are read; what an absent Z or M element yields is
    ''' decided by XML.DoubleTextElement.
    ''' </summary>
    Public Shared Function XMLLoad(ByVal baseNode As XmlElement) As Extent
        Dim MaxX As Double = XML.DoubleTextElement(baseNode, "MaxX", Nothing)
        Dim MinX As Double = XML.DoubleTextElement(baseNode, "MinX", Nothing)
        Dim MaxY As Double = XML.DoubleTextElement(baseNode, "MaxY", Nothing)
        Dim MinY As Double = XML.DoubleTextElement(baseNode, "MinY", Nothing)

        Dim MaxZ As Double = XML.DoubleTextElement(baseNode, "MaxZ", Nothing)
        Dim MinZ As Double = XML.DoubleTextElement(baseNode, "MinZ", Nothing)

        Dim MaxM As Double = XML.DoubleTextElement(baseNode, "MaxM", Nothing)
        Dim MinM As Double = XML.DoubleTextElement(baseNode, "MinM", Nothing)

        Return New Extent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, MaxM, MinM)
    End Function

    ''' <summary>
    ''' Random.NextDouble is in [0, 1), so X falls in [minX, maxX) and Y in [minY, maxY); Z and M
    ''' are NaN.
    ''' </summary>
    Public Function RandomPointM(ByVal rand As Random) As PointM
        RandomPointM.X = _minX + DeltaX * rand.NextDouble
        RandomPointM.Y = _minY + DeltaY * rand.NextDouble
        RandomPointM.Z = Double.NaN
        RandomPointM.M = Double.NaN
    End Function

    ''' <summary>
    ''' Fractions 0 and 1 map to the min and max bounds; values outside 0..1 extrapolate. Example: X
    ''' 0..10 with xFraction 0.25 gives X 2.5.
    ''' </summary>
    Public Function PointAtFraction(ByVal xFraction As Double, ByVal yFraction As Double) As PointM
        PointAtFraction.X = _minX + DeltaX * xFraction
        PointAtFraction.Y = _minY + DeltaY * yFraction
        PointAtFraction.Z = Double.NaN
        PointAtFraction.M = Double.NaN
    End Function

    ''' <summary>
    ''' Unlike the Contains(Point) overload, a Nothing point throws here instead of returning a
    ''' result.
    ''' </summary>
    Public Function CenterAtPoint(ByVal point As Point) As Extent
        If point Is Nothing Then Throw New ArgumentNullException("point")
        Return CenterAtPoint(point.PointM)
    End Function

    ''' <summary>
    ''' Keeps the size of each dimension and recenters it on the point's coordinate. Example: X 0..4
    ''' at point X 10 gives X 8..12. A dimension becomes NaN when the extent lacks it or the point's
    ''' coordinate is NaN.
    ''' </summary>
    Public Function CenterAtPoint(ByVal point As PointM) As Extent
        Dim maxX As Double = Double.NaN
        Dim minX As Double = Double.NaN
        If Not Double.IsNaN(_maxX) And Not Double.IsNaN(point.X) Then
            maxX = point.X + DeltaX * 0.5
            minX = point.X - DeltaX * 0.5
        End If

        Dim maxY As Double = Double.NaN
        Dim minY As Double = Double.NaN
        If Not Double.IsNaN(_maxY) And Not Double.IsNaN(point.Y) Then
            maxY = point.Y + DeltaY * 0.5
            minY = point.Y - DeltaY * 0.5
        End If

        Dim maxZ As Double = Double.NaN
        Dim minZ As Double = Double.NaN
        If Not Double.IsNaN(_maxZ) And Not Double.IsNaN(point.Z) Then
            maxZ = point.Z + DeltaZ * 0.5
            minZ = point.Z - DeltaZ * 0.5
        End If

        Dim maxM As Double = Double.NaN
        Dim minM As Double = Double.NaN
        If Not Double.IsNaN(_maxM) And Not Double.IsNaN(point.M) Then
            maxM = point.M + DeltaM * 0.5
            minM = point.M - DeltaM * 0.5
        End If

        Return New Extent(maxX, minX, maxY, minY, maxZ, minZ, maxM, minM)
    End Function

    ''' <summary>
    ''' A dimension is NaN in the result when its max bound is NaN; otherwise it is the midpoint of
    ''' min and max.
    ''' </summary>
    Public Function CenterPoint() As Point
        Dim x As Double = Double.NaN
        Dim y As Double = Double.NaN
        Dim z As Double = Double.NaN
        Dim m As Double = Double.NaN

        If Not Double.IsNaN(_maxX) Then x = (_maxX + _minX) * 0.5
        If Not Double.IsNaN(_maxY) Then y = (_maxY + _minY) * 0.5
        If Not Double.IsNaN(_maxZ) Then z = (_maxZ + _minZ) * 0.5
        If Not Double.IsNaN(_maxM) Then m = (_maxM + _minM) * 0.5
        Return New Point(x, y, z, m)
    End Function

    ''' <summary>
    ''' Same midpoints as CenterPoint but returned as a PointM; EnforceMinDimensions, Ratio,
    ''' RatioAboutCenter, IsotropicExtent and LabelPoint all center on this.
    ''' </summary>
    Public Function CenterPointM() As PointM
        If Not Double.IsNaN(_maxX) Then CenterPointM.X = (_maxX + _minX) * 0.5 Else CenterPointM.X = Double.NaN
        If Not Double.IsNaN(_maxY) Then CenterPointM.Y = (_maxY + _minY) * 0.5 Else CenterPointM.Y = Double.NaN
        If Not Double.IsNaN(_maxZ) Then CenterPointM.Z = (_maxZ + _minZ) * 0.5 Else CenterPointM.Z = Double.NaN
        If Not Double.IsNaN(_maxM) Then CenterPointM.M = (_maxM + _minM) * 0.5 Else CenterPointM.M = Double.NaN
    End Function

    ''' <summary>
    ''' Unspecified dimensions use an offset of 0 and so keep their size.
    ''' </summary>
    Public Function Offset(ByVal offsetX As Double, ByVal offsetY As Double) As Extent
        Return Offset(offsetX, offsetY, 0, 0)
    End Function

    Public Function Offset(ByVal offsetX As Double, ByVal offsetY As Double, ByVal offsetZ As Double) As Extent
        Return Offset(offsetX, offsetY, offsetZ, 0)
    End Function

    ''' <summary>
    ''' Grows each present dimension on both sides: max gains the offset and min loses it, so this
    ''' buffers rather than shifts (Translate shifts). Example: X 0..10 with offsetX 2 gives X
    ''' -2..12. A negative offset shrinks the box and can make min exceed max.
    ''' </summary>
    Public Function Offset(ByVal offsetX As Double, ByVal offsetY As Double, ByVal offsetZ As Double, ByVal offsetM As Double) As Extent
        Dim maxX As Double = Double.NaN
        Dim minX As Double = Double.NaN
        If Not Double.IsNaN(_maxX) Then
            maxX = _maxX + offsetX
            minX = _minX - offsetX
        End If

        Dim maxY = Double.NaN
        Dim minY = Double.NaN
        If Not Double.IsNaN(_maxY) Then
            maxY = _maxY + offsetY
            minY = _minY - offsetY
        End If

        Dim maxZ = Double.NaN
        Dim minZ = Double.NaN
        If Not Double.IsNaN(_maxZ) Then
            maxZ = _maxZ + offsetZ
            minZ = _minZ - offsetZ
        End If

        Dim maxM = Double.NaN
        Dim minM = Double.NaN
        If Not Double.IsNaN(_maxM) Then
            maxM = _maxM + offsetM
            minM = _minM - offsetM
        End If

        Return New Extent(maxX, minX, maxY, minY, maxZ, minZ, maxM, minM)
    End Function

    ''' <summary>
    ''' Buffers all four XY sides by dist. The XY-only constructor is used, so Z and M of the result
    ''' are NaN.
    ''' </summary>
    Public Function Extend(ByVal dist As Double) As Extent
        Return New Extent(MaxX + dist, MinX - dist, MaxY + dist, MinY - dist)
    End Function

    ''' <summary>
    ''' Each side moves outward by its own distance, e.g. distLeft 1 on X 0..10 gives MinX -1; Z and
    ''' M are dropped.
    ''' </summary>
    Public Function Extend(ByVal distLeft As Double, ByVal distRight As Double, ByVal distUp As Double, ByVal distDown As Double) As Extent
        Return New Extent(MaxX + distRight, MinX - distLeft, MaxY + distUp, MinY - distDown)
    End Function

    ''' <summary>
    ''' Scales each present dimension about the center. Example: X 0..10 with fraction 0.5 gives X
    ''' 2.5..7.5, and fraction 2 gives X -5..15.
    ''' </summary>
    Public Function Ratio(ByVal fractionOfOriginal As Double) As Extent
        Dim centerPM As PointM = CenterPointM()

        Dim maxX As Double = Double.NaN
        Dim minX As Double = Double.NaN
        If Not Double.IsNaN(_maxX) Then
            Dim newDeltaX = DeltaX * fractionOfOriginal
            maxX = centerPM.X + newDeltaX * 0.5
            minX = centerPM.X - newDeltaX * 0.5
        End If

        Dim maxY = Double.NaN
        Dim minY = Double.NaN
        If Not Double.IsNaN(_maxY) Then
            Dim newDeltaY = DeltaY * fractionOfOriginal
            maxY = centerPM.Y + newDeltaY * 0.5
            minY = centerPM.Y - newDeltaY * 0.5
        End If

        Dim maxZ = Double.NaN
        Dim minZ = Double.NaN
        If Not Double.IsNaN(_maxZ) Then
            Dim newDeltaZ = DeltaZ * fractionOfOriginal
            maxZ = centerPM.Z + newDeltaZ * 0.5
            minZ = centerPM.Z - newDeltaZ * 0.5
        End If

        Dim maxM = Double.NaN
        Dim minM = Double.NaN
        If Not Double.IsNaN(_maxM) Then
            Dim newDeltaM = DeltaM * fractionOfOriginal
            maxM = centerPM.M + newDeltaM * 0.5
            minM = centerPM.M - newDeltaM * 0.5
        End If

        Return New Extent(maxX, minX, maxY, minY, maxZ, minZ, maxM, minM)
    End Function

    Public Function RatioAboutPoint(ByVal fractionOfOriginal As Double, ByVal point As Point) As Extent
        Return RatioAboutPoint(fractionOfOriginal, point.PointM)
    End Function

    ''' <summary>
    ''' Scales each bound's distance from the point, so the point keeps its relative position inside
    ''' the box. Example: X 0..10 about X 2 with fraction 0.5 gives max 2 + 8 * 0.5 = 6 and min 2 -
    ''' 2 * 0.5 = 1, so X 1..6. A dimension is NaN when the extent lacks it or the point coordinate
    ''' is NaN.
    ''' </summary>
    Public Function RatioAboutPoint(ByVal fractionOfOriginal As Double, ByVal PointM As PointM) As Extent
        Dim maxX As Double = Double.NaN
        Dim minX As Double = Double.NaN
        If Not Double.IsNaN(_maxX) And Not Double.IsNaN(PointM.X) Then
            maxX = PointM.X + (_maxX - PointM.X) * fractionOfOriginal
            minX = PointM.X - (PointM.X - _minX) * fractionOfOriginal
        End If
        Dim maxY As Double = Double.NaN
        Dim minY As Double = Double.NaN
        If Not Double.IsNaN(_maxY) And Not Double.IsNaN(PointM.Y) Then
            maxY = PointM.Y + (_maxY - PointM.Y) * fractionOfOriginal
            minY = PointM.Y - (PointM.Y - _minY) * fractionOfOriginal
        End If

        Dim maxZ = Double.NaN
        Dim minZ = Double.NaN
        If Not Double.IsNaN(_maxZ) And Not Double.IsNaN(PointM.Z) Then
            maxZ = PointM.Z + (_maxZ - PointM.Z) * fractionOfOriginal
            minZ = PointM.Z - (PointM.Z - _minZ) * fractionOfOriginal
        End If

        Dim maxM = Double.NaN
        Dim minM = Double.NaN
        If Not Double.IsNaN(_maxM) And Not Double.IsNaN(PointM.M) Then
            maxM = PointM.M + (_maxM - PointM.M) * fractionOfOriginal
            minM = PointM.M - (PointM.M - _minM) * fractionOfOriginal
        End If
        Return New Extent(maxX, minX, maxY, minY, maxZ, minZ, maxM, minM)
    End Function

    ''' <summary>
    ''' Scaling about the center gives the same bounds as Ratio, up to floating-point rounding.
    ''' </summary>
    Public Function RatioAboutCenter(ByVal fractionOfOriginal As Double) As Extent
        Return RatioAboutPoint(fractionOfOriginal, CenterPointM())
    End Function

    ''' <summary>
    ''' Makes the box square by growing the shorter side equally in both directions. Sides within
    ''' 0.0000001 of each other count as equal and return a copy. Example: X 0..10 and Y 0..4 grow Y
    ''' by 3 each way to -3..7. A grown result is XY-only, so Z and M become NaN.
    ''' </summary>
    Public Function ExpandToMaxDimension() As Extent
        Dim dx As Double = DeltaX
        Dim dy As Double = DeltaY

        If System.Math.Abs(dx - dy) < 0.0000001 Then
            Return New Extent(Me)
        ElseIf dx > dy Then 'need to expand N/S
            Dim newDY As Double = (dx - dy) / 2.0
            Dim newMaxY As Double = MaxY + newDY
            Dim newMinY As Double = MinY - newDY
            Return New Extent(MaxX, MinX, newMaxY, newMinY)
        Else 'need to expand E/W
            Dim newDX As Double = (dy - dx) / 2.0
            Dim newMaxX As Double = MaxX + newDX
            Dim newMinX As Double = MinX - newDX
            Return New Extent(newMaxX, newMinX, MaxY, MinY)
        End If
    End Function

    ''' <summary>
    ''' Only X and Y of the offset are used.
    ''' </summary>
    Public Function Translate(ByVal offset As PointM) As Extent
        Return Translate(offset.X, offset.Y)
    End Function

    ''' <summary>
    ''' Shifts both bounds of an axis by the same amount, keeping the size. Example: X 0..10 shifted
    ''' by 5 gives X 5..15. Z and M are passed through unchanged.
    ''' </summary>
    Public Function Translate(ByVal offsetX As Double, ByVal offsetY As Double) As Extent
        Dim maxX = Double.NaN
        Dim minX = Double.NaN
        If Not Double.IsNaN(_maxX) Then
            maxX = _maxX + offsetX
            minX = _minX + offsetX
        End If

        Dim maxY = Double.NaN
        Dim minY = Double.NaN
        If Not Double.IsNaN(_maxY) Then
            maxY = _maxY + offsetY
            minY = _minY + offsetY
        End If

        Return New Extent(maxX, minX, maxY, minY, _maxZ, _minZ, _maxM, _minM)
    End Function

    ''' <summary>
    ''' Note the parameter order is height then width. The box grows in one direction about its
    ''' center until dy/dx equals height/width, and it never shrinks. Example: a 100-high, 200-wide
    ''' image gives ratio 0.5; a 10 by 10 extent has ratio 1, so newDX = 10 / 0.5 = 20 and X becomes
    ''' -5..15. When DeltaX is 0, the new width is centered on _minX. Z and M are dropped.
    ''' </summary>
    Public Function IsotropicExtent(ByVal height As Integer, ByVal width As Integer) As Extent
        Dim newMaxX As Double
        Dim newMinX As Double
        Dim newMaxY As Double
        Dim newMinY As Double
        Dim newDX As Double
        Dim newDY As Double

        Dim imageHtByWdRatio As Double = height / width
        Dim dxToDy As Double = DeltaX
        Dim dyToDx As Double = DeltaY

        If dxToDy <> 0 Then

            Dim extentRatio As Double = dyToDx / dxToDy
            Dim cp As PointM = CenterPointM()

            If imageHtByWdRatio < extentRatio Then '-- (the new extent needs to be fatter
                newDX = dyToDx / imageHtByWdRatio
                newMaxX = cp.X + newDX * 0.5
                newMinX = cp.X - newDX * 0.5
                newMaxY = _maxY
                newMinY = _minY
            Else '-- (the new extent needs to be taller
                newMaxX = _maxX
                newMinX = _minX
                newDY = dxToDy * imageHtByWdRatio
                newMaxY = cp.Y + newDY * 0.5
                newMinY = cp.Y - newDY * 0.5
            End If
        Else
            newDX = dyToDx / imageHtByWdRatio
            newMaxX = _minX + newDX * 0.5
            newMinX = _minX - newDX * 0.5
            newMaxY = _maxY
            newMinY = _minY

        End If

        Return New Extent(newMaxX, newMinX, newMaxY, newMinY)
    End Function

    Public Function Overlaps(ByVal feature As Feature) As Boolean
        Return MBROverlaps(feature)
    End Function

    ''' <summary>
    ''' Returns Nothing when the boxes do not overlap. Otherwise it takes the smaller max and the
    ''' larger min on each axis, e.g. X 0..10 and X 5..20 give X 5..10. A NaN bound on one side
    ''' takes the other side's value, and only XY is kept.
    ''' </summary>
    Public Function IntersectionXY(ByVal ext As Extent) As Extent
        If Not Overlaps(ext) Then Return Nothing
        Return New Extent(ReplaceOrMin(MaxX, ext.MaxX),
                          ReplaceOrMax(MinX, ext.MinX),
                          ReplaceOrMin(MaxY, ext.MaxY),
                          ReplaceOrMax(MinY, ext.MinY))
    End Function

    ''' <summary>
    ''' returns the smallest extent which contains all of the other extents provided
    ''' parameters are interchangable without impact on output. nulls are considered transparent values; a collection of all should create null
    ''' </summary>
    ''' <param name="ext"></param>
    ''' <returns></returns>
    Public Function UnionXY(ByVal ext As Extent) As Extent
        ' A Nothing argument returns this same instance. Otherwise it takes the larger max and the
        ' smaller min per axis, with NaN treated as missing, e.g. X 0..5 and X 3..8 give X 0..8. Z
        ' and M are dropped.
        If ext Is Nothing Then Return Me
        Return New Extent(ReplaceOrMax(MaxX, ext.MaxX),
                          ReplaceOrMin(MinX, ext.MinX),
                          ReplaceOrMax(MaxY, ext.MaxY),
                          ReplaceOrMin(MinY, ext.MinY))
    End Function

    ''' <summary>
    ''' Math.Min would return NaN if either argument were NaN, so a NaN value is instead replaced by
    ''' the other value; two NaNs give NaN.
    ''' </summary>
    Private Shared Function ReplaceOrMin(ByVal val1 As Double, ByVal val2 As Double) As Double
        If Double.IsNaN(val1) Then
            Return val2
        ElseIf Double.IsNaN(val2) Then
            Return val1
        Else
            Return System.Math.Min(val1, val2)
        End If
    End Function

    ''' <summary>
    ''' Same NaN-as-missing rule as ReplaceOrMin, but for the larger value.
    ''' </summary>
    Private Shared Function ReplaceOrMax(ByVal val1 As Double, ByVal val2 As Double) As Double
        If Double.IsNaN(val1) Then
            Return val2
        ElseIf Double.IsNaN(val2) Then
            Return val1
        Else
            Return System.Math.Max(val1, val2)
        End If
    End Function

    ''' <summary>
    ''' Either argument may be Nothing, in which case the other one is returned; both Nothing gives
    ''' Nothing.
    ''' </summary>
    Public Shared Function Union(ByVal ext1 As Extent, ByVal ext2 As Extent) As Extent
        If ext1 Is Nothing Then Return ext2
        If ext2 Is Nothing Then Return ext1
        Return ext1.UnionXY(ext2)
    End Function

    ''' <summary>
    ''' Unions a collection of extents in an untyped manner. Less efficient than bespoke overloads
    ''' </summary>
    ''' <param name="exts">A collection of Extent</param>
    ''' <returns>An extent resulting from unioning all valid values of exts</returns>
    Public Shared Function Combine(ByVal exts As IEnumerable(Of Extent)) As Extent
        ' Goes through the ParamArray constructor, so Nothing entries are skipped, an empty
        ' collection yields all-NaN bounds, and Z and M are unioned too, unlike UnionXY.
        Return New Extent(exts.ToArray)
    End Function

    Public Function Contains(ByVal pt As Point2Double) As Boolean
        Return Contains(pt.X, pt.Y)
    End Function

    ''' <summary>
    ''' Bounds are inclusive, so points on an edge count as inside. With NaN bounds every comparison
    ''' is false, so any point is reported inside.
    ''' </summary>
    Public Function Contains(ByVal x As Double, ByVal y As Double) As Boolean
        If x < _minX Then
            Return False
        ElseIf x > _maxX Then
            Return False
        ElseIf y < _minY Then
            Return False
        ElseIf y > _maxY Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function Contains(ByVal PointM As PointM) As Boolean
        If PointM.X < _minX Then
            Return False
        ElseIf PointM.X > _maxX Then
            Return False
        ElseIf PointM.Y < _minY Then
            Return False
        ElseIf PointM.Y > _maxY Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' tol moves every side outward by the same distance before the inclusive test; a negative tol
    ''' moves them inward.
    ''' </summary>
    Public Function RoughlyContains(ptm As PointM, tol As Double) As Boolean
        If ptm.X < _minX - tol Then
            Return False
        ElseIf ptm.X > _maxX + tol Then
            Return False
        ElseIf ptm.Y < _minY - tol Then
            Return False
        ElseIf ptm.Y > _maxY + tol Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' A Nothing point is simply not contained, rather than raising an error.
    ''' </summary>
    Public Function Contains(ByVal point As Point) As Boolean
        If point Is Nothing Then
            Return False
        ElseIf point.X < _minX Then
            Return False
        ElseIf point.X > _maxX Then
            Return False
        ElseIf point.Y < _minY Then
            Return False
        ElseIf point.Y > _maxY Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Requires the feature's whole bounding box to lie inside this one; shared edges still count
    ''' as contained.
    ''' </summary>
    Public Function Contains(ByVal extent As Feature) As Boolean
        If extent Is Nothing Then
            Return False
        ElseIf extent.MinX < _minX Then
            Return False
        ElseIf extent.MaxX > _maxX Then
            Return False
        ElseIf extent.MinY < _minY Then
            Return False
        ElseIf extent.MaxY > _maxY Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds a closed ring that repeats the first corner at the end, visiting UL, UR, LR, LL,
    ''' which runs clockwise with Y pointing up. Only XY corners are used.
    ''' </summary>
    Public Function ToPolygon() As Polygon
        Dim points As New PointMs
        points.Add(UpperLeft)
        points.Add(UpperRight)
        points.Add(LowerRight)
        points.Add(LowerLeft)
        points.Add(UpperLeft)

        Return New Polygon(points)
    End Function

    ''' <summary>
    ''' Measures to the nearest perimeter point, so a point inside the box gets its distance to the
    ''' nearest edge, not 0.
    ''' </summary>
    Public Function DistanceTo(ByVal pt As PointM) As Double
        Return pt.DistanceTo(NearestPointInPerimeter(pt))
    End Function

    ''' <summary>
    ''' Clamps the point into the box, then snaps the clamped point to whichever edge is closest;
    ''' ties go to top, then bottom, then left, then right. Outside points already clamp onto an
    ''' edge, giving a zero distance there. Example: box 0..10 by 0..10 and point (3, 8) give dTop
    ''' 2, the smallest, so the result is (3, 10).
    ''' </summary>
    Public Function NearestPointInPerimeter(pt As PointM) As PointM
        Dim closeX As Double = Utilities.Math.Clamp(pt.X, Left, Right)
        Dim closeY As Double = Utilities.Math.Clamp(pt.Y, Bottom, Top)
        Dim dLeft As Double = System.Math.Abs(closeX - Left)
        Dim dRight As Double = System.Math.Abs(closeX - Right)
        Dim dTop As Double = System.Math.Abs(closeY - Top)
        Dim dBottom As Double = System.Math.Abs(closeY - Bottom)
        Dim closestd As Double = System.Math.Min(dLeft, System.Math.Min(dRight, System.Math.Min(dTop, dBottom)))

        If closestd = dTop Then
            Return New PointM(closeX, Top)
        ElseIf closestd = dBottom Then
            Return New PointM(closeX, Bottom)
        ElseIf closestd = dLeft Then
            Return New PointM(Left, closeY)
        Else
            Return New PointM(Right, closeY)
        End If
    End Function

    Public Overrides Function ToString() As String
        Return String.Concat("Extent", PointLabel(HasZ, HasM))
    End Function

    ''' <summary>
    ''' Lists each axis as max,min followed by a space, XY always and Z/M only when present,
    ''' formatted with the current culture.
    ''' </summary>
    Public Overrides ReadOnly Property SummaryText As String
        Get
            SummaryText = MaxX.ToString & "," & MinX.ToString & " "
            SummaryText &= MaxY.ToString & "," & MinY.ToString & " "
            If HasZ Then SummaryText &= MaxZ.ToString & "," & MinZ.ToString & " "
            If HasM Then SummaryText &= MaxM.ToString & "," & MinM.ToString & " "
        End Get
    End Property

    ''' <summary>
    ''' Produces "maxX,minX;maxY,minY" in invariant culture, e.g. "10,0;5,-5", the form
    ''' FromArgString reads back.
    ''' </summary>
    Public Function ToArgString() As String
        Return MaxX.ToString(CultureInfo.InvariantCulture) & "," & MinX.ToString(CultureInfo.InvariantCulture) & ";" & MaxY.ToString(CultureInfo.InvariantCulture) & "," & MinY.ToString(CultureInfo.InvariantCulture)
    End Function

    Public Shared Function FromArgString(ByVal str As String) As Extent
        ' Splitting on both comma and semicolon means exactly four tokens are required, in the
        ' order maxX, minX, maxY, minY. Any wrong count or parse failure returns the shared
        ' NullExtent instance.
        Dim args() As String = str.Split({","c, ";"c})
        Dim minX As Double
        Dim maxX As Double
        Dim minY As Double
        Dim maxY As Double
        If args.Length = 4 Then
            Dim styles As NumberStyles = NumberStyles.Float Or NumberStyles.AllowThousands
            If Double.TryParse(args(0), styles, CultureInfo.InvariantCulture, maxX) AndAlso Double.TryParse(args(1), styles, CultureInfo.InvariantCulture, minX) AndAlso Double.TryParse(args(2), styles, CultureInfo.InvariantCulture, maxY) AndAlso Double.TryParse(args(3), styles, CultureInfo.InvariantCulture, minY) Then
                Return New Extent(maxX, minX, maxY, minY)
            End If
        End If
        Return NullExtent
    End Function

    ''' <summary>
    ''' Uses exact equality of the four XY bounds. NaN never equals NaN, so an extent with a missing
    ''' XY bound is not equal even to itself; Z and M are ignored.
    ''' </summary>
    Public Overrides Function EqualXY(feature As Feature) As Boolean
        If feature Is Nothing Then
            Return False
        ElseIf _maxX = feature.MaxX AndAlso _minX = feature.MinX AndAlso _maxY = feature.MaxY AndAlso _minY = feature.MinY Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each XY bound must differ by strictly less than tolerance, so a tolerance of 0 never
    ''' matches.
    ''' </summary>
    Public Overrides Function RoughlyEqualXY(feature As Feature, tolerance As Double) As Boolean
        If feature Is Nothing Then
            Return False
        ElseIf System.Math.Abs(_maxX - feature.MaxX) < tolerance AndAlso System.Math.Abs(_minX - feature.MinX) < tolerance AndAlso System.Math.Abs(_maxY - feature.MaxY) < tolerance AndAlso System.Math.Abs(_minY - feature.MinY) < tolerance Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function Intersects(ByVal PointM As PointM, ByVal nearDistance As Double) As Boolean
        Return MBROverlaps(PointM)
    End Function

    Public Overrides Function Intersects(ByVal extent As Extent) As Boolean
        Return Overlaps(extent)
    End Function

    ''' <summary>
    ''' Labels are placed at the box's center point.
    ''' </summary>
    Public Overrides Function LabelPoint(ByVal layer As FeatureLayer) As PointM
        Return CenterPointM()
    End Function

    ''' <summary>
    ''' Side length of the square with the same area, e.g. DeltaX 4 and DeltaY 9 give 6; 0 when
    ''' either axis is undefined, since the Delta properties return 0 then.
    ''' </summary>
    Public Function GeometricMeanDeltaXY() As Double
        Return System.Math.Sqrt(DeltaX * DeltaY)
    End Function

    Public Overrides Function PlotFeature(raster As RasterM, g As IGraphics, symbology As Symbology, Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        Return PlotGraphic(raster, g, symbology.Pen)
    End Function

    ''' <summary>
    ''' When the raster contains the whole box, one rectangle is drawn. It starts from the column of
    ''' minX and the row of maxY, and its width and height are the deltas in cells, rounded by CInt.
    ''' When the box only partly overlaps the raster, its four edges (left, top, right, bottom) are
    ''' drawn one by one as SegmentM lines. False means nothing was drawn.
    ''' </summary>
    Public Function PlotGraphic(ByVal raster As RasterM, ByVal g As IGraphics, ByVal pen As Pen) As Boolean
        If raster.Contains(CType(Me, IExtent)) Then
            Dim left As Integer = raster.Col(_minX)
            Dim top As Integer = raster.Row(_maxY)
            Dim w As Integer = CInt(DeltaX / raster.CellSize)
            Dim h As Integer = CInt(DeltaY / raster.CellSize)

            g.DrawRectangle(pen, left, top, w, h)
            Return True

        ElseIf raster.Overlaps(Me) Then
            Dim li As SegmentM
            For i As Integer = 0 To 3
                Select Case i
                    Case 0
                        li.A.X = _minX
                        li.A.Y = _minY
                        li.B.X = _minX
                        li.B.Y = _maxY
                    Case 1
                        li.A.X = _minX
                        li.A.Y = _maxY
                        li.B.X = _maxX
                        li.B.Y = _maxY
                    Case 2
                        li.A.X = _maxX
                        li.A.Y = _maxY
                        li.B.X = _maxX
                        li.B.Y = _minY
                    Case 3
                        li.A.X = _maxX
                        li.A.Y = _minY
                        li.B.X = _minX
                        li.B.Y = _minY
                End Select
                li.PlotGraphic(raster, g, pen)
            Next
            Return True
        End If
        Return False
    End Function

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        ' Extents expose no optional plot settings, so the list is always empty.
        Return New List(Of PlotOption)
    End Function

    ''' <summary>
    ''' All XY (and so Z and M) bounds are NaN; IsValid reports False for it, and FromArgString
    ''' returns this shared instance on failure.
    ''' </summary>
    Public Shared ReadOnly NullExtent As Extent = New Extent(Double.NaN, Double.NaN, Double.NaN, Double.NaN)

    ''' <summary>
    ''' Infinite fails IsFinite; PracticallyInfinite uses the finite PracticalMax on every side
    ''' instead.
    ''' </summary>
    Public Shared ReadOnly Infinite As Extent = New Extent(Double.PositiveInfinity, Double.NegativeInfinity, Double.PositiveInfinity, Double.NegativeInfinity)
    Public Shared ReadOnly PracticallyInfinite As Extent = New Extent(PracticalMax, -PracticalMax, PracticalMax, -PracticalMax)

    ''' <summary>
    ''' Sets both Z bounds to the same value, giving the extent zero Z thickness while keeping XY
    ''' and M.
    ''' </summary>
    Public Overrides Function SetZAll(ByVal z As Double) As Feature
        Return New Extent(MaxX, MinX, MaxY, MinY, z, z, MaxM, MinM)
    End Function

    Public Overrides Function SetMAll(ByVal m As Double) As Feature
        Return New Extent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, m, m)
    End Function

    ''' <summary>
    ''' The two "vertices" are min then max, the same order SetZPerVertex reads back: index 0 is min
    ''' and index 1 is max.
    ''' </summary>
    Public Overrides Function GetZPerVertex() As IList(Of Double)
        Return New Double() {MinZ, MaxZ}
    End Function

    Public Overrides Function GetMPerVertex() As IList(Of Double)
        Return New Double() {MinM, MaxM}
    End Function

    ''' <summary>
    ''' Needs at least two values: zs(1) becomes MaxZ and zs(0) becomes MinZ, with no reordering.
    ''' </summary>
    Public Overrides Function SetZPerVertex(zs As IList(Of Double)) As Feature
        Return New Extent(MaxX, MinX, MaxY, MinY, zs(1), zs(0), MaxM, MinM)
    End Function

    ''' <summary>
    ''' Same layout as SetZPerVertex: ms(1) is MaxM and ms(0) is MinM.
    ''' </summary>
    Public Overrides Function SetMPerVertex(ms As IList(Of Double)) As Feature
        Return New Extent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, ms(1), ms(0))
    End Function
End Class
