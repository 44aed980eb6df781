' Groups polylines into one feature, mirroring Polygons: the constructor copies the input into a
' read-only list and grows the shared extent, and Length is summed once and cached with NaN as the
' not-yet-computed marker. Selection succeeds on the first member that reports True. Drawing is
' delegated to each polyline in turn, and UsesBrush and UsesSurfaceFill are False.
Option Explicit On

Imports System.Collections.Generic

<Runtime.InteropServices.ComVisible(False)> _
Public Class Polylines
    Inherits FeatureCollection(Of Polyline)

    Private _Length As Double = Double.NaN

    Public Sub New(ByVal polylines As List(Of Polyline))
        ' A fresh list is built so the caller's list can change without affecting this collection.
        Dim tempPolylines As New List(Of Polyline)
        For Each polyline As Polyline In polylines
            tempPolylines.Add(polyline)
            _extent = MaximumExtent(_extent, polyline, False)
        Next polyline
        _collection = tempPolylines.AsReadOnly
    End Sub

    Public ReadOnly Property Length() As Double
        Get
            ' Summed only on first access; an empty collection caches 0.
            If Double.IsNaN(_Length) Then
                _Length = 0
                For Each line As Polyline In _collection
                    _Length += line.Length
                Next
            End If
            Return _Length
        End Get
    End Property

    Public Overrides Function Transform(ByVal transformer As Transform) As Feature
        Dim polylines As New List(Of Polyline)
        For Each feature As Feature In _collection

            polylines.Add(feature.Transform(transformer))
        Next
        ' A new collection recomputes the extent from the transformed lines.
        Return New Polylines(polylines)
    End Function

    Public Overrides Function EqualXY(ByVal feature As Feature) As Boolean
        If TypeOf feature Is FeatureCollection(Of Polyline) Then
            Dim polylines As FeatureCollection(Of Polyline) = feature
            ' Members are compared pairwise and in order; a different count or a non-polyline
            ' collection returns False.
            If polylines.Collection.Count = _collection.Count Then
                For i As Integer = 0 To _collection.Count - 1
                    If Not _collection(i).EqualXY(polylines.Collection(i)) Then
                        Return False
                    End If
                Next
                Return True
            End If
        End If
        Return False
    End Function

    Public Overrides Function SpatialSelect(ByVal point As Point, ByVal nearDistance As Double) As Boolean
        Dim selChanged As Boolean = _selected
        _selected = False
        For Each feature As Feature In _collection
            ' Stops at the first member that returns True; later members are not called.
            If feature.SpatialSelect(point, nearDistance) Then
                _selected = True
                Exit For
            End If
        Next
        Return Not (selChanged = _selected)
    End Function

    Public Overrides Function SpatialSelect(ByVal extent As Extent) As Boolean
        Dim selChanged As Boolean = _selected
        _selected = False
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
        Return 1
    End Function

    Public Overrides Function ColumnName(ByVal index As Integer) As String
        ' Returns the same name for every index, consistent with a ColumnCount of 1.
        Return "Length"
    End Function

    Public Overrides Function ColumnType(ByVal index As Integer) As System.Type
        Return GetType(Double)
    End Function

    Public Overrides Sub ColumnSetValues()
        DataRow("Length") = Length
    End Sub


#End Region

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

    Public Overrides Function PlotFeature(ByVal plot As Plot, ByVal layer As Layer, ByVal g As System.Drawing.Graphics) As Boolean
        Dim plotted As Boolean = False
        For Each pline As Polyline In _collection
            ' There is no short circuit: every polyline is drawn, and the result is True when at
            ' least one reports that it plotted.
            If pline.PlotFeature(plot, layer, g) Then plotted = True
        Next
        Return plotted
    End Function

    Public Overrides Function PlotSelectedFeature(ByVal plot As Plot, ByVal layer As Layer, ByVal g As System.Drawing.Graphics) As Boolean
        Dim plotted As Boolean = False
        For Each pline As Polyline In _collection
            ' Same pattern, using each polyline's selected rendering.
            If pline.PlotSelectedFeature(plot, layer, g) Then plotted = True
        Next
        Return plotted
    End Function

End Class
