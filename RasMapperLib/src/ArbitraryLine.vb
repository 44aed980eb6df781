''' <summary>
''' Wraps either a SegmentM or a Polyline behind one shape so callers can read start, end and
''' leading vertices without checking which one they hold. The constructor accepts only these two
''' payload types, and every member dispatches on the payload's runtime type. Equality looks only at
''' endpoint XY.
''' </summary>
Public Class ArbitraryLine
    Public Payload As Object
    Public Sub New(payLoad As Object)
        ' Any other type, Nothing included, throws here, so every member below needs to handle
        ' only these two cases.
        If TypeOf (payLoad) Is SegmentM OrElse TypeOf (payLoad) Is Polyline Then
            Me.Payload = payLoad
        Else
            Throw New NotImplementedException("Only works for segmentM and polyline")
        End If
    End Sub
    Public ReadOnly Property A As PointM
        Get
            If TypeOf (Payload) Is Polyline Then
                Return CType(Payload, Polyline).FirstPointM
            ElseIf TypeOf (Payload) Is SegmentM Then
                Return CType(Payload, SegmentM).A
            End If
            Throw New NotImplementedException()
        End Get
    End Property
    ''' <summary>
    ''' For a polyline this is every vertex but the last; for example, vertices P0, P1, P2, P3 give
    ''' P0, P1, P2. For a segment it is just A.
    ''' </summary>
    Public ReadOnly Property AOrAllButLastPoint As List(Of PointM)
        Get
            If TypeOf (Payload) Is Polyline Then
                Dim pms = CType(Payload, Polyline).CopyPoints
                ' A one-vertex polyline leaves an empty list.
                pms.RemoveAt(CType(Payload, Polyline).PointMCount - 1)
                Return pms
            ElseIf TypeOf (Payload) Is SegmentM Then
                Dim retVal = New List(Of PointM)
                retVal.Add(CType(Payload, SegmentM).A)
                Return retVal
            End If
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property B As PointM
        Get
            If TypeOf (Payload) Is Polyline Then
                Return CType(Payload, Polyline).LastPointM
            ElseIf TypeOf (Payload) Is SegmentM Then
                Return CType(Payload, SegmentM).B
            End If
            Throw New NotImplementedException()
        End Get
    End Property


    ''' <summary>
    ''' Equal when start and end match in XY, whatever the payload types or interior vertices are,
    ''' so a segment and a polyline with the same ends compare equal.
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
        Dim typedO As ArbitraryLine = TryCast(other, ArbitraryLine)
        If typedO Is Nothing Then
            Return False
        End If
        If Not Me.A.EqualXY(typedO.A) Then
            Return False
        End If
        Return Me.B.EqualXY(typedO.B)
    End Function

    ''' <summary>
    ''' The result wraps the reversed payload, so A and B swap.
    ''' </summary>
    Public Function Reverse() As ArbitraryLine
        If TypeOf (Payload) Is Polyline Then
            Return New ArbitraryLine(CType(Payload, Polyline).Reverse)
        ElseIf TypeOf (Payload) Is SegmentM Then
            Return New ArbitraryLine(CType(Payload, SegmentM).Reverse)
        End If
        Throw New NotImplementedException()
    End Function
End Class
