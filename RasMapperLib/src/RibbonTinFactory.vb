''' <summary>
''' Create new Tin from stream line ribbons.
''' </summary>
Public Class RibbonTINFactory
    Inherits TINFactory

    Private Sub New(NearPointTolerance As Double)
        MyBase.New(NearPointTolerance)
    End Sub

    ''' <summary>
    ''' Each call builds its own factory, so the points and triangles it gathers are not shared
    ''' between calls; fewer than two ribbons yields Nothing.
    ''' </summary>
    Public Overloads Shared Function CreateTIN(NearPointTolerance As Double, ribbons As List(Of IPoints)) As DevelopmentTin
        Dim TF As New RibbonTINFactory(NearPointTolerance)
        Return TF.CreateTIN(ribbons)
    End Function

    Private Overloads Function CreateTIN(ribbons As List(Of IPoints)) As DevelopmentTin
        ' Validate input
        If ribbons Is Nothing OrElse ribbons.Count < 2 Then
            Return Nothing
        End If
        ' load the first ribbon part to the points collection.
        Dim RibbonStartIndex As New List(Of Integer)
        Dim RibbonPts As New List(Of Integer)

        ' All ribbons go into one shared point list; RibbonStartIndex keeps each ribbon's first
        ' index and RibbonPts how many of its points were kept, which the triangulation loop uses
        ' to index that list.
        For Each Ribbon As PointMs In ribbons
            RibbonStartIndex.Add(_points.Count)
            Dim pCount As Integer = 0
            ' skip points that are closer to the previous point than the tolerance
            For p = 0 To Ribbon.Count - 1
                If p = 0 Then
                    _points.Add(Ribbon(p))
                    pCount += 1
                Else
                    ' For p > 0 the last stored point is this ribbon's previous kept point, so
                    ' near-duplicates within a ribbon are dropped.
                    If Not _points.Last.CloseTo(Ribbon(p), _tolerance) Then
                        _points.Add(Ribbon(p))
                        pCount += 1
                    End If
                End If
            Next
            RibbonPts.Add(pCount)
        Next

        'load the left triangles...
        For i = 0 To ribbons.Count - 2
            Dim lRibbon As PointMs = ribbons(i)
            Dim rRibbon As PointMs = ribbons(i + 1)
            Dim lRibbonPtCnt As Integer = RibbonPts(i)
            Dim rRibbonPtCnt As Integer = RibbonPts(i + 1)
            Dim l As Integer = RibbonStartIndex(i)
            Dim l0 As Integer = l
            Dim r As Integer = RibbonStartIndex(i + 1)
            Dim r0 As Integer = r

            ' Zips two neighbouring ribbons: each pass adds one triangle and advances one side by
            ' a point until both sit on their last kept point. Example: 3 and 2 kept points take 2
            ' + 1 advances, giving 3 triangles.
            Do Until l - l0 = lRibbonPtCnt - 1 AndAlso r - r0 = rRibbonPtCnt - 1
                Dim ln As Integer = l + 1
                Dim rn As Integer = r + 1
                ' A side already at its last point cannot advance, so the other side must.
                If ln - l0 >= lRibbonPtCnt Then
                    AddTriangle(l, r, rn, -1, -1, -1)
                    r = r + 1
                ElseIf rn - r0 >= rRibbonPtCnt Then
                    AddTriangle(l, r, ln, -1, -1, -1)
                    l = l + 1
                Else
                    ' dl is the new edge if r advances, dr if l advances; the shorter edge is
                    ' used, and a tie advances r.
                    Dim dl As Double = _points(l).DistanceTo(_points(rn))
                    Dim dr As Double = _points(r).DistanceTo(_points(ln))
                    If dl > dr Then
                        AddTriangle(l, r, ln, -1, -1, -1)
                        l = l + 1
                    Else
                        AddTriangle(l, r, rn, -1, -1, -1)
                        r = r + 1
                    End If
                End If
            Loop
        Next

        'build the new Dev Tin.
        Return New DevelopmentTin(_triangles, _points)
    End Function
End Class
