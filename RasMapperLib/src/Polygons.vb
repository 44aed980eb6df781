' Groups polygons into one feature that is selected, measured and drawn as a unit. The constructor
' copies the input into a read-only list and grows the shared extent over every member. Length and
' Area are summed on first use and cached, with NaN marking a value not yet computed; this holds
' because the list cannot change afterwards. Point selection counts how many members contain the
' point, and PlotPolygons gathers the visible members, clipped where they cross the view edge,
' into one GraphicsPath that is filled and outlined in a single pass.
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices

<ComVisibleAttribute(False)> _
Public Class Polygons
    Inherits FeatureCollection(Of Polygon)

    Private _Length As Double = Double.NaN
    Private _Area As Double = Double.NaN

    Public Sub New(ByVal polygons As List(Of Polygon))
        ' Copying into a new list keeps later changes to the caller's list from reaching this
        ' collection; an empty input gives an empty collection and leaves _extent as it was.
        Dim tempPolys As New List(Of Polygon)
        For Each polygon As Polyline In polygons
            tempPolys.Add(polygon)
            _extent = MaximumExtent(_extent, polygon, False)
        Next polygon
        _collection = tempPolys.AsReadOnly
    End Sub

    Public ReadOnly Property Length() As Double
        Get
            ' NaN marks a value not yet summed; an empty collection caches 0.
            If Double.IsNaN(_Length) Then
                _Length = 0
                For Each polygon As Polyline In _collection
                    _Length += polygon.Length
                Next
            End If
            Return _Length
        End Get
    End Property

    Public ReadOnly Property Area() As Double
        Get
            If Double.IsNaN(_Area) Then
                _Area = 0
                For Each polygon As Polygon In _collection
                    _Area += polygon.Area
                Next
            End If
            Return _Area
        End Get
    End Property

    Public Overrides Function Transform(ByVal transformer As Transform) As Feature
        Dim polygons As New List(Of Polygon)
        For Each feature As Feature In _collection

            polygons.Add(feature.Transform(transformer))
        Next
        ' Building a new Polygons recomputes the extent from the transformed members.
        Return New Polygons(polygons)
    End Function
    Public Overrides Function EqualXY(ByVal feature As Feature) As Boolean
        If TypeOf feature Is FeatureCollection(Of Polygon) Then
            Dim polygons As FeatureCollection(Of Polygon) = feature
            ' Members are compared pairwise in order, so the same polygons listed in a different
            ' order compare unequal.
            If polygons.Collection.Count = _collection.Count Then
                For i As Integer = 0 To _collection.Count - 1
                    If Not _collection(i).EqualXY(polygons.Collection(i)) Then
                        Return False
                    End If
                Next
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Public Overrides Function SpatialSelect(ByVal point As Point, ByVal nearDistance As Double) As Boolean
        Dim selChanged As Boolean = _selected
        _selected = False
        'Basically the polygon with the point is selected
        'However, there may be donut holes in the polygon
        'which create possibility of multiple polygons for one point
        'Therefore, if the point is selected in an odd number of polygons
        'then the features are assumed to contain the point
        Dim countSelected As Integer = 0
        For Each feature As Feature In _collection
            ' Every member is tested with no early exit, so each member's own Selected flag is
            ' brought up to date. E.g. a point inside an outer ring and inside its hole counts 2
            ' and leaves the collection unselected, while a point inside the ring only counts 1.
            feature.SpatialSelect(point, nearDistance)
            If feature.Selected Then countSelected += 1
        Next
        _selected = countSelected Mod 2 > 0
        Return Not (selChanged = _selected)
    End Function

    Public Overrides Function SpatialSelect(ByVal extent As Extent) As Boolean
        Dim selChanged As Boolean = _selected
        _selected = False
        ' Stops at the first member whose SpatialSelect returns True, so members after it are not
        ' called.
        For Each feature As Feature In _collection
            If feature.SpatialSelect(extent) Then
                _selected = True
                Exit For
            End If
        Next
        Return Not (selChanged = _selected)
    End Function

#Region "DataTable Methods"
    Public Overrides Function ColumnCount() As Integer
        Return 2
    End Function

    Public Overrides Function ColumnName(ByVal index As Integer) As String
        ' Index 0 is Length and any other index gives Area, matching a ColumnCount of 2.
        If index = 0 Then Return "Length"
        Return "Area"
    End Function

    Public Overrides Function ColumnType(ByVal index As Integer) As System.Type
        Return GetType(Double)
    End Function

    Public Overrides Sub ColumnSetValues()
        DataRow("Length") = Length
        DataRow("Area") = Area
    End Sub
#End Region

#Region "Feature Plot"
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
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSurfaceFill() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function PlotFeature(ByVal plot As Plot, ByVal layer As Layer, ByVal g As System.Drawing.Graphics) As Boolean
        Return PlotPolygons(plot, layer, g, False)
    End Function

    Public Overrides Function PlotSelectedFeature(ByVal plot As Plot, ByVal layer As Layer, ByVal g As System.Drawing.Graphics) As Boolean
        Return PlotPolygons(plot, layer, g, True)
    End Function

    Public Function PlotPolygons(ByVal plot As Plot, ByVal layer As Layer, ByVal g As System.Drawing.Graphics, ByVal plotAsSelected As Boolean) As Boolean
        'Create path of the polygons
        Using gpath As New System.Drawing.Drawing2D.GraphicsPath()
        For Each polygon As Polygon In Me._collection
            ' Members wholly inside the view are converted directly, those crossing its edge are
            ' clipped first, and those outside it are skipped.
            If plot.ExtentUsed.Contains(polygon) Then
                Dim pxPoints() As System.Drawing.Point = plot.CreatePixelPoints(polygon, True)
                ' A single point cannot form a figure, so at least two pixel points are needed
                ' before a figure is added and closed.
                If pxPoints.Count > 1 Then
                    gpath.AddLines(pxPoints)
                    gpath.CloseFigure()
                End If
            ElseIf plot.ExtentUsed.Overlaps(polygon) Then
                'Some clipping to do before we plot it
                Dim xArray() As Double = New Double(0) {}
                Dim yArray() As Double = New Double(0) {}
                Dim partCount As Integer
                ' The arrays start with one element each and partCount starts at 0; after a
                ' successful ClipPolygon they are handed to CreatePixelPoints as the clipped
                ' outline.
                If polygon.ClipPolygon(plot.ExtentUsed, partCount, xArray, yArray) Then
                    Dim pxPoints() As System.Drawing.Point = plot.CreatePixelPoints(partCount, xArray, yArray, True)
                    If pxPoints.Count > 1 Then
                        gpath.AddLines(pxPoints)
                        gpath.CloseFigure()
                    End If
                End If
            End If
        Next
        ' When nothing is in view, the method returns False without drawing or choosing a pen.
        If gpath.PointCount = 0 Then Return False
        Dim polygonPen As System.Drawing.Pen
        Dim polygonBrush As System.Drawing.Brush
        If plotAsSelected Then
            polygonPen = plot.SelectedPen
            polygonBrush = plot.SelectedBrush
        Else
            polygonPen = layer.Pen
            polygonBrush = layer.Brush
        End If
        ' All figures share one path, and a GraphicsPath fills with the alternate rule by default,
        ' so a hole figure nested inside a ring stays unfilled. Filling first keeps the outline on
        ' top.
        g.FillPath(polygonBrush, gpath)
        g.DrawPath(polygonPen, gpath)
        Return True
        End Using
    End Function

#End Region

End Class
