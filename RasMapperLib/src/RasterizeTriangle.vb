''' <summary>
''' Rasterizes triangles onto a raster and passes the cell centers inside each triangle to an action.
''' </summary>
Public Class RasterizeTriangle

#Region "Members"

  Private _raster As RasterM

  Public ReadOnly Property Raster() As RasterM
    Get
      Return _raster
    End Get
  End Property


#End Region

#Region "Constructors"

  ''' <summary>
  ''' Every method clips to this raster's extent and reports cell indices as row * Cols + col,
  ''' with row 0 at the top.
  ''' </summary>
  Public Sub New(ByVal raster As RasterM)
    _raster = raster
  End Sub

#End Region

#Region "Public Functions"

  ''' <summary>
  ''' Calculates Z/M slopes of a triangle and passes centroid of cells into a delegate function or subroutine.
  ''' </summary>
  ''' <param name="p0">PointM</param>
  ''' <param name="p1">PointM</param>
  ''' <param name="p2">PointM</param>
  ''' <param name="fillCellAction">Index, Z, M, Cos, Sin in Scalar IO</param>
  Public Sub ComputeCellsZMandDirection(ByVal p0 As PointM, ByVal p1 As PointM, ByVal p2 As PointM, ByVal fillCellAction As Action(Of Integer, Single, Single, Single, Single))

    ' Skips a triangle whose three vertices all lie on one side of the raster extent. A triangle
    ' that only straddles a corner passes and is clipped row by row below.
    If p0.X < _raster.MinX AndAlso p1.X < _raster.MinX AndAlso p2.X < _raster.MinX Then Exit Sub
    If p0.X > _raster.MaxX AndAlso p1.X > _raster.MaxX AndAlso p2.X > _raster.MaxX Then Exit Sub
    If p0.Y < _raster.MinY AndAlso p1.Y < _raster.MinY AndAlso p2.Y < _raster.MinY Then Exit Sub
    If p0.Y > _raster.MaxY AndAlso p1.Y > _raster.MaxY AndAlso p2.Y > _raster.MaxY Then Exit Sub

    Dim plane As PlaneM

    ' The plane is built from the vertices in the caller's order, before they are sorted.
    plane.SetCoeffientsPtPtPt(p0, p1, p2)

    ' Z and M change for one column step to the right, so each row is filled by adding instead
    ' of evaluating the plane per cell.
    Dim plane_dZ_dX As Double = plane.dZ_dX * _raster.CellSize
    Dim plane_dM_dX As Double = plane.dM_dX * _raster.CellSize


    ' The row range below treats p2 as the top vertex and p0 as the bottom one, so edge p0-p2
    ' spans every scanned row.
    PointM.Sort3PointsByY(p0, p1, p2)

    ' All three vertices share one Y, so no row centre is covered and the edge slopes below
    ' would divide by zero.
    If p0.Y = p2.Y Then Exit Sub

    Dim row0 As Integer
    ' Row 0 is the top of the raster. A vertex above the raster starts at row 0. Otherwise, if
    ' p2 lies below the centre of its own row, that centre is outside the triangle and the scan
    ' starts one row lower.
    If p2.Y > _raster.MaxY Then
      row0 = 0
    Else
      row0 = _raster.Row(p2.Y)
      If p2.Y < _raster.CellCenterY(row0) Then row0 += 1
    End If

    Dim row2 As Integer

    ' Mirror of the top: the last row whose centre is not below p0. Centres exactly at p0.Y or
    ' p2.Y are kept.
    If p0.Y < _raster.MinY Then
      row2 = _raster.Rows - 1
    Else
      row2 = _raster.Row(p0.Y)
      If p0.Y > _raster.CellCenterY(row2) Then row2 -= 1
    End If

    ' The triangle falls between two neighbouring row centres and covers none.
    If row0 > row2 Then Exit Sub

    Dim centerY As Double = _raster.CellCenterY(row0)

    Dim left_dx_dy As Double = (p2.X - p0.X) / (p2.Y - p0.Y)
    ' When p1 and p2 share Y this is infinite or NaN, but then no row centre lies above p1, so
    ' right_x0 is never read.
    Dim right_dx_dy As Double = (p2.X - p1.X) / (p2.Y - p1.Y)
    ' Infinite or NaN when p0 and p1 share Y; the row loop guards against it.
    Dim middle_dx_dy As Double = (p1.X - p0.X) / (p1.Y - p0.Y)

    ' Change in each edge's X for one row step down; subtracted after every row.
    Dim left_dx As Double = left_dx_dy * _raster.CellSize
    Dim right_dx As Double = right_dx_dy * _raster.CellSize
    Dim middle_dx As Double = middle_dx_dy * _raster.CellSize

    ' X of each edge at the first row's centre Y. The middle edge is extended from p1 even above
    ' it, since it is only read at or below p1.
    Dim left_x0 As Double = p2.X + (left_dx_dy * (centerY - p2.Y))
    Dim right_x0 As Double = p2.X + (right_dx_dy * (centerY - p2.Y))
    Dim middle_x0 As Double = p1.X + (middle_dx_dy * (centerY - p1.Y))

    Dim left_Z, left_M As Double

    Dim cos, sin, l As Single
    ' Builds a unit vector (cos, sin) proportional to (F, -E) or its opposite. Dividing by
    ' whichever of E and F is larger in magnitude keeps the quotient within [-1, 1]. Example: E
    ' = 3, F = 4 gives 1 and -0.75, length 1.25, so cos = 0.8 and sin = -0.6.
    If Math.Abs(plane.F) > Math.Abs(plane.E) Then
      cos = 1.0F
      sin = CSng(-plane.E / plane.F)
      l = CSng(Math.Sqrt(1.0F + (sin * sin)))
    Else
      sin = 1
      cos = CSng(-plane.F / plane.E)
      l = CSng(Math.Sqrt(1.0F + (cos * cos)))
    End If
    cos /= l
    sin /= l

    ' Fixes the sign so that (A*cos + B*sin)*C is never negative. The same (cos, sin) is then
    ' passed for every cell of the triangle.
    If (plane.A * cos + plane.B * sin) * plane.C < 0.0 Then
      cos = -cos
      sin = -sin
    End If

    For row As Integer = row0 To row2

      Dim left_x As Double
      Dim right_x As Double


      ' Cells are stored row by row, so a cell's index is row * Cols + col.
      Dim row_Idx As Integer = row * _raster.Cols
      left_x = left_x0
      ' Above p1 the right side follows edge p1-p2, and at or below p1 it follows edge p0-p1.
      ' When p0 and p1 share Y, that lower edge is horizontal and middle_x0 becomes infinite or
      ' NaN. The NaN test then makes a row centre lying on it use p1-p2 instead.
      If centerY > p1.Y OrElse Double.IsNaN(middle_x0) Then
        right_x = right_x0
      Else
        right_x = middle_x0
      End If

      ' The long edge p0-p2 may lie on either side of the triangle.
      If left_x > right_x Then
        Utility.Math.SwapD(left_x, right_x)
      End If

      ' First column whose centre is at or right of left_x; the next lines find the last one at
      ' or left of right_x. Centres exactly on an edge are included. If none lies between, col0
      ' passes col1 and the row is empty.
      Dim col0 As Integer = _raster.Col(left_x)
      If _raster.CellCenterX(col0) < left_x Then col0 += 1

      Dim col1 As Integer = _raster.Col(right_x)

      If _raster.CellCenterX(col1) > right_x Then col1 -= 1

      ' Col can give indices outside the raster for a span crossing its edge. Spans wholly
      ' outside are skipped and the rest are clamped.
      If col1 >= 0 AndAlso col0 < _raster.Cols Then

        If col0 < 0 Then col0 = 0
        If col1 >= _raster.Cols Then col1 = _raster.Cols - 1

        ' The plane is evaluated once at the first filled centre, then stepped along the row.
        ' Values reach the action rounded to Single.
        left_x = _raster.CellCenterX(col0)
        left_Z = plane.Z(left_x, centerY)
        left_M = plane.M(left_x, centerY)

        For col As Integer = col0 To col1

          fillCellAction.Invoke(row_Idx + col, CSng(left_Z), CSng(left_M), cos, sin)
          left_Z += plane_dZ_dX
          left_M += plane_dM_dX

        Next

      End If

      ' The next row lies one cell lower, so Y and all edge X values step down together.
      centerY -= _raster.CellSize

      left_x0 -= left_dx
      right_x0 -= right_dx
      middle_x0 -= middle_dx


    Next row

  End Sub
  ''' <summary>
  ''' Calculates Z/M slopes of a triangle and passes centroid of cells into a delegate function or subroutine.
  ''' </summary>
  Public Sub ComputeCellsZM(ByVal p0 As PointM, ByVal p1 As PointM, ByVal p2 As PointM, ByVal fillCellAction As Action(Of Integer, Single, Single))

    '******************************************************************************
    '*                                                                            *
    '*   RASTERIZE TRIANGLE                                                       *
    '*                                                                            *
    '*   Algorithm derived from earlier work in C++                               *
    '*                                                                            *
    '*   Calls back to the filling code through an action and avoids             *
    '*   computing areas outside the I/O box.                                     *
    '*                                                                            *
    '******************************************************************************

    If p0.X < _raster.MinX AndAlso p1.X < _raster.MinX AndAlso p2.X < _raster.MinX Then Exit Sub
    If p0.X > _raster.MaxX AndAlso p1.X > _raster.MaxX AndAlso p2.X > _raster.MaxX Then Exit Sub
    If p0.Y < _raster.MinY AndAlso p1.Y < _raster.MinY AndAlso p2.Y < _raster.MinY Then Exit Sub
    If p0.Y > _raster.MaxY AndAlso p1.Y > _raster.MaxY AndAlso p2.Y > _raster.MaxY Then Exit Sub

    Dim plane As PlaneM

    plane.SetCoeffientsPtPtPt(p0, p1, p2)

    Dim plane_dZ_dX As Double = plane.dZ_dX * _raster.CellSize
    Dim plane_dM_dX As Double = plane.dM_dX * _raster.CellSize

    ' Same row scan as ComputeCellsZMandDirection without the direction; the rules noted there
    ' apply.
    PointM.Sort3PointsByY(p0, p1, p2)

    If p0.Y = p2.Y Then Exit Sub

    Dim row0 As Integer
    If p2.Y > _raster.MaxY Then
      row0 = 0
    Else
      row0 = _raster.Row(p2.Y)
      If p2.Y < _raster.CellCenterY(row0) Then row0 += 1
    End If

    Dim row2 As Integer
    If p0.Y < _raster.MinY Then
      row2 = _raster.Rows - 1
    Else
      row2 = _raster.Row(p0.Y)
      If p0.Y > _raster.CellCenterY(row2) Then row2 -= 1
    End If

    If row0 > row2 Then Exit Sub
    Dim centerY As Double = _raster.CellCenterY(row0)

    Dim left_dx_dy As Double = (p2.X - p0.X) / (p2.Y - p0.Y)
    Dim right_dx_dy As Double = (p2.X - p1.X) / (p2.Y - p1.Y)
    Dim middle_dx_dy As Double = (p1.X - p0.X) / (p1.Y - p0.Y)


    Dim left_dx As Double = left_dx_dy * _raster.CellSize
    Dim right_dx As Double = right_dx_dy * _raster.CellSize
    Dim middle_dx As Double = middle_dx_dy * _raster.CellSize


    Dim left_x0 As Double = p2.X + (left_dx_dy * (centerY - p2.Y))
    Dim right_x0 As Double = p2.X + (right_dx_dy * (centerY - p2.Y))
    Dim middle_x0 As Double = p1.X + (middle_dx_dy * (centerY - p1.Y))

    Dim left_Z, left_M As Double

    For row As Integer = row0 To row2

      Dim left_x As Double
      Dim right_x As Double


      Dim row_Idx As Integer = row * _raster.Cols
      left_x = left_x0
      ' A horizontal p0-p1 edge makes middle_x0 NaN, so a row centre on it uses p1-p2.
      If centerY > p1.Y OrElse Double.IsNaN(middle_x0) Then
        right_x = right_x0
      Else
        right_x = middle_x0
      End If

      If left_x > right_x Then
        Utility.Math.SwapD(left_x, right_x)
      End If


      Dim col0 As Integer = _raster.Col(left_x)
      If _raster.CellCenterX(col0) < left_x Then col0 += 1

      Dim col1 As Integer = _raster.Col(right_x)

      If _raster.CellCenterX(col1) > right_x Then col1 -= 1

      If col1 >= 0 AndAlso col0 < _raster.Cols Then

        If col0 < 0 Then col0 = 0
        If col1 >= _raster.Cols Then col1 = _raster.Cols - 1

        left_x = _raster.CellCenterX(col0)
        left_Z = plane.Z(left_x, centerY)
        left_M = plane.M(left_x, centerY)

        For col As Integer = col0 To col1

          fillCellAction.Invoke(row_Idx + col, CSng(left_Z), CSng(left_M))
          left_Z += plane_dZ_dX
          left_M += plane_dM_dX

        Next

      End If

      centerY -= _raster.CellSize

      left_x0 -= left_dx
      right_x0 -= right_dx
      middle_x0 -= middle_dx


    Next row

  End Sub
  ''' <summary>
  ''' Calculates Z slopes of a triangle and passes centroid of cells into a delegate function or subroutine.
  ''' </summary>
  Public Sub ComputeCellsZ(ByVal p0 As PointM, ByVal p1 As PointM, ByVal p2 As PointM, ByVal fillCellAction As Action(Of Integer, Single))

    '******************************************************************************
    '*                                                                            *
    '*   RASTERIZE TRIANGLE                                                       *
    '*                                                                            *
    '*   Algorithm derived from earlier work in C++                               *
    '*                                                                            *
    '*   Calls back to the filling code through an action and avoids             *
    '*   computing areas outside the I/O box.                                     *
    '*                                                                            *
    '******************************************************************************

    If p0.X < _raster.MinX AndAlso p1.X < _raster.MinX AndAlso p2.X < _raster.MinX Then Exit Sub
    If p0.X > _raster.MaxX AndAlso p1.X > _raster.MaxX AndAlso p2.X > _raster.MaxX Then Exit Sub
    If p0.Y < _raster.MinY AndAlso p1.Y < _raster.MinY AndAlso p2.Y < _raster.MinY Then Exit Sub
    If p0.Y > _raster.MaxY AndAlso p1.Y > _raster.MaxY AndAlso p2.Y > _raster.MaxY Then Exit Sub

    Dim plane As PlaneM

    plane.SetCoeffientsPtPtPt(p0, p1, p2)

    Dim plane_dZ_dX As Double = plane.dZ_dX * _raster.CellSize

    ' Same row scan as ComputeCellsZMandDirection, stepping Z only.
    PointM.Sort3PointsByY(p0, p1, p2)

    If p0.Y = p2.Y Then Exit Sub

    Dim row0 As Integer
    If p2.Y > _raster.MaxY Then
      row0 = 0
    Else
      row0 = _raster.Row(p2.Y)
      If p2.Y < _raster.CellCenterY(row0) Then row0 += 1
    End If


    Dim row2 As Integer
    If p0.Y < _raster.MinY Then
      row2 = _raster.Rows - 1
    Else
      row2 = _raster.Row(p0.Y)
      If p0.Y > _raster.CellCenterY(row2) Then row2 -= 1
    End If

    If row0 > row2 Then Exit Sub
    Dim centerY As Double = _raster.CellCenterY(row0)

    Dim left_dx_dy As Double = (p2.X - p0.X) / (p2.Y - p0.Y)
    Dim right_dx_dy As Double = (p2.X - p1.X) / (p2.Y - p1.Y)
    Dim middle_dx_dy As Double = (p1.X - p0.X) / (p1.Y - p0.Y)


    Dim left_dx As Double = left_dx_dy * _raster.CellSize
    Dim right_dx As Double = right_dx_dy * _raster.CellSize
    Dim middle_dx As Double = middle_dx_dy * _raster.CellSize


    Dim left_x0 As Double = p2.X + (left_dx_dy * (centerY - p2.Y))
    Dim right_x0 As Double = p2.X + (right_dx_dy * (centerY - p2.Y))
    Dim middle_x0 As Double = p1.X + (middle_dx_dy * (centerY - p1.Y))

    Dim left_Z As Double

    For row As Integer = row0 To row2

      Dim left_x As Double
      Dim right_x As Double


      Dim row_Idx As Integer = row * _raster.Cols
      left_x = left_x0
      If centerY > p1.Y OrElse Double.IsNaN(middle_x0) Then
        right_x = right_x0
      Else
        right_x = middle_x0
      End If

      If left_x > right_x Then
        Utility.Math.SwapD(left_x, right_x)
      End If


      Dim col0 As Integer = _raster.Col(left_x)
      If _raster.CellCenterX(col0) < left_x Then col0 += 1

      Dim col1 As Integer = _raster.Col(right_x)

      If _raster.CellCenterX(col1) > right_x Then col1 -= 1

      If col1 >= 0 AndAlso col0 < _raster.Cols Then

        If col0 < 0 Then col0 = 0
        If col1 >= _raster.Cols Then col1 = _raster.Cols - 1

        left_x = _raster.CellCenterX(col0)
        left_Z = plane.Z(left_x, centerY)

        For col As Integer = col0 To col1

          fillCellAction.Invoke(row_Idx + col, CSng(left_Z))
          left_Z += plane_dZ_dX

        Next

      End If

      centerY -= _raster.CellSize

      left_x0 -= left_dx
      right_x0 -= right_dx
      middle_x0 -= middle_dx


    Next row

  End Sub
  ''' <summary>
  ''' Triangle rasterization function that only tells if the cell center is inside the triangle polygon.
  ''' </summary>
  Public Sub ComputeCells(ByVal p0 As PointM, ByVal p1 As PointM, ByVal p2 As PointM, ByVal fillCellAction As Action(Of Integer))

    '******************************************************************************
    '*                                                                            *
    '*   RASTERIZE TRIANGLE                                                       *
    '*                                                                            *
    '*   Algorithm derived from earlier work in C++                               *
    '*                                                                            *
    '*   Calls back to the filling code through an action and avoids             *
    '*   computing areas outside the I/O box.                                     *
    '*                                                                            *
    '******************************************************************************

    If p0.X < _raster.MinX AndAlso p1.X < _raster.MinX AndAlso p2.X < _raster.MinX Then Exit Sub
    If p0.X > _raster.MaxX AndAlso p1.X > _raster.MaxX AndAlso p2.X > _raster.MaxX Then Exit Sub
    If p0.Y < _raster.MinY AndAlso p1.Y < _raster.MinY AndAlso p2.Y < _raster.MinY Then Exit Sub
    If p0.Y > _raster.MaxY AndAlso p1.Y > _raster.MaxY AndAlso p2.Y > _raster.MaxY Then Exit Sub


    ' Only indices are reported, so no plane is needed; the scan matches the other sorted-vertex
    ' methods.
    PointM.Sort3PointsByY(p0, p1, p2)

    If p0.Y = p2.Y Then Exit Sub

    Dim row0 As Integer
    If p2.Y > _raster.MaxY Then
      row0 = 0
    Else
      row0 = _raster.Row(p2.Y)
      If p2.Y < _raster.CellCenterY(row0) Then row0 += 1
    End If

    Dim row2 As Integer
    If p0.Y < _raster.MinY Then
      row2 = _raster.Rows - 1
    Else
      row2 = _raster.Row(p0.Y)
      If p0.Y > _raster.CellCenterY(row2) Then row2 -= 1
    End If


    If row0 > row2 Then Exit Sub
    Dim centerY As Double = _raster.CellCenterY(row0)

    Dim left_dx_dy As Double = (p2.X - p0.X) / (p2.Y - p0.Y)
    Dim right_dx_dy As Double = (p2.X - p1.X) / (p2.Y - p1.Y)
    Dim middle_dx_dy As Double = (p1.X - p0.X) / (p1.Y - p0.Y)


    Dim left_dx As Double = left_dx_dy * _raster.CellSize
    Dim right_dx As Double = right_dx_dy * _raster.CellSize
    Dim middle_dx As Double = middle_dx_dy * _raster.CellSize


    Dim left_x0 As Double = p2.X + (left_dx_dy * (centerY - p2.Y))
    Dim right_x0 As Double = p2.X + (right_dx_dy * (centerY - p2.Y))
    Dim middle_x0 As Double = p1.X + (middle_dx_dy * (centerY - p1.Y))


    For row As Integer = row0 To row2

      Dim left_x As Double
      Dim right_x As Double


      Dim row_Idx As Integer = row * _raster.Cols
      left_x = left_x0
      If centerY > p1.Y OrElse Double.IsNaN(middle_x0) Then
        right_x = right_x0
      Else
        right_x = middle_x0
      End If


      If left_x > right_x Then
        Utility.Math.SwapD(left_x, right_x)
      End If


      Dim col0 As Integer = _raster.Col(left_x)
      If _raster.CellCenterX(col0) < left_x Then col0 += 1

      Dim col1 As Integer = _raster.Col(right_x)

      If _raster.CellCenterX(col1) > right_x Then col1 -= 1

      If col1 >= 0 AndAlso col0 < _raster.Cols Then

        If col0 < 0 Then col0 = 0
        If col1 >= _raster.Cols Then col1 = _raster.Cols - 1

        left_x = _raster.CellCenterX(col0)



        For col As Integer = col0 To col1

          fillCellAction.Invoke(row_Idx + col)

        Next

      End If

      centerY -= _raster.CellSize

      left_x0 -= left_dx
      right_x0 -= right_dx
      middle_x0 -= middle_dx


    Next row

  End Sub
  ''' <summary>
  ''' New triangle rasterization routine that uses BarryCentric coordinates to rasterize the triangle
  ''' doesn't require sorting of the input triangle verticies.  
  ''' </summary>
  Public Sub ComputeCellsZNew(ByVal p0 As PointM, ByVal p1 As PointM, ByVal p2 As PointM, ByVal fillCellAction As Action(Of Integer, Single))

    ' Compute triangle bounding box
    If p0.Y = p1.Y AndAlso p1.Y = p2.Y Then Exit Sub
    ' All vertices on one vertical or horizontal line enclose no area.
    If p0.X = p1.X AndAlso p1.X = p2.X Then Exit Sub
    Dim minX As Double = Utility.Math.Min3(p0.X, p1.X, p2.X)
    If minX > _raster.MaxX Then Exit Sub
    Dim maxX As Double = Utility.Math.Max3(p0.X, p1.X, p2.X)
    If maxX < _raster.MinX Then Exit Sub
    Dim minY As Double = Utility.Math.Min3(p0.Y, p1.Y, p2.Y)
    If minY > _raster.MaxY Then Exit Sub
    Dim maxY As Double = Utility.Math.Max3(p0.Y, p1.Y, p2.Y)
    If maxY < _raster.MinY Then Exit Sub

    ' The box is not narrowed to cell centres; box cells whose centre lies outside are rejected
    ' by the edge test.
    Dim col0 As Integer
    If minX < _raster.MinX Then
      col0 = 0 'left boundary
    Else
      col0 = _raster.Col(minX)
    End If

    Dim row2 As Integer
    If minY < _raster.MinY Then
      row2 = _raster.Rows - 1 'bottom boundary
    Else
      row2 = _raster.Row(minY)
    End If

    Dim col1 As Integer
    If maxX > _raster.MaxX Then
      col1 = _raster.Cols - 1 'right boundary
    Else
      col1 = _raster.Col(maxX)
    End If

    Dim row0 As Integer
    If maxY > _raster.MaxY Then
      row0 = 0 'top boundary
    Else
      row0 = _raster.Row(maxY)
    End If

    ' From now on, scan through all pixels in [minX, maxX] x [minY, maxY].
    ' This triangle will never be rasterized outside this pixel range.

    ' Set up the step and the starting value for the edge functions

    ' Start at the center of the cell on (col0, row2)
    Dim start As New PointM(_raster.CellCenterX(col0), _raster.CellCenterY(row2))

    ' Compute the edge functions' values at t=0
    Dim w0 = GetBary(p1, p2, start)
    Dim w1 = GetBary(p2, p0, start)
    Dim w2 = GetBary(p0, p1, start)

    ' Compute triangle area
    Dim area As Double = w0.StartValue + w1.StartValue + w2.StartValue

    ' The step size
    Dim w0_Col As Double = w0.DeltaX * _raster.CellSize
    Dim w1_Col As Double = w1.DeltaX * _raster.CellSize
    Dim w2_Col As Double = w2.DeltaX * _raster.CellSize

    Dim w0_Row As Double = w0.DeltaY * _raster.CellSize
    Dim w1_Row As Double = w1.DeltaY * _raster.CellSize
    Dim w2_Row As Double = w2.DeltaY * _raster.CellSize

    ' Rows run from the bottom of the box upward, so each row adds DeltaY times the cell size.
    ' Vertices must be counterclockwise: only then can all three values be positive, and a
    ' clockwise triangle reports nothing. Centres exactly on an edge are never reported.
    For row As Integer = row2 To row0 Step -1

      Dim nw0 As Double = w0.StartValue
      Dim nw1 As Double = w1.StartValue
      Dim nw2 As Double = w2.StartValue

      ' Loop through X.
      For col As Integer = col0 To col1

        ' Is this point inside the triangle?
        If (nw0 > 0 AndAlso nw1 > 0 AndAlso nw2 > 0) Then
          ' Each edge value divided by their sum is the weight of the opposite vertex. That sum
          ' is twice the signed area and is the same at every point. Example: p0 (0,0), p1
          ' (10,0), p2 (0,10) at (2,3) gives 50, 20 and 30 of 100, so Z = 0.5*Z0 + 0.2*Z1 +
          ' 0.3*Z2.
          Dim zz = ((nw0 * p0.Z) + (nw1 * p1.Z) + (nw2 * p2.Z)) / area

          fillCellAction.Invoke(row * _raster.Cols + col, CSng(zz))

        End If

        ' To the next point in a row....
        nw0 += w0_Col
        nw1 += w1_Col
        nw2 += w2_Col
      Next

      ' Go to the next row
      w0.StartValue += w0_Row
      w1.StartValue += w1_Row
      w2.StartValue += w2_Row

    Next

  End Sub

#End Region

#Region "Private Functions"

  ''' <summary>
  ''' Edge function of v0-&gt;v1 at origin. A*x + B*y + C equals the cross product of (v1 - v0)
  ''' and (origin - v0), which is twice the signed area of v0, v1, origin. It is positive when
  ''' origin lies left of the edge and changes by A per unit X and B per unit Y.
  ''' </summary>
  Private Function GetBary(ByVal v0 As PointM, ByVal v1 As PointM, ByVal origin As PointM) As BaryDelta

    Dim retVal As BaryDelta
    Dim A = v0.Y - v1.Y
    Dim B = v1.X - v0.X
    Dim C = v0.X * v1.Y - v0.Y * v1.X

    retVal.DeltaX = A
    retVal.DeltaY = B
    retVal.StartValue = A * origin.X + B * origin.Y + C

    Return retVal

  End Function

  Private Structure BaryDelta
    Public StartValue As Double
    Public DeltaX As Double
    Public DeltaY As Double
  End Structure

  Private Structure BarycentricData


    ''' <summary>
    ''' Linear weight of one vertex: 1 at that vertex, with gradient (-a/c, -b/c). originW is its
    ''' value at the scan origin, given the vertex minus the origin. dw_col and dw_row are its
    ''' changes for one cell step in +X and in +Y.
    ''' </summary>
    Sub New(ByVal a As Double, ByVal b As Double, ByVal c As Double, ByVal orginDeltaX As Double, ByVal originDeltaY As Double, _
        ByVal cellSize As Double)

      Dim w As Double = -a / c 'Derivative of W with respect to x
      Dim h As Double = -b / c 'Derivative of W with respect to y
      Me.originW = 1 - (w * orginDeltaX) - (h * originDeltaY)
      Me.dw_col = w * cellSize
      Me.dw_row = h * cellSize

    End Sub


    Public originW As Double
    Public dw_col As Double
    Public dw_row As Double

  End Structure

  ''' <summary>
  ''' New triangle rasterization routine that uses BarryCentric coordinates to rasterize the triangle
  ''' doesn't require sorting of the input triangle verticies.  
  ''' </summary>
  Public Sub ComputeCellsBary(ByVal p0 As PointM, ByVal p1 As PointM, ByVal p2 As PointM, ByVal fillCellAction As Action(Of Integer, Single, Single, Single))


    ' Compute triangle bounding box
    If p0.Y = p1.Y AndAlso p1.Y = p2.Y Then Exit Sub
    If p0.X = p1.X AndAlso p1.X = p2.X Then Exit Sub
    Dim minX As Double = Utility.Math.Min3(p0.X, p1.X, p2.X)
    If minX > _raster.MaxX Then Exit Sub
    Dim maxX As Double = Utility.Math.Max3(p0.X, p1.X, p2.X)
    If maxX < _raster.MinX Then Exit Sub
    Dim minY As Double = Utility.Math.Min3(p0.Y, p1.Y, p2.Y)
    If minY > _raster.MaxY Then Exit Sub
    Dim maxY As Double = Utility.Math.Max3(p0.Y, p1.Y, p2.Y)
    If maxY < _raster.MinY Then Exit Sub

    Dim col0 As Integer
    If minX < _raster.MinX Then
      col0 = 0 'left boundary
    Else
      col0 = _raster.Col(minX)
    End If

    Dim row2 As Integer
    If minY < _raster.MinY Then
      row2 = _raster.Rows - 1 'bottom boundary
    Else
      row2 = _raster.Row(minY)
    End If

    Dim col1 As Integer
    If maxX > _raster.MaxX Then
      col1 = _raster.Cols - 1 'right boundary
    Else
      col1 = _raster.Col(maxX)
    End If

    Dim row0 As Integer
    If maxY > _raster.MaxY Then
      row0 = 0 'top boundary
    Else
      row0 = _raster.Row(maxY)
    End If

    ' From now on, scan through all pixels in [minX, maxX] x [minY, maxY].
    ' This triangle will never be rasterized outside this pixel range.

    ' Set up the step and the starting value for the edge functions

    ' Start at the center of the cell on (col0, row2)
    Dim start As New PointM(_raster.CellCenterX(col0), _raster.CellCenterY(row2))

    ' Compute the edge functions' values at t=0
    Dim w0 = GetBary(p1, p2, start)
    Dim w1 = GetBary(p2, p0, start)
    Dim w2 = GetBary(p0, p1, start)

    ' Compute triangle area
    Dim area As Double = w0.StartValue + w1.StartValue + w2.StartValue

    ' The step size
    Dim w0_Col As Double = w0.DeltaX * _raster.CellSize
    Dim w1_Col As Double = w1.DeltaX * _raster.CellSize
    Dim w2_Col As Double = w2.DeltaX * _raster.CellSize

    Dim w0_Row As Double = w0.DeltaY * _raster.CellSize
    Dim w1_Row As Double = w1.DeltaY * _raster.CellSize
    Dim w2_Row As Double = w2.DeltaY * _raster.CellSize

    ' Same scan and counterclockwise requirement as ComputeCellsZNew.
    For row As Integer = row2 To row0 Step -1

      Dim nw0 As Double = w0.StartValue
      Dim nw1 As Double = w1.StartValue
      Dim nw2 As Double = w2.StartValue

      ' Loop through X.
      For col As Integer = col0 To col1

        ' Is this point inside the triangle?
        If (nw0 > 0 AndAlso nw1 > 0 AndAlso nw2 > 0) Then

          ' Weights of p0, p1 and p2 as in ComputeCellsZNew; they sum to 1.
          fillCellAction.Invoke(row * _raster.Cols + col, CSng(nw0 / area), CSng(nw1 / area), CSng(nw2 / area))

        End If

        ' To the next point in a row....
        nw0 += w0_Col
        nw1 += w1_Col
        nw2 += w2_Col
      Next

      ' Go to the next row
      w0.StartValue += w0_Row
      w1.StartValue += w1_Row
      w2.StartValue += w2_Row

    Next

  End Sub

  ''' <summary>
  ''' Rasterizes the triangle with barycentric weights computed from the triangle's determinant
  ''' and passes the cell index and the three weights of each cell center inside the triangle.
  ''' </summary>
  Public Sub ComputeCellsBarycentric(ByVal p0 As PointM, ByVal p1 As PointM, ByVal p2 As PointM, ByVal fillCellAction As Action(Of Integer, Single, Single, Single))

    Dim maxX, minX, maxY, minY As Double

    If p0.Y = p1.Y AndAlso p1.Y = p2.Y Then Exit Sub
    If p0.X = p1.X AndAlso p1.X = p2.X Then Exit Sub

    ' Compute triangle bounding box
    Utility.Math.MaxMin3(p0.X, p1.X, p2.X, maxX, minX)
    If maxX < _raster.MinX OrElse minX > _raster.MaxX Then Exit Sub
    Utility.Math.MaxMin3(p0.Y, p1.Y, p2.Y, maxY, minY)
    If minY > _raster.MaxY OrElse maxY < _raster.MinY Then Exit Sub

    Dim col0 As Integer
    If minX < _raster.MinX Then
      col0 = 0 'left boundary
    Else
      col0 = _raster.Col(minX)
    End If

    Dim row0, col1 As Integer
    If maxX > _raster.MaxX Then
      col1 = _raster.Cols - 1 'right boundary
    Else
      col1 = _raster.Col(maxX)
    End If

    If maxY > _raster.MaxY Then
      row0 = 0 'top boundary
    Else
      row0 = _raster.Row(maxY)
    End If

    Dim row2 As Integer
    If minY < _raster.MinY Then
      row2 = _raster.Rows - 1 'bottom boundary
    Else
      row2 = _raster.Row(minY)
    End If

    ' Origin at the center of the first cell
    Dim originX As Double = _raster.CellCenterX(col0)
    Dim originY As Double = _raster.CellCenterY(row0)

    Dim dx1 As Double = p1.X - p0.X
    Dim dy1 As Double = p1.Y - p0.Y
    Dim dx2 As Double = p2.X - p0.X
    Dim dy2 As Double = p2.Y - p0.Y

    Dim u, v As Double
    Dim det As Double = dx1 * dy2 - dy1 * dx2
    ' Zero det means collinear vertices, and the weight gradients divide by it.
    If det = 0 Then Exit Sub

    ' (u, v) picks the weight: (1, 0) gives p1's, (0, 1) gives p2's, and (-1, -1) gives p0's,
    ' which is 1 minus the other two. Dividing by the signed det makes the weights independent
    ' of vertex order. Example: p0 (0,0), p1 (10,0), p2 (0,10) gives det 100 and p1's gradient
    ' (0.1, 0), so at (2,3) its weight is 1 + 0.1*(2 - 10) = 0.2.
    u = -1
    v = -1
    Dim bary0 As New BarycentricData(dy1 * v - u * dy2, -(dx1 * v - u * dx2), det, p0.X - originX, p0.Y - originY, _raster.CellSize)
    u = 1
    v = 0
    Dim bary1 As New BarycentricData(dy1 * v - u * dy2, -(dx1 * v - u * dx2), det, p1.X - originX, p1.Y - originY, _raster.CellSize)
    u = 0
    v = 1
    Dim bary2 As New BarycentricData(dy1 * v - u * dy2, -(dx1 * v - u * dx2), det, p2.X - originX, p2.Y - originY, _raster.CellSize)

    Dim rowW0 As Double = bary0.originW
    Dim rowW1 As Double = bary1.originW
    Dim rowW2 As Double = bary2.originW

    For row As Integer = row0 To row2

      Dim cw0 As Double = rowW0
      Dim cw1 As Double = rowW1
      Dim cw2 As Double = rowW2

      ' idx steps with col, so it stays row * Cols + col.
      Dim idx As Integer = row * _raster.Cols + col0

      For col As Integer = col0 To col1

        ' Is this cell center inside the triangle?
        If cw0 > -0.000000001 AndAlso cw1 > -0.000000001 AndAlso cw2 > -0.000000001 Then
          ' The test accepts weights down to -1e-9, so centres on an edge whose weights drift
          ' just below zero through repeated additions are still reported. A cell on a shared
          ' edge can then be reported for both triangles.
          fillCellAction.Invoke(idx, CSng(cw0), CSng(cw1), CSng(cw2))
        End If

        idx += 1
        cw0 += bary0.dw_col
        cw1 += bary1.dw_col
        cw2 += bary2.dw_col
      Next

      ' Go to the next row
      rowW0 -= bary0.dw_row
      rowW1 -= bary1.dw_row
      rowW2 -= bary2.dw_row

    Next

  End Sub

#End Region

  Private Sub test()

    Dim v0 As New PointM(0, 0)
    Dim v1 As New PointM(10, 0)
    Dim v2 As New PointM(0, 10)

    Dim p As New PointM(0, 0)

    Dim w0 = GetBary(v1, v2, p)
    Dim w1 = GetBary(v2, v0, p)
    Dim w2 = GetBary(v0, v1, p)

    For row As Integer = 0 To 10

      Dim hh0 As Double = w0.StartValue
      Dim hh1 As Double = w1.StartValue
      Dim hh2 As Double = w2.StartValue

      'Go to the next pixel
      For col As Integer = 0 To 10

        If hh0 >= 0 AndAlso hh1 >= 0 Then
          'Plot the pixel
        End If

        hh0 += w0.DeltaX
        hh1 += w1.DeltaX
        hh2 += w2.DeltaX

      Next
      'Go to the next row
      w0.StartValue += w0.DeltaY
      w1.StartValue += w1.DeltaY
      w2.StartValue += w2.DeltaY

    Next

  End Sub

End Class
