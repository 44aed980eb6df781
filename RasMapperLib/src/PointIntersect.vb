''' <summary>
''' Describes the intersection of a point with a polyline.
''' </summary>
''' <remarks></remarks>
<System.Diagnostics.DebuggerDisplay("({Point.X}, {Point.Y})")> _
<System.Runtime.InteropServices.ComVisible(False)> _
    Public Class PointIntersect

#Region " Class Data "

    ''' <summary>
    ''' These fields are set only in the constructor, and no property has a setter, so the segment
    ''' indexes and fractions are fixed once the object is built.
    ''' </summary>
    Private _pointM As PointM
    Private _ASegmentIndex As Integer
    Private _AFraction As Double
    Private _BSegmentIndex As Integer
    Private _BFraction As Double

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Creates a new PointIntersect object.
    ''' </summary>
    ''' <param name="x">X coordinate of intersection.</param>
    ''' <param name="y">Y coordinate of Intersection.</param>
    ''' <param name="ASegmentIndex">Segment index of A containing the intersect point.</param>
    ''' <param name="AFraction">Fraction into A of the intersect point.</param>
    ''' <param name="BSegmentIndex">Segment index of B containing the intersect point.</param>
    ''' <param name="BFraction">Fraction into B of the intersect point.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal ASegmentIndex As Integer, ByVal AFraction As Double, ByVal BSegmentIndex As Integer, ByVal BFraction As Double)
        _pointM = New PointM(x, y)
        _ASegmentIndex = ASegmentIndex
        _AFraction = AFraction
        _BSegmentIndex = BSegmentIndex
        _BFraction = BFraction
    End Sub

#End Region

#Region " Properties"

    ''' <summary>
    ''' Gets the point of intersection.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Point() As PointM
        Get
            Return _pointM
        End Get
    End Property

    ''' <summary>
    ''' Gets the intersection point as a point on A.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property APointOnPolyline() As PointOnPolyline
        Get
            ' A new PointOnPolyline is built on every read from the stored A segment and fraction.
            ' BPointOnPolyline is given the same _pointM with B's values.
            Return New PointOnPolyline(_pointM, _ASegmentIndex, _AFraction)
        End Get
    End Property

    ''' <summary>
    ''' Gets the intersection point as a point on B.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BPointOnPolyline() As PointOnPolyline
        Get
            Return New PointOnPolyline(_pointM, _BSegmentIndex, _BFraction)
        End Get
    End Property

    ''' <summary>
    ''' Gets the intersection point's segment index in A.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property ASegmentIndex() As Integer
        Get
            Return _ASegmentIndex
        End Get
    End Property

    ''' <summary>
    ''' Gets the intersection point's segment index in B.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property BSegmentIndex() As Integer
        Get
            Return _BSegmentIndex
        End Get
    End Property

    ''' <summary>
    ''' Gets the intersection point's fraction into the intersected segment in A.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property AFraction() As Double
        Get
            Return _AFraction
        End Get
    End Property

    ''' <summary>
    ''' Gets the intersection point's fraction into the intersected segment in B.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property BFraction() As Double
        Get
            Return _BFraction
        End Get
    End Property

#End Region

#Region " Shared Functions"

    ''' <summary>
    ''' Compares two PointIntersect objects based on segment orindex and fraction into segment using A as the spatial reference.
    ''' </summary>
    ''' <param name="pi1">First PointIntersect.</param>
    ''' <param name="pi2">Second PointIntersect.</param>
    ''' <returns>-1: pi1 less than pi2<para>0: pi1 and pi2 are at the same point</para><para>1: pi1 greater than pi2</para></returns>
    ''' <remarks>Intented for a comparer delegate for PointIntersect() lists.</remarks>
    Public Shared Function CompareA(ByVal pi1 As PointIntersect, ByVal pi2 As PointIntersect) As Integer
        ' Orders by A segment index first, then by fraction within the segment, so segment 2 at
        ' 0.9 comes before segment 3 at 0.1. Only an equal index and an equal fraction give 0. A
        ' NaN fraction returns 1 in both argument orders. Neither argument may be Nothing.
        If pi1.ASegmentIndex < pi2.ASegmentIndex Then
            Return -1
        ElseIf pi1.ASegmentIndex = pi2.ASegmentIndex Then
            If pi1.AFraction < pi2.AFraction Then
                Return -1
            ElseIf pi1.AFraction = pi2.AFraction Then
                Return 0
            Else
                Return 1
            End If
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Compares two PointIntersect objects based on segment orindex and fraction into segment using B as the spatial reference.
    ''' </summary>
    ''' <param name="pi1">First PointIntersect.</param>
    ''' <param name="pi2">Second PointIntersect.</param>
    ''' <returns>-1: pi1 less than pi2<para>0: pi1 and pi2 are at the same point</para><para>1: pi1 greater than pi2</para></returns>
    ''' <remarks>Intented for a comparer delegate for PointIntersect() lists.</remarks>
    Public Shared Function CompareB(ByVal pi1 As PointIntersect, ByVal pi2 As PointIntersect) As Integer
        ' Uses the same ordering as CompareA, but with B's segment index and fraction.
        If pi1.BSegmentIndex < pi2.BSegmentIndex Then
            Return -1
        ElseIf pi1.BSegmentIndex = pi2.BSegmentIndex Then
            If pi1.BFraction < pi2.BFraction Then
                Return -1
            ElseIf pi1.BFraction = pi2.BFraction Then
                Return 0
            Else
                Return 1
            End If
        Else
            Return 1
        End If
    End Function

#End Region

End Class
