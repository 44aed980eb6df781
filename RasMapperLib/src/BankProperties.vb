''' <summary>
''' Stores the station, fraction and point on the polyline for each bank. The first constructor
''' places the centerline station at the banks' midpoint, so stations 100 and 300 give 200; the
''' second constructor takes the centerline station directly. Empty builds an all-zero instance.
''' ProcessProfileIntoMValues remaps each profile X while keeping Y. X = 0 becomes -2, X equal to
''' the left bank station becomes -1, and any other X becomes X / LeftBankStation - 2. For example,
''' with a left bank at 100, X = 50 gives -1.5, so the span from 0 to the left bank maps onto -2 to
''' -1.
''' </summary>
Public Class BankProperties
    Public ReadOnly LeftBankStation As Single
    Public ReadOnly LeftBankFraction As Single
    Public ReadOnly LeftBankPoint As PointOnPolyline

    Public ReadOnly RightBankStation As Single
    Public ReadOnly RightBankFraction As Single
    Public ReadOnly RightBankPoint As PointOnPolyline

    Public CenterlineStation As Single

    Public Sub New(ByVal LBStation As Single, ByVal LBFraction As Single, ByVal LBPoint As PointOnPolyline, ByVal RBStation As Single, ByVal RBFraction As Single, ByVal RBPoint As PointOnPolyline)

        Me.LeftBankStation = LBStation
        Me.LeftBankFraction = LBFraction
        Me.LeftBankPoint = LBPoint

        Me.RightBankStation = RBStation
        Me.RightBankFraction = RBFraction
        Me.RightBankPoint = RBPoint

        CenterlineStation = (RBStation + LBStation) / 2.0F

    End Sub

    Public Sub New(ByVal LBStation As Single, ByVal LBFraction As Single, ByVal LBPoint As PointOnPolyline, ByVal RBStation As Single, ByVal RBFraction As Single, ByVal RBPoint As PointOnPolyline, ByVal centerStation As Single)

        Me.LeftBankStation = LBStation
        Me.LeftBankFraction = LBFraction
        Me.LeftBankPoint = LBPoint

        Me.RightBankStation = RBStation
        Me.RightBankFraction = RBFraction
        Me.RightBankPoint = RBPoint

        CenterlineStation = centerStation

    End Sub

    Public Shared Function Empty() As BankProperties
        Return New BankProperties(0, 0, New PointOnPolyline(New PointM(), 0, 0), 0, 0, New PointOnPolyline(New PointM(), 0, 0))
    End Function

    Public Function ProcessProfileIntoMValues(p2d As Point2DCollection) As Point2DCollection

        Dim np2d As New Point2DCollection(p2d.Count)

        For i = 0 To p2d.Count - 1
            Dim pt = p2d(i)
            If pt.X = 0 Then
                np2d.Add(New Point2D(-2, pt.Y))
                Continue For
            End If

            If pt.X = LeftBankStation Then
                np2d.Add(New Point2D(-1, pt.Y))
            Else
                Dim xVal = (1 - (LeftBankStation - pt.X) / LeftBankStation)
                np2d.Add(New Point2D(xVal - 2, pt.Y))
            End If
        Next

        Return np2d

    End Function

End Class
