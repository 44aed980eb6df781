' Immutable axis-aligned bounding box: an X/Y rectangle with optional Z and M ranges, where NaN
' marks a bound or dimension that is absent. Constructors build it from points, features, corner
' objects, XML, arrays or several extents merged together. Every transform (offset, extend, scale,
' recentre, translate, union, intersection) reads the fixed bounds and returns a new Extent
' instead of changing this one. Each transform handles NaN one dimension at a time, so an absent Z
' or M range stays absent. As a Feature it can be hashed, saved to XML, selected, labelled at its
' centre and drawn as a rectangle outline on a raster.
Option Strict Off
Option Explicit On

Imports Geospatial.GDALAssist
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Symbols
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Xml
Imports System.Linq

Partial Public Class Extent
    Inherits Feature

    ' The fields, as Extent.Repeat.vb declares them (that copy of the class stays out of the build).
    Private ReadOnly _maxY As Double
    ''' <summary>
    ''' With _maxY above, these eight bounds are ReadOnly and set only in constructors, so no Extent
    ''' changes after it is built. X and Y are the planar box, and Z and M are optional ranges that
    ''' HasZ and HasM treat as missing when the max is NaN.
    ''' </summary>
    Private ReadOnly _minY As Double
    Private ReadOnly _maxX As Double
    Private ReadOnly _minX As Double
    Private ReadOnly _maxZ As Double
    Private ReadOnly _minZ As Double
    Private ReadOnly _maxM As Double
    Private ReadOnly _minM As Double
    ''' <summary>
    ''' These style flags and _Count are never changed in this class, so an extent always draws with
    ''' a pen only, with no point symbol, brush or surface fill.
    ''' </summary>
    Private _UsesPointSymbol As Boolean = False
    Private _UsesPen As Boolean = True
    Private _UsesBrush As Boolean = False
    Private _UsesSurfaceFill As Boolean = False
    Private _Count As Integer = 1

    ''' <summary>
    ''' Also treats an extent that reaches the extreme finite doubles as infinite, so the Infinite
    ''' field and unset bounds both fail. Only X and Y are checked.
    ''' </summary>
    Public Function IsFinite() As Boolean
        If _
        Double.IsNaN(MinX) OrElse
        Double.IsNaN(MaxX) OrElse
        Double.IsNaN(MinY) OrElse
        Double.IsNaN(MaxY) OrElse
        Double.IsNegativeInfinity(MinX) OrElse
        Double.IsPositiveInfinity(MaxX) OrElse
        Double.IsNegativeInfinity(MinY) OrElse
        Double.IsPositiveInfinity(MaxY) OrElse
        MinX = Double.MinValue OrElse
        MaxX = Double.MaxValue OrElse
        MinY = Double.MinValue OrElse
        MaxY = Double.MaxValue Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Nothing-tolerant union: if one side is Nothing the other is returned as is, and with two
    ''' Nothing inputs the result is Nothing. Example: (0..5) and (3..8) in X give 0..8.
    ''' </summary>
    Public Shared Function Union(ext1 As Extent, ext2 As Extent) As Extent
        If ext1 Is Nothing Then
            Return ext2
        End If
        If ext2 Is Nothing Then
            Return ext1
        End If
        Return ext1.UnionXY(ext2)
    End Function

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
    ''' Unlike DeltaX, this gives NaN when a bound is NaN.
    ''' </summary>
    Public ReadOnly Property Width() As Double
        Get
            Return _maxX - _minX
        End Get
    End Property

    Public ReadOnly Property Height() As Double
        Get
            Return _maxY - _minY
        End Get
    End Property

    ''' <summary>
    ''' Gives 0, not NaN, when either X bound is NaN, so callers that scale or centre by the delta
    ''' get a zero size instead of spreading NaN.
    ''' </summary>
    Public ReadOnly Property DeltaX As Double
        Get
            If Double.IsNaN(_maxX) OrElse Double.IsNaN(_minX) Then
                Return 0
            Else
                Return MaxX - MinX
            End If
        End Get
    End Property

    Public ReadOnly Property DeltaY As Double
        Get
            If Double.IsNaN(_maxY) OrElse Double.IsNaN(_minY) Then
                Return 0
            Else
                Return _maxY - _minY
            End If
        End Get
    End Property

    Public ReadOnly Property DeltaZ As Double
        Get
            If Double.IsNaN(_maxZ) OrElse Double.IsNaN(_minZ) Then
                Return 0
            Else
                Return _maxZ - _minZ
            End If
        End Get
    End Property

    Public ReadOnly Property DeltaM As Double
        Get
            If Double.IsNaN(_maxM) OrElse Double.IsNaN(_minM) Then
                Return 0
            Else
                Return _maxM - _minM
            End If
        End Get
    End Property

    ''' <summary>
    ''' Length of the X/Y diagonal, e.g. DeltaX 3 and DeltaY 4 give 5. Missing dimensions count as 0
    ''' through DeltaX and DeltaY.
    ''' </summary>
    Public ReadOnly Property DeltaXY As Double
        Get
            Return (DeltaX ^ 2 + DeltaY ^ 2) ^ 0.5
        End Get
    End Property

    Public Sub New(ext As IExtent)
        ' Z and M are copied only when the source is also a Feature; any other IExtent gives NaN
        ' for them.
        Me.New(ext.MaxX, ext.MinX, ext.MaxY, ext.MinY, If(TryCast(ext, Feature)?.MaxZ, Double.NaN), If(TryCast(ext, Feature)?.MinZ, Double.NaN), If(TryCast(ext, Feature)?.MaxM, Double.NaN), If(TryCast(ext, Feature)?.MinM, Double.NaN))
    End Sub

    Public Sub New(point As Point)
        ' A single point gives a zero-size extent whose min and max are equal in every dimension.
        Me.New(point.X, point.X, point.Y, point.Y, point.Z, point.Z, point.M, point.M)
    End Sub

    Public Sub New(maxX As Double, minX As Double, maxY As Double, minY As Double)
        Me.New(maxX, minX, maxY, minY, Double.NaN, Double.NaN, Double.NaN, Double.NaN)
    End Sub

    Public Sub New(maxX As Double, minX As Double, maxY As Double, minY As Double, maxZ As Double, minZ As Double)
        Me.New(maxX, minX, maxY, minY, maxZ, minZ, Double.NaN, Double.NaN)
    End Sub

    Public Sub New(corners As GDALAssist.Corners)
        Me.New(corners.Right, corners.Left, corners.Top, corners.Bottom)
    End Sub

    Public Sub New(firstPoint As Point, secondPoint As Point)
        Me.New(firstPoint.PointM, secondPoint.PointM)
    End Sub

    Public Sub New(firstPoint As PointM, secondPoint As PointM)
        ' The order of the two corners does not matter: points (4,1) and (2,7) give X 2..4 and Y
        ' 1..7.
        _maxX = Utility.Math.GetMaxValue(firstPoint.X, secondPoint.X, True)
        _minX = Utility.Math.GetMinValue(firstPoint.X, secondPoint.X, True)
        _maxY = Utility.Math.GetMaxValue(firstPoint.Y, secondPoint.Y, True)
        _minY = Utility.Math.GetMinValue(firstPoint.Y, secondPoint.Y, True)
        _maxZ = Utility.Math.GetMaxValue(firstPoint.Z, secondPoint.Z, True)
        _minZ = Utility.Math.GetMinValue(firstPoint.Z, secondPoint.Z, True)
        _maxM = Utility.Math.GetMaxValue(firstPoint.M, secondPoint.M, True)
        _minM = Utility.Math.GetMinValue(firstPoint.M, secondPoint.M, True)
    End Sub

    Public Sub New(centerPoint As PointM, wd As Double, ht As Double)
        ' Grows half the width and height each way from the centre: centre (5,5) with wd 4 and ht
        ' 2 gives X 3..7 and Y 4..6. Z and M are left NaN.
        Me.New(centerPoint.X + wd * 0.5, centerPoint.X - wd * 0.5, centerPoint.Y + ht * 0.5, centerPoint.Y - ht * 0.5)
    End Sub

    Public Sub New(ParamArray extents As IExtent())
        ' Starts each max at the lowest and each min at the highest double, so the first real
        ' value replaces it. Z and M come only from arguments that are Features; others give NaN.
        _maxX = Double.MinValue
        _minX = Double.MaxValue
        _maxY = Double.MinValue
        _minY = Double.MaxValue
        _maxZ = Double.MinValue
        _minZ = Double.MaxValue
        _maxM = Double.MinValue
        _minM = Double.MaxValue

        For Each Extent As IExtent In extents
            ' Nothing entries are skipped, so they can be mixed with real extents.
            If Extent Is Nothing Then Continue For

            _maxX = Utility.Math.GetMaxValue(_maxX, Extent.MaxX, True)
            _minX = Utility.Math.GetMinValue(_minX, Extent.MinX, True)
            _maxY = Utility.Math.GetMaxValue(_maxY, Extent.MaxY, True)
            _minY = Utility.Math.GetMinValue(_minY, Extent.MinY, True)

            _maxZ = Utility.Math.GetMaxValue(_maxZ, If(TryCast(Extent, Feature)?.MaxZ, Double.NaN), True)
            _minZ = Utility.Math.GetMinValue(_minZ, If(TryCast(Extent, Feature)?.MinZ, Double.NaN), True)
            _maxM = Utility.Math.GetMaxValue(_maxM, If(TryCast(Extent, Feature)?.MaxM, Double.NaN), True)
            _minM = Utility.Math.GetMinValue(_minM, If(TryCast(Extent, Feature)?.MinM, Double.NaN), True)
        Next

        ' With an empty or all-Nothing argument list the sentinels survive the loop and become NaN
        ' here, giving an all-NaN extent like NullExtent.
        If _maxX = Double.MinValue Then _maxX = Double.NaN
        If _minX = Double.MaxValue Then _minX = Double.NaN
        If _maxY = Double.MinValue Then _maxY = Double.NaN
        If _minY = Double.MaxValue Then _minY = Double.NaN

        If _maxZ = Double.MinValue Then _maxZ = Double.NaN
        If _minZ = Double.MaxValue Then _minZ = Double.NaN
        If _maxM = Double.MinValue Then _maxM = Double.NaN
        If _minM = Double.MaxValue Then _minM = Double.NaN
    End Sub

    Public Sub New(points As IEnumerable(Of Point2Double))
        _maxX = Double.MinValue
        _minX = Double.MaxValue
        _maxY = Double.MinValue
        _minY = Double.MaxValue

        ' A NaN coordinate fails every comparison, so such points do not move the bounds. With an
        ' empty sequence the MinValue/MaxValue sentinels stay in place; HasNullValues reports
        ' them, but IsFinite does not.
        For Each point In points
            If point.X > _maxX Then _maxX = point.X
            If point.X < _minX Then _minX = point.X
            If point.Y > _maxY Then _maxY = point.Y
            If point.Y < _minY Then _minY = point.Y
        Next

        ' Only X and Y are gathered; Z and M are always absent for extents built from point lists.
        _maxZ = Double.NaN
        _minZ = Double.NaN
        _maxM = Double.NaN
        _minM = Double.NaN
    End Sub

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

    Public Sub New(feature As Feature)
        Me.New(feature.MaxX, feature.MinX, feature.MaxY, feature.MinY, feature.MaxZ, feature.MinZ, feature.MaxM, feature.MinM)
    End Sub

    ''' <summary>
    ''' Reads only the four X/Y elements, matching the XMLSave overload that writes straight into a
    ''' given node. Z and M are always NaN here.
    ''' </summary>
    Public Sub New(node As XmlNode)
        _maxX = Utilities.XML.DoubleTextElement(node, "MaxX", Nothing)
        _minX = Utilities.XML.DoubleTextElement(node, "MinX", Nothing)
        _maxY = Utilities.XML.DoubleTextElement(node, "MaxY", Nothing)
        _minY = Utilities.XML.DoubleTextElement(node, "MinY", Nothing)
        _maxZ = Double.NaN
        _minZ = Double.NaN
        _maxM = Double.NaN
        _minM = Double.NaN
    End Sub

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

    Public Sub New(a As Double())
        ' Expects X values in a(0) and a(1) and Y values in a(2) and a(3), in either order. This
        ' matches the layout of MinXMaxXMinYMaxY, so that array converts back to an equal X/Y
        ' extent.
        _minX = Math.Min(a(0), a(1))
        _maxX = Math.Max(a(0), a(1))
        _minY = Math.Min(a(2), a(3))
        _maxY = Math.Max(a(2), a(3))
        _maxZ = Double.NaN
        _minZ = Double.NaN
        _maxM = Double.NaN
        _minM = Double.NaN
    End Sub

    Public Shared Function NullExtent() As Extent
        ' Every bound is NaN: HasZ and HasM are false, DeltaX and DeltaY are 0, and Union or
        ' UnionXY treat it as empty.
        Return New Extent(Double.NaN, Double.NaN, Double.NaN, Double.NaN)
    End Function

    ''' <summary>
    ''' Widens or heightens the box about its own centre when it is smaller than the requested size;
    ''' a zero or negative request leaves that axis alone. Example: X 0..2 with width 10 becomes
    ''' -4..6. The result keeps only X and Y.
    ''' </summary>
    Public Function EnforceMinDimensions(
    ByVal width As Double,
    ByVal height As Double
    ) As Extent
        Dim Ext = New Extent(Me)
        If width > 0 AndAlso DeltaX < width Then
            Dim center = CenterPointM()
            Ext = New Extent(center.X + width / 2, center.X - width / 2, Ext.Top, Ext.Bottom)
        End If
        If height > 0 AndAlso DeltaY < height Then
            Dim center = CenterPointM()
            Ext = New Extent(Ext.Right, Ext.Left, center.Y + height / 2, center.Y - height / 2)
        End If
        Return Ext
    End Function

    Public Function EnforceMinWidth(ByVal width As Double) As Extent
        Return EnforceMinDimensions(width, 0)
    End Function

    Public Function EnforceMinHeight(ByVal height As Double) As Extent
        Return EnforceMinDimensions(0, height)
    End Function

    ''' <summary>
    ''' Compares the short side with ratio times the long side and grows the short side about the
    ''' centre if it falls below. Example: DeltaX 100, DeltaY 10 and ratio 0.5 give a required
    ''' height of 50, so Y grows to 50. When the two deltas are equal the else branch runs and may
    ''' widen X. If nothing needs to grow, Me itself is returned.
    ''' </summary>
    Public Function EnforceMinDXDYRatio(
    ByVal ratio As Double
    ) As Extent
        If DeltaX > DeltaY Then
            Dim d = DeltaX * ratio
            If DeltaY < d Then
                Return EnforceMinHeight(d)
            End If
        Else
            Dim d = DeltaY * ratio
            If DeltaX < d Then
                Return EnforceMinWidth(d)
            End If
        End If
        Return Me
    End Function

    Public Overrides Sub MD5HashAppend(hash As Utility.Hash)
        ' All eight bounds are hashed in min/max pairs, so extents with the same X/Y but different
        ' Z or M ranges hash differently.
        hash.Add(New Double() {_minX, _maxX, _minY, _maxY, _minZ, _maxZ, _minM, _maxM})
    End Sub

    Public Function MinXMaxXMinYMaxY() As Double()
        Return _
            {
                _minX,
                _maxX,
                _minY,
                _maxY
            }
    End Function

    Public Shared Function XMLNodeName() As String
        Return "Extent"
    End Function

    ''' <summary>
    ''' Adds a new "Extent" child under sourceElement. XMLLoad must be given that child, not
    ''' sourceElement. Z and M pairs are written only when present, so a 2D extent stays small.
    ''' </summary>
    Public Sub XMLSave(ByVal doc As System.Xml.XmlDocument, ByVal sourceElement As System.Xml.XmlElement)

        Dim node As XmlNode = doc.CreateElement(XMLNodeName())
        sourceElement.AppendChild(node)
        RasMapperLib.Utilities.XML.AddTextElementSanitized(doc, node, "MaxX", _maxX.ToString())
        RasMapperLib.Utilities.XML.AddTextElementSanitized(doc, node, "MinX", _minX.ToString())
        RasMapperLib.Utilities.XML.AddTextElementSanitized(doc, node, "MaxY", _maxY.ToString())
        RasMapperLib.Utilities.XML.AddTextElementSanitized(doc, node, "MinY", _minY.ToString())

        If HasZ Then
            RasMapperLib.Utilities.XML.AddTextElementSanitized(doc, node, "MaxZ", _maxZ.ToString())
            RasMapperLib.Utilities.XML.AddTextElementSanitized(doc, node, "MinZ", _minZ.ToString())
        End If

        If HasM Then
            RasMapperLib.Utilities.XML.AddTextElementSanitized(doc, node, "MaxM", _maxM.ToString())
            RasMapperLib.Utilities.XML.AddTextElementSanitized(doc, node, "MinM", _minM.ToString())
        End If

    End Sub

    Public Sub XMLSave(ByVal doc As XmlDocument, ByVal node As XmlNode)
        Utilities.XML.AddTextElementSanitized(doc, node, "MaxX", _maxX.ToString())
        Utilities.XML.AddTextElementSanitized(doc, node, "MinX", _minX.ToString())
        Utilities.XML.AddTextElementSanitized(doc, node, "MaxY", _maxY.ToString())
        Utilities.XML.AddTextElementSanitized(doc, node, "MinY", _minY.ToString())
    End Sub

    ''' <summary>
    ''' Reads all eight elements, so it loads both 2D and 3D output of the XMLSave overload above.
    ''' How missing Z/M elements are read depends on DoubleTextElement.
    ''' </summary>
    Public Shared Function XMLLoad(ByVal baseNode As XmlElement) As Extent
        Dim maxX = Utilities.XML.DoubleTextElement(baseNode, "MaxX", Nothing)
        Dim minX = Utilities.XML.DoubleTextElement(baseNode, "MinX", Nothing)
        Dim maxY = Utilities.XML.DoubleTextElement(baseNode, "MaxY", Nothing)
        Dim minY = Utilities.XML.DoubleTextElement(baseNode, "MinY", Nothing)

        Dim maxZ = Utilities.XML.DoubleTextElement(baseNode, "MaxZ", Nothing)
        Dim minZ = Utilities.XML.DoubleTextElement(baseNode, "MinZ", Nothing)
        Dim maxM = Utilities.XML.DoubleTextElement(baseNode, "MaxM", Nothing)
        Dim minM = Utilities.XML.DoubleTextElement(baseNode, "MinM", Nothing)


        Return New Extent(maxX, minX, maxY, minY, maxZ, minZ, maxM, minM)
    End Function

    Public Function RandomPointM(ByVal rand As Random) As PointM
        ' NextDouble is called once for X and once for Y, so the two coordinates are independent
        ' and lie in [min, max). If a bound is NaN the coordinate is NaN.
        Dim PointM As PointM
        PointM.X = (_minX + (DeltaX * rand.NextDouble))
        PointM.Y = (_minY + (DeltaY * rand.NextDouble))
        PointM.Z = Double.NaN
        PointM.M = Double.NaN
        Return PointM
    End Function

    ''' <summary>
    ''' Fractions 0..1 map inside the box and values outside extrapolate: (0.5, 0.25) on X 0..10, Y
    ''' 0..20 gives (5, 5).
    ''' </summary>
    Public Function PointAtFraction(ByVal xFraction As Double, ByVal yFraction As Double) As PointM
        Dim PointM As PointM
        PointM.X = (_minX + (DeltaX * xFraction))
        PointM.Y = (_minY + (DeltaY * yFraction))
        PointM.Z = Double.NaN
        PointM.M = Double.NaN
        Return PointM
    End Function

    Public Function CenterAtPoint(ByVal point As Point) As Extent
        If point Is Nothing Then
            Throw New ArgumentNullException(NameOf(point))
        End If
        Return CenterAtPoint(point.PointM)
    End Function

    Public Function CenterAtPoint(ByVal point As PointM) As Extent

        Dim MaxX As Double = Double.NaN
        Dim MinX As Double = Double.NaN

        ' Keeps the size and moves the centre: X 0..10 centred at x 20 gives 15..25. A dimension
        ' becomes NaN if the extent's max or the point's coordinate for it is NaN.
        If Not Double.IsNaN(_maxX) And Not Double.IsNaN(point.X) Then
            MaxX = point.X + DeltaX * 0.5
            MinX = point.X - DeltaX * 0.5
        End If

        Dim MaxY As Double = Double.NaN
        Dim MinY As Double = Double.NaN

        If Not Double.IsNaN(_maxY) And Not Double.IsNaN(point.Y) Then
            MaxY = point.Y + DeltaY * 0.5
            MinY = point.Y - DeltaY * 0.5
        End If

        Dim MaxZ As Double = Double.NaN
        Dim MinZ As Double = Double.NaN

        If Not Double.IsNaN(_maxZ) And Not Double.IsNaN(point.Z) Then
            MaxZ = point.Z + DeltaZ * 0.5
            MinZ = point.Z - DeltaZ * 0.5
        End If


        Dim MaxM As Double = Double.NaN
        Dim MinM As Double = Double.NaN

        If Not Double.IsNaN(_maxM) And Not Double.IsNaN(point.M) Then
            MaxM = point.M + DeltaM * 0.5
            MinM = point.M - DeltaM * 0.5
        End If

        Return New Extent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, MaxM, MinM)
    End Function

    Public Function CenterPoint() As Point
        Dim x As Double = Double.NaN
        Dim y As Double = Double.NaN
        Dim z As Double = Double.NaN
        Dim m As Double = Double.NaN

        ' Only the max is checked. If just the min is NaN the sum is NaN anyway, so the midpoint
        ' is still NaN.
        If Not Double.IsNaN(_maxX) Then
            x = 0.5 * (_maxX + _minX)
        End If

        If Not Double.IsNaN(_maxY) Then
            y = 0.5 * (_maxY + _minY)
        End If

        If Not Double.IsNaN(_maxZ) Then
            z = 0.5 * (_maxZ + _minZ)
        End If

        If Not Double.IsNaN(_maxM) Then
            m = 0.5 * (_maxM + _minM)
        End If

        Return New Point(x, y, z, m)
    End Function

    ''' <summary>
    ''' Distance from the point to the nearest point of this extent's rectangle (0 inside it).
    ''' </summary>
    Public Function DistanceTo(pt As PointM) As Double
        ' Each axis distance is how far the point lies outside that axis's range, clamped at 0.
        ' Example: box 0..10 by 0..10 and point (13, 14) give dx 3 and dy 4, so the distance is 5.
        Dim dx As Double = System.Math.Max(0, System.Math.Max(MinX - pt.X, pt.X - MaxX))
        Dim dy As Double = System.Math.Max(0, System.Math.Max(MinY - pt.Y, pt.Y - MaxY))
        Return System.Math.Sqrt(dx * dx + dy * dy)
    End Function

    Public Function CenterPointM() As PointM
        Dim result As PointM

        If Not Double.IsNaN(_maxX) Then
            result.X = 0.5 * (_maxX + _minX)
        Else
            result.X = Double.NaN
        End If

        If Not Double.IsNaN(_maxY) Then
            result.Y = 0.5 * (_maxY + _minY)
        Else
            result.Y = Double.NaN
        End If

        If Not Double.IsNaN(_maxZ) Then
            result.Z = 0.5 * (_maxZ + _minZ)
        Else
            result.Z = Double.NaN
        End If

        If Not Double.IsNaN(_maxM) Then
            result.M = 0.5 * (_maxM + _minM)
        Else
            result.M = Double.NaN
        End If

        Return result
    End Function

    Public Function Offset(ByVal offsetX As Double, ByVal offsetY As Double) As Extent
        Return Offset(offsetX, offsetY, 0.0#, 0.0#)
    End Function

    Public Function Offset(ByVal offsetX As Double, ByVal offsetY As Double, ByVal offsetZ As Double) As Extent
        Return Offset(offsetX, offsetY, offsetZ, 0.0#)
    End Function

    ''' <summary>
    ''' Grows each present dimension symmetrically instead of shifting it: the max rises and the min
    ''' falls by the offset. Example: X 0..10 with offsetX 2 gives -2..12. Negative offsets shrink
    ''' the range.
    ''' </summary>
    Public Function Offset(ByVal offsetX As Double, ByVal offsetY As Double, ByVal offsetZ As Double, ByVal offsetM As Double) As Extent
        Dim maxX As Double = Double.NaN
        Dim minX As Double = Double.NaN

        If Not Double.IsNaN(_maxX) Then
            maxX = _maxX + offsetX
            minX = _minX - offsetX
        End If

        Dim maxY As Double = Double.NaN
        Dim minY As Double = Double.NaN

        If Not Double.IsNaN(_maxY) Then
            maxY = _maxY + offsetY
            minY = _minY - offsetY
        End If

        Dim maxZ As Double = Double.NaN
        Dim minZ As Double = Double.NaN

        If Not Double.IsNaN(_maxZ) Then
            maxZ = _maxZ + offsetZ
            minZ = _minZ - offsetZ
        End If

        Dim maxM As Double = Double.NaN
        Dim minM As Double = Double.NaN

        If Not Double.IsNaN(_maxM) Then
            maxM = _maxM + offsetM
            minM = _minM - offsetM
        End If

        Return New Extent(maxX, minX, maxY, minY, maxZ, minZ, maxM, minM)
    End Function

    Public Function Extend(ByVal dist As Double) As Extent
        ' Pads X and Y only. The result has no Z or M even if this extent had them.
        Return New Extent(MaxX + dist, MinX - dist, MaxY + dist, MinY - dist)
    End Function

    Public Function Extend(distLeft As Double, distRight As Double, distUp As Double, distDown As Double) As Extent
        Return New Extent(MaxX + distRight, MinX - distLeft, MaxY + distUp, MinY - distDown)
    End Function

    ''' <summary>
    ''' Scales each present dimension about the centre: X 0..10 with fraction 0.5 gives 2.5..7.5.
    ''' The same arithmetic as RatioAboutCenter, done directly.
    ''' </summary>
    Public Function Ratio(ByVal fractionOfOriginal As Double) As Extent
        Dim c = CenterPointM()

        Dim maxX As Double = Double.NaN
        Dim minX As Double = Double.NaN

        If Not Double.IsNaN(_maxX) Then
            Dim delta As Double = DeltaX * fractionOfOriginal
            maxX = c.X + delta * 0.5
            minX = c.X - delta * 0.5
        End If

        Dim maxY As Double = Double.NaN
        Dim minY As Double = Double.NaN

        If Not Double.IsNaN(_maxY) Then
            Dim delta As Double = DeltaY * fractionOfOriginal
            maxY = c.Y + delta * 0.5
            minY = c.Y - delta * 0.5
        End If

        Dim maxZ As Double = Double.NaN
        Dim minZ As Double = Double.NaN

        If Not Double.IsNaN(_maxZ) Then
            Dim delta As Double = DeltaZ * fractionOfOriginal
            maxZ = c.Z + delta * 0.5
            minZ = c.Z - delta * 0.5
        End If

        Dim maxM As Double = Double.NaN
        Dim minM As Double = Double.NaN

        If Not Double.IsNaN(_maxM) Then
            Dim delta As Double = DeltaM * fractionOfOriginal
            maxM = c.M + delta * 0.5
            minM = c.M - delta * 0.5
        End If

        Return New Extent(maxX, minX, maxY, minY, maxZ, minZ, maxM, minM)
    End Function

    Public Function RatioAboutPoint(ByVal fractionOfOriginal As Double, point As Point) As Extent
        Return RatioAboutPoint(fractionOfOriginal, point.PointM)
    End Function

    Public Function RatioAboutPoint(ByVal fractionOfOriginal As Double, PointM As PointM) As Extent

        Dim maxX As Double = Double.NaN
        Dim minX As Double = Double.NaN

        ' The point stays at the same relative position while each side scales by the fraction.
        ' Example: X 0..10 about x 2 with fraction 0.5 gives max 2 + 8*0.5 = 6 and min 2 - 2*0.5 =
        ' 1.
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

        Dim maxZ As Double = Double.NaN
        Dim minZ As Double = Double.NaN

        If Not Double.IsNaN(_maxZ) And Not Double.IsNaN(PointM.Z) Then
            maxZ = PointM.Z + (_maxZ - PointM.Z) * fractionOfOriginal
            minZ = PointM.Z - (PointM.Z - _minZ) * fractionOfOriginal
        End If


        Dim maxM As Double = Double.NaN
        Dim minM As Double = Double.NaN

        If Not Double.IsNaN(_maxM) And Not Double.IsNaN(PointM.M) Then
            maxM = PointM.M + (_maxM - PointM.M) * fractionOfOriginal
            minM = PointM.M - (PointM.M - _minM) * fractionOfOriginal
        End If

        Return New Extent(maxX, minX, maxY, minY, maxZ, minZ, maxM, minM)

    End Function

    Public Function RatioAboutCenter(ByVal fractionOfOriginal As Double) As Extent
        Return RatioAboutPoint(fractionOfOriginal, CenterPointM)
    End Function

    Public Function ExpandToMaxDimension() As Extent
        Dim dx As Double = DeltaX
        Dim dy As Double = DeltaY
        ' Makes the box square by growing the shorter side equally both ways. Example: dx 10 and
        ' dy 4 add 3 above and below in Y. Deltas within 1e-7 count as equal and just copy the
        ' extent. The grown results drop Z and M.
        If Math.Abs(dx - dy) < 0.0000001 Then Return New Extent(Me)
        If dx > dy Then
            Dim ddy = (dx - dy) / 2
            Dim mY = MaxY + ddy
            Dim mny = MinY - ddy
            Return New Extent(MaxX, MinX, mY, mny)
        Else
            Dim ddx = (dy - dx) / 2
            Dim mx = MaxX + ddx
            Dim mnx = MinX - ddx
            Return New Extent(mx, mnx, MaxY, MinY)
        End If
    End Function

    Public Function Translate(offset As PointM) As Extent
        Return Translate(offset.X, offset.Y)
    End Function

    Public Function Translate(ByVal offsetX As Double, ByVal offsetY As Double) As Extent
        ' Shifts both bounds by the same amount, so the size is kept. Z and M are copied
        ' unchanged.
        Dim maxX As Double = Double.NaN
        Dim minX As Double = Double.NaN

        If Not Double.IsNaN(_maxX) Then
            maxX = _maxX + offsetX
            minX = _minX + offsetX
        End If

        Dim maxY As Double = Double.NaN
        Dim minY As Double = Double.NaN

        If Not Double.IsNaN(_maxY) Then
            maxY = _maxY + offsetY
            minY = _minY + offsetY
        End If

        Return New Extent(maxX, minX, maxY, minY, _maxZ, _minZ, _maxM, _minM)
    End Function

    Public Function IsotropicExtent(ByVal height As Integer, ByVal width As Integer) As Extent
        ' Reshapes the box to match a height/width pixel aspect about its centre, growing only one
        ' axis so the original area stays visible. Example: 100 high and 200 wide give ratio 0.5.
        ' A 10 by 10 extent then has extRatio 1, more than 0.5, so X widens to 10/0.5 = 20.
        Dim ratio As Double = CDbl(height) / CDbl(width)

        Dim maxX As Double
        Dim minX As Double
        Dim maxY As Double
        Dim minY As Double

        Dim dX As Double = DeltaX
        Dim dY As Double = DeltaY

        If dX <> 0 Then
            Dim extRatio As Double = dY / dX
            Dim pPointM As PointM = CenterPointM()

            If ratio < extRatio Then
                Dim fixeddX As Double = dY / ratio
                maxX = pPointM.X + (fixeddX * 0.5)
                minX = pPointM.X - (fixeddX * 0.5)
                maxY = _maxY
                minY = _minY
            Else
                maxX = _maxX
                minX = _minX
                Dim fixeddY As Double = dX * ratio
                maxY = pPointM.Y + (fixeddY * 0.5)
                minY = pPointM.Y - (fixeddY * 0.5)
            End If
        Else
            ' A zero-width extent cannot give a Y/X ratio. Its width is taken from the height
            ' alone and placed about its single X value.
            Dim fixeddX As Double = dY / ratio
            maxX = _minX + (fixeddX * 0.5)
            minX = _minX - (fixeddX * 0.5)
            maxY = _maxY
            minY = _minY
        End If

        Return New Extent(maxX, minX, maxY, minY)
    End Function

    Public Function HasNullValues() As Boolean
        ' Besides NaN, also reports the MaxValue/MinValue sentinels that the point-list
        ' constructors leave behind when no point was read.
        If Double.IsNaN(MinX) OrElse
            Double.IsNaN(MaxX) OrElse
            Double.IsNaN(MinY) OrElse
            Double.IsNaN(MaxY) OrElse
            MinX = Double.MaxValue OrElse
            MinY = Double.MaxValue OrElse
            MaxX = Double.MinValue OrElse
            MaxY = Double.MinValue _
            Then
            Return True
        End If
        Return False
    End Function

    Public Function UpperLeftPoint() As PointM
        Return New PointM(_minX, _maxY)
    End Function

    Public Function UpperRightPoint() As PointM
        Return New PointM(_maxX, _maxY)
    End Function

    Public Function LowerLeftPoint() As PointM
        Return New PointM(_minX, _minY)
    End Function

    Public Function LowerRightPoint() As PointM
        Return New PointM(_maxX, _minY)
    End Function


    Public Function UpperMidside() As PointM
        ' Y grows upward here: "upper" means _maxY, matching Top.
        Return New PointM((_minX + _maxX) * 0.5,
                          _maxY)
    End Function

    Public Function LeftMidside() As PointM
        Return New PointM(_minX,
                          (_maxY + _minY) * 0.5)
    End Function

    Public Function RightMidside() As PointM
        Return New PointM(_maxX,
                          (_maxY + _minY) * 0.5)
    End Function

    Public Function LowerMidside() As PointM
        Return New PointM((_minX + _maxX) * 0.5,
                          _minY)
    End Function


    Public Overloads Function Overlaps(feature As Feature) As Boolean
        Return MBROverlaps(feature)
    End Function

    Public Function IntersectionXY(ext As Extent) As Extent
        If Not Overlaps(ext) Then
            Return Nothing
        End If
        ' Returns Nothing when the boxes do not overlap, as MBROverlaps decides. Otherwise the max
        ' bounds take the smaller value and the min bounds the larger. A NaN bound on one side
        ' takes the other side's value.
        Return New Extent( _
            ReplaceOrMin(MaxX, ext.MaxX),
            ReplaceOrMax(MinX, ext.MinX),
            ReplaceOrMin(MaxY, ext.MaxY),
            ReplaceOrMax(MinY, ext.MinY)
            )
    End Function

    ''' <summary>
    ''' ext must not be Nothing; the shared Union handles Nothing inputs. Example: X 0..5 and 3..8
    ''' give 0..8, while NaN 0..NaN and 3..8 give 3..8.
    ''' </summary>
    Public Function UnionXY(ext As Extent) As Extent
        Return New Extent( _
            ReplaceOrMax(MaxX, ext.MaxX),
            ReplaceOrMin(MinX, ext.MinX),
            ReplaceOrMax(MaxY, ext.MaxY),
            ReplaceOrMin(MinY, ext.MinY)
            )
    End Function

    Private Shared Function ReplaceOrMin(val1 As Double, val2 As Double) As Double
        ' NaN counts as "no value", not as a number that spreads: (NaN, 4) gives 4, and only (NaN,
        ' NaN) gives NaN.
        If Double.IsNaN(val1) Then Return val2
        If Double.IsNaN(val2) Then Return val1
        Return Math.Min(val1, val2)
    End Function

    Private Shared Function ReplaceOrMax(val1 As Double, val2 As Double) As Double
        If Double.IsNaN(val1) Then Return val2
        If Double.IsNaN(val2) Then Return val1
        Return Math.Max(val1, val2)
    End Function

    Public Overloads Function Contains(pt As Point2Double) As Boolean
        Return Contains(pt.X, pt.Y)
    End Function

    Public Overloads Function Contains(ByVal x As Double, ByVal y As Double) As Boolean
        ' Edges count as inside. A NaN bound or coordinate fails every comparison, so NaN never
        ' causes a rejection.
        If x < _minX Then
            Return False
        End If
        If x > _maxX Then
            Return False
        End If
        If y < _minY Then
            Return False
        End If
        If y > _maxY Then
            Return False
        End If
        Return True
    End Function

    Public Overloads Function Contains(ByVal PointM As PointM) As Boolean
        If PointM.X < _minX Then
            Return False
        End If
        If PointM.X > _maxX Then
            Return False
        End If
        If PointM.Y < _minY Then
            Return False
        End If
        If PointM.Y > _maxY Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns true if the bounds of this extent contain the point's coordinates
    ''' </summary>
    ''' <returns> False if the point is not contained </returns>
    Public Overloads Function Contains(point As Point) As Boolean
        ' Unlike the other overloads, a Nothing point gives False instead of failing.
        If point Is Nothing Then Return False
        If point.X < _minX Then
            Return False
        End If
        If point.X > _maxX Then
            Return False
        End If
        If point.Y < _minY Then
            Return False
        End If
        If point.Y > _maxY Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns true if the containing extent entirely encloses the given extent
    ''' </summary>
    Public Overloads Function Contains(extent As Feature) As Boolean
        ' Only X and Y are compared, and a feature sharing an edge still counts as contained.
        If extent Is Nothing Then Return False
        If extent.MinX < _minX Then
            Return False
        End If
        If extent.MaxX > _maxX Then
            Return False
        End If
        If extent.MinY < _minY Then
            Return False
        End If
        If extent.MaxY > _maxY Then
            Return False
        End If
        Return True
    End Function

    Public Function ToPolygon() As Polygon
        ' Corners run upper-left, upper-right, lower-right, lower-left, which is clockwise with Y
        ' pointing up.
        Dim corners As New PointMs
        corners.Add(UpperLeftPoint)
        corners.Add(UpperRightPoint)
        corners.Add(LowerRightPoint)
        corners.Add(LowerLeftPoint)
        Return New Polygon(corners)
    End Function

    Public Overrides Function ToString() As String
        Return "Extent" & PointLabel(HasZ, HasM)
    End Function

    Public Overrides ReadOnly Property SummaryText() As String
        Get
            ' Each pair is written max first, then min, using the current culture's number format.
            Dim result As String = MaxX.ToString & "," & MinX.ToString & " "
            result &= MaxY.ToString & "," & MinY.ToString & " "

            If HasZ Then
                result &= MaxZ.ToString & "," & MinZ.ToString & " "
            End If
            If HasM Then
                result &= MaxM.ToString & "," & MinM.ToString & " "
            End If
            Return result
        End Get
    End Property

    Public Overrides Function EqualXY(feature As Feature) As Boolean
        If feature Is Nothing Then
            Return False
        End If
        ' Exact comparison of the X/Y bounds. Since NaN never equals NaN, two null extents do not
        ' compare equal.
        If _maxX = feature.MaxX _
            AndAlso _minX = feature.MinX _
            AndAlso _maxY = feature.MaxY _
            AndAlso _minY = feature.MinY _
            Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Function SpatialSelect(ByVal PointM As PointM, ByVal nearDistance As Double) As Boolean
        ' nearDistance is not used; only the bounding-box test decides.
        Return MBROverlaps(PointM)
    End Function

    Public Overrides Function SpatialSelect(ByVal extent As Extent) As Boolean
        Return Overlaps(extent)
    End Function

    Public Overrides Function LabelPoint(ByVal layer As FeatureLayer) As PointM
        Return CenterPointM()
    End Function

    Public Overrides ReadOnly Property HasZ() As Boolean
        Get
            ' Only the max is checked, so a NaN min with a set max still counts as having Z; the
            ' same holds for HasM.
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

    Public Overrides ReadOnly Property MaxMinXYDefined() As Boolean
        Get
            ' Checks only for NaN. Unlike HasNullValues, it accepts the MinValue/MaxValue
            ' sentinels.
            If Double.IsNaN(_maxX) _
            OrElse Double.IsNaN(_minX) _
            OrElse Double.IsNaN(_maxY) _
            OrElse Double.IsNaN(_minY) _
            Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property MaxDeltaXY() As Double
        Get
            Return Math.Max(DeltaX, DeltaY)
        End Get
    End Property

    Public Function GeometricMeanDeltaXY() As Double
        ' Side of the square with the same area: deltas 4 and 9 give 6.
        Return Math.Sqrt(DeltaX * DeltaY)
    End Function

    Public Function MidX() As Double
        Return 0.5 * (_minX + _maxX)
    End Function

    Public Function MidY() As Double
        Return 0.5 * (_minY + _maxY)
    End Function

    Public Overrides ReadOnly Property UsesPointSymbol() As Boolean
        Get
            Return _UsesPointSymbol
        End Get
    End Property

    Public Overrides ReadOnly Property UsesPen() As Boolean
        Get
            Return _UsesPen
        End Get
    End Property

    Public Overrides ReadOnly Property UsesBrush() As Boolean
        Get
            Return _UsesBrush
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSurfaceFill() As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return _Count
        End Get
    End Property

    Public Overrides Function PlotFeature(ByVal plot As Plot, ByVal g As System.Drawing.Graphics, ByVal symbology As Symbology, Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        ' Only the symbology's pen is used; plotOptions are ignored.
        Return PlotGraphic(plot.Raster, g, symbology.Pen)
    End Function

    Public Overrides Function PlotGraphic(ByVal raster As RasterM, ByVal g As System.Drawing.Graphics, ByVal symbology As Symbology) As Boolean
        Return PlotGraphic(raster, g, symbology.Pen)
    End Function

    Public Overloads Function PlotGraphic( _
    ByVal raster As RasterM, _
    ByVal g As System.Drawing.Graphics, _
    ByVal pen As Pen _
    ) As Boolean
        ' A box wholly inside the raster is drawn as one rectangle from its minX/maxY corner.
        ' Converting the size in cells to Integer rounds to the nearest value, with halves going
        ' to the even one: DeltaX 25 with CellSize 10 gives width 2.
        If raster.Contains(Me) Then
            Dim x As Integer = raster.Col(_minX)
            Dim y As Integer = raster.Row(_maxY)
            Dim width As Integer = DeltaX / raster.CellSize
            Dim height As Integer = DeltaY / raster.CellSize
            g.DrawRectangle(pen, x, y, width, height)
            Return True
        End If

        ' A box that only partly overlaps is drawn as four separate edges. Each edge is left to
        ' SegmentM.PlotGraphic, which works out the part that lies on the raster.
        If raster.Overlaps(Me) Then
            For n = 0 To 3
                Dim seg As SegmentM
                Select Case n
                    Case 0
                        seg.A.X = _minX
                        seg.A.Y = _minY
                        seg.B.X = _minX
                        seg.B.Y = _maxY
                    Case 1
                        seg.A.X = _minX
                        seg.A.Y = _maxY
                        seg.B.X = _maxX
                        seg.B.Y = _maxY
                    Case 2
                        seg.A.X = _maxX
                        seg.A.Y = _maxY
                        seg.B.X = _maxX
                        seg.B.Y = _minY
                    Case 3
                        seg.A.X = _maxX
                        seg.A.Y = _minY
                        seg.B.X = _minX
                        seg.B.Y = _minY
                End Select
                seg.PlotGraphic(raster, g, pen)
            Next
            Return True
        End If

        ' No overlap means nothing is drawn, and False tells the caller so.
        Return False
    End Function

    Public Overloads Overrides Function GetMutableView() As RasMapperLib.EditLayers.IEditableFeature
        ' An extent offers no editable view; callers get Nothing.
        Return Nothing
    End Function

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return New List(Of PlotOption)
    End Function

    ' Members that callers use, as Extent.Repeat.vb has them (that copy of the class stays out of the build).
    Public ReadOnly Property UpperLeft As PointM
        Get
            ' Same point as UpperLeftPoint, offered as a property; the other three corner
            ' properties mirror their methods in the same way.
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

    Public Shared Function IsValid(ByVal ext As Extent) As Boolean
        Return Not IsNullOrInfinite(ext)
    End Function

    Public Shared Function IsNullOrInfinite(ByVal ext As Extent) As Boolean
        If ext Is Nothing Then Return True
        ' Nothing counts as invalid, and so does any extent that IsFinite rejects.
        If ext.IsFinite Then Return False Else Return True
    End Function

    ''' <summary>
    ''' Unions a collection of extents in an untyped manner. Less efficient than bespoke overloads
    ''' </summary>
    ''' <param name="exts">A collection of Extent</param>
    ''' <returns>An extent resulting from unioning all valid values of exts</returns>
    Public Shared Function Combine(ByVal exts As IEnumerable(Of Extent)) As Extent
        ' Goes through the ParamArray constructor, so Nothing entries are skipped and an empty
        ' sequence gives an all-NaN extent.
        Return New Extent(exts.ToArray)
    End Function

    ''' <summary>
    ''' IsFinite rejects Infinite.
    ''' </summary>
    Public Shared ReadOnly Infinite As Extent = New Extent(Double.PositiveInfinity, Double.NegativeInfinity, Double.PositiveInfinity, Double.NegativeInfinity)

    ''' <summary>
    ''' Covers everything yet stays finite (±1e30, as Geospatial's EffectivelyInfinite), so a
    ''' raster over it has a usable cell size.
    ''' </summary>
    Public Shared ReadOnly PracticallyInfinite As Extent = New Extent(1.0E+30, -1.0E+30, 1.0E+30, -1.0E+30)
End Class
