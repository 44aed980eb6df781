''' <summary>
''' Scan-converts one triangle onto the raster and passes each cell whose center lies inside it to
''' the callback, with Z and M taken from the plane through the vertices. Triangles wholly off the
''' raster are rejected, then the vertices are sorted by Y and rows are walked from the top vertex
''' down. Each row's span is clipped to valid columns, and Z and M are stepped cell by cell.
''' </summary>
Public Class RasterizeTriangles

#Region "Members"

  Private _raster As RasterM

#End Region

#Region "Constructors"

  Public Sub New(ByVal raster As RasterM)
    _raster = raster
  End Sub

#End Region

#Region "Public Functions"

  ''' <summary>
  ''' Calculates Z/M slopes of a triangle and passes cell centers into the action.
  ''' </summary>
  Public Sub ComputeCells(ByVal p0 As PointM, ByVal p1 As PointM, ByVal p2 As PointM, ByVal fillCellAction As Action(Of Integer, Single, Single))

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

    ' These are the changes in Z and M for a one-cell step right, so the inner loop adds instead
    ' of re-evaluating the plane.
    Dim plane_dZ_dX As Double = plane.dZ_dX * _raster.CellSize
    Dim plane_dM_dX As Double = plane.dM_dX * _raster.CellSize

    PointM.Sort3PointsByY(p0, p1, p2)

    ' After the sort p0 has the lowest Y and p2 the highest. Equal values mean zero height, which
    ' would divide by zero below.
    If p0.Y = p2.Y Then Exit Sub

    Dim row0 As Integer
    If p2.Y > _raster.MaxY Then
      row0 = 0
    Else
      row0 = _raster.Row(p2.Y)
      ' A top vertex below its row's center leaves that center outside, so scanning starts a row
      ' lower; row2 mirrors this at the bottom.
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
      ' Above p1 the span ends on edge p1–p2, otherwise on p0–p1. When p0 and p1 share a Y, that
      ' slope is infinite and the crossing can be NaN, so p1–p2 is used.
      If centerY > p1.Y OrElse Double.IsNaN(middle_x0) Then
        right_x = right_x0
      Else
        right_x = middle_x0
      End If

      ' Which edge lies left depends on winding.
      If left_x > right_x Then
        Utility.Math.SwapD(left_x, right_x)
      End If

      Dim col0 As Integer = _raster.Col(left_x)
      ' Only centers inside count: for left_x 2.7 in a cell centered at 2.5, the span starts one
      ' cell right.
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

      ' Rows run downward, so the center line and every edge crossing drop one cell height.
      centerY -= _raster.CellSize

      left_x0 -= left_dx
      right_x0 -= right_dx
      middle_x0 -= middle_dx


    Next row

  End Sub

#End Region

End Class
