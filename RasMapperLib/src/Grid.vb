' Wraps a SourceGrid raster as a map feature: bounds, statistics and cell reads are forwarded to
' the source, while this class draws the cells, tracks one selected cell and supplies
' attribute-table columns. The source file is opened read-only and closed around each block of
' reads, so outside callers follow the same OpenFile, ReadRow, CloseFile order. PlotFeature
' converts each visible cell edge to pixels once and colours the cells from the layer's
' SurfaceFill. SpatialSelect picks a cell from a map point and caches its value, which
' PlotSelectedFeature then labels.
Option Explicit On

Imports System.Drawing
Imports System.Data

Public Class Grid
	Inherits Feature

	Private _source As SourceGrid
	Private _extent As Extent
	''' <summary>
	''' Selected cell row and column; -1 in both means no cell is selected, and PlotSelectedFeature
	''' checks this before drawing a cell box.
	''' </summary>
	Private _rowSel As Integer = -1
	Private _colSel As Integer = -1
	''' <summary>
	''' Value of the selected cell, read in SpatialSelect and refreshed by PlotFeature whenever it
	''' redraws the selected row.
	''' </summary>
	Private _valueSel As Single

	''' <summary>
	''' These names are both the ColumnName results and the DataRow keys in ColumnSetValues, so the
	''' two must stay in step.
	''' </summary>
	Public Const sMaxValue As String = "Max Value"
	Public Const sMinValue As String = "Min Value"
	Public Const sMeanValue As String = "Mean Value"
	Public Const sStdDevValue As String = "Std Deviation"
	Public Const sCellSize As String = "Cell Size"

	Public Sub New(ByVal source As SourceGrid)
		_source = source
		' The extent is taken once here and backs the MaxX..MinZ properties, EqualXY and the
		' outlines drawn in PlotFeature and PlotSelectedFeature.
		_extent = source.Extent
	End Sub

	Public Sub Copy(ByVal newfilename As String)
		_source.Copy(newfilename)
	End Sub

	Public Function ContourBand(ByVal layer As Layer, ByVal rangeHi As Double, ByVal rangelo As Double) As Integer
		' Opens the file only for the length of the contouring call and returns the count the
		' source reports.
		Me._source.OpenFileReadOnly()
		Dim contourCount As Integer = Me._source.ContourBand(layer, rangeHi, rangelo)
		Me._source.CloseFile()
		Return contourCount
	End Function

	Public Function Filename() As String
		Return _source.Filename
	End Function

#Region "Grid Dimensions and Row Access"

	Public ReadOnly Property Rows() As Integer
		Get
			Return _source.Rows
		End Get
	End Property

	Public ReadOnly Property Cols() As Integer
		Get
			Return _source.Cols
		End Get
	End Property

	''' <summary>
	''' Default property, so grid(row) gives the source's count for that row.
	''' </summary>
	Default Public ReadOnly Property RowCount(ByVal row As Integer) As Integer
		Get
			Return _source.RowCount(row)
		End Get
	End Property

	Public ReadOnly Property StartCol(ByVal row As Integer) As Integer
		Get
			Return _source.StartCol(row)
		End Get
	End Property

	Public ReadOnly Property EndCol(ByVal row As Integer) As Integer
		Get
			Return _source.EndCol(row)
		End Get
	End Property

#End Region

#Region "Grid Data Access"
	Public ReadOnly Property CellSize() As Double
		Get
			Return _source.CellSize
		End Get
	End Property

	Public ReadOnly Property NoDataValue() As Single
		Get
			Return _source.NoDataValue
		End Get
	End Property

	Public ReadOnly Property DataCount() As Integer
		Get
			Return _source.DataCount
		End Get
	End Property

	Public Sub OpenFile()
		_source.OpenFileReadOnly()
	End Sub

	Public Sub ReadRow(ByVal row As Integer, ByVal Values() As Single)
		' Passes -1 for both column bounds, whereas PlotFeature and SpatialSelect pass an explicit
		' column range; the file must already be open through OpenFile.
		_source.ReadRow(row, Values, -1, -1)
	End Sub

	Public Sub CloseFile()
		_source.CloseFile()
	End Sub
#End Region

#Region "Feature Members"
	Public Overrides ReadOnly Property UsesPointSymbol() As Boolean
		Get
			Return False
		End Get
	End Property
	Public Overrides ReadOnly Property UsesPen() As Boolean
		Get
			Return False
		End Get
	End Property
	Public Overrides ReadOnly Property UsesBrush() As Boolean
		Get
			Return False
		End Get
	End Property
	Public Overrides ReadOnly Property UsesSurfaceFill() As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides Function PlotFeature(ByVal plot As Plot, ByVal layer As Layer, ByVal g As System.Drawing.Graphics) As Boolean
		If plot.ExtentUsed.Overlaps(Me) Then
			'If the cells are too small to see, outline the grid extent instead
			Dim cellScale As Double = _source.CellSize * plot.GetPixelScaleX
			If cellScale <= 0.1 Then
				Dim color As Color = ChangeAlpha(32, Color.Black)
				Dim pen As New Pen(color)
				Extent.PlotFeatureWithThisPen(plot, pen, g)
			Else
				' Drawing is limited to the row and column range that RowColExtents returns for
				' the visible extent.
				Dim range As SourceGrid.Range = _source.RowColExtents(plot.ExtentUsed, True)
				'Plot gridded values
				Dim row, col As Integer
				Dim cellPixelHeight, cellPixelWidth As Integer
				Dim map2pxPoint As Integer()
				Dim map2pxPoints As Integer()
				Dim minxPoint As Integer
				Dim maxxPoint As Integer
				Dim C As Integer
				Dim sf As SurfaceFill
				Dim cellValue As Single

				Dim R As Integer
				' An upper bound of Cols gives Cols + 1 slots: one per column's left edge plus the
				' right edge after the last column, so the endCol + 1 entry below fits. Each
				' cell's pixel width is the difference between neighbouring entries.
				ReDim map2pxPoint(_source.Cols)
				For C = range.startCol To range.endCol
					map2pxPoint(C) = plot.GetPixelPointX(_source.CellMinX(C))
				Next C
				map2pxPoint(range.endCol + 1) = plot.GetPixelPointX(_source.CellMinX(range.endCol + 1))


				' Rows use the same scheme: each entry is the pixel y of a row's CellMaxY edge,
				' and row heights are differences between neighbours.
				ReDim map2pxPoints(_source.Rows)
				For R = range.startRow To range.endRow
					map2pxPoints(R) = plot.GetPixelPointY(_source.CellMaxY(R))
				Next R
				map2pxPoints(range.endRow + 1) = plot.GetPixelPointY(_source.CellMaxY(range.endRow + 1))

				'Keep the ranges within the bitmap boundaries
				If map2pxPoint(range.startCol) < 0 Then map2pxPoint(range.startCol) = 0
				' Only the outermost edges are clamped to the bitmap, so a border cell that is
				' partly off screen is drawn over its visible part only, while interior edges keep
				' their true positions.
				If map2pxPoint(range.endCol + 1) > plot.FeaturesBitmap.Width Then map2pxPoint(range.endCol + 1) = plot.FeaturesBitmap.Width
				If map2pxPoints(range.startRow) < 0 Then map2pxPoints(range.startRow) = 0
				If map2pxPoints(range.endRow + 1) > plot.FeaturesBitmap.Height Then map2pxPoints(range.endRow + 1) = plot.FeaturesBitmap.Height

				' One brush is reused for every cell and its colour is changed per cell, rather
				' than creating a brush each time.
				Dim MBrush As New SolidBrush(Color.Transparent)
				Dim FBitmap As Bitmap = layer.Bitmap

				' Any exception in the reading or drawing below ends the cell loop without being
				' reported, and the grid-line pass still runs.
				Try
					sf = layer.SurfaceFill
					_source.OpenFileReadOnly()

					For row = range.startRow To range.endRow
						cellPixelHeight = map2pxPoints(row + 1) - map2pxPoints(row)
						' Rows whose edges land on the same pixel row are skipped without being
						' read from the file.
						If cellPixelHeight > 0 Then
							_source.ReadRow(row, _source.rowValue, range.startCol, range.endCol)
							' The loop bounds are the overlap of the visible column range and the
							' row's own StartCol..EndCol span; e.g. visible 10..50 with data in
							' 20..40 draws 20..40, and a row whose data lies wholly outside the
							' view draws nothing.
							maxxPoint = range.startCol
							If _source.StartCol(row) > maxxPoint Then maxxPoint = _source.StartCol(row)
							minxPoint = range.endCol
							If _source.EndCol(row) < minxPoint Then minxPoint = _source.EndCol(row)
							For col = maxxPoint To minxPoint
								cellValue = _source.rowValue(col)
								' Cells holding NoDataValue are left unpainted, so whatever lies
								' beneath shows through.
								If cellValue <> _source.NoDataValue Then
									cellPixelWidth = map2pxPoint(col + 1) - map2pxPoint(col)
									If cellPixelWidth <> 0 Then
										' A cell that covers exactly one pixel is written straight
										' into the layer bitmap with SetPixel; larger cells are
										' filled through the Graphics object.
										If cellPixelWidth = 1 AndAlso cellPixelHeight = 1 Then
											FBitmap.SetPixel(map2pxPoint(col), map2pxPoints(row), sf.GetColor(cellValue))
										Else
											MBrush.Color = sf.GetColor(cellValue)
											g.FillRectangle(MBrush, map2pxPoint(col), map2pxPoints(row), cellPixelWidth, cellPixelHeight)
										End If
									End If
								End If
							Next col
							' Keeps the label shown by PlotSelectedFeature in step with the value
							' just read for the selected row.
							If row = _rowSel Then _valueSel = _source.rowValue(_colSel)
						End If
					Next row
					_source.CloseFile()
				Catch
				End Try

				If layer.GridLines = True Then
					'Draw the cell borders - very expensive for large grids
					For col = range.startCol To range.endCol + 1
						g.DrawLine(System.Drawing.Pens.Black, map2pxPoint(col), map2pxPoints(range.startRow), map2pxPoint(col), map2pxPoints(range.endRow))
					Next col
					For row = range.startRow To range.endRow + 1
						g.DrawLine(System.Drawing.Pens.Black, map2pxPoint(range.startCol), map2pxPoints(row), map2pxPoint(range.endCol), map2pxPoints(row))
					Next row
				End If

			End If
		End If

	End Function
	Public Overrides Function PlotSelectedFeature(ByVal plot As Plot, ByVal layer As Layer, ByVal g As Graphics) As Boolean
		If plot.ExtentUsed.Overlaps(Me) Then
			Extent.PlotSelectedFeature(plot, layer, g)
			' Nothing beyond the extent outline is drawn until SpatialSelect has picked a cell.
			If _rowSel > -1 And _colSel > -1 Then

				Dim startx As Integer = plot.GetPixelPointX(_source.CellMinX(_colSel))
				Dim endy As Integer = plot.GetPixelPointY(_source.CellMaxY(_rowSel))
				Dim endx As Integer = plot.GetPixelPointX(_source.CellMaxX(_colSel))
				Dim starty As Integer = plot.GetPixelPointY(_source.CellMinY(_rowSel))
				g.DrawRectangle(plot.SelectedPen, startx, endy, endx - startx, starty - endy)

				' The label is centred on the integer midpoint of the cell's pixel box.
				Dim pointx As Integer = (startx + endx) \ 2
				Dim pointy As Integer = (endy + starty) \ 2

				Dim ValueStr As String
				If layer.GridSelectedRowCol Then
					' With row and column shown, e.g. row 3, column 7 and value 12.5 give "r3 c7
					' v12.5"; otherwise only the value is shown.
					ValueStr = "r" & _rowSel.ToString & " c" & _colSel.ToString & " v" & _valueSel.ToString
				Else
					ValueStr = _valueSel.ToString
				End If
				DrawStringTransluscentBackGround(g, plot.SelectedFont, plot.SelectedBrush, ValueStr, pointx, pointy)
			End If
		End If
	End Function

	Public ReadOnly Property MaxValue() As Single
		Get
			Return _source.MaxValue
		End Get
	End Property

	Public ReadOnly Property MinValue() As Single
		Get
			Return _source.MinValue
		End Get
	End Property

	Public ReadOnly Property MeanValue() As Double
		Get
			Return _source.MeanValue
		End Get
	End Property

	Public ReadOnly Property StandardDeviation() As Double
		Get
			Return _source.StandardDeviationValue
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return "Grid"
	End Function

	Public Overrides ReadOnly Property SummaryText() As String
		Get
			Dim summary As String
			' Pairs are written max first, then min, each followed by a space; since HasZ is
			' always True and HasM is False, X 100..110, Y 200..220 and Z 1..5 give "110,100
			' 220,200 5,1 ".
			summary = MaxX.ToString & "," & MinX.ToString & " "
			summary &= MaxY.ToString & "," & MinY.ToString & " "
			If HasZ Then
				summary &= MaxZ.ToString & "," & MinZ.ToString & " "
			End If
			If HasM Then
				summary &= MaxM.ToString & "," & MinM.ToString & " "
			End If

			Return summary
		End Get
	End Property
	Public Overrides Function ColumnCount() As Integer
		Return 5 'max min mean stddev cellsize
	End Function
	Public Overrides Function ColumnName(ByVal index As Integer) As String
		' Indexes 0 to 3 name the statistics; 4 and any other value fall through to Cell Size.
		Select Case index
			Case 0
				Return sMaxValue
			Case 1
				Return sMinValue
			Case 2
				Return sMeanValue
			Case 3
				Return sStdDevValue
			Case Else
				Return sCellSize
		End Select
	End Function
	Public Overrides Function ColumnType(ByVal index As Integer) As System.Type
		Select Case index
			' Max and min are Single to match MaxValue and MinValue; mean, standard deviation and
			' cell size are Double.
			Case 0, 1
				Return GetType(Single)
			Case Else
				Return GetType(Double)
		End Select
	End Function
	Public Overrides Sub ColumnSetValues()
		DataRow(sMaxValue) = _source.MaxValue
		DataRow(sMinValue) = _source.MinValue
		DataRow(sMeanValue) = _source.MeanValue
		DataRow(sStdDevValue) = _source.StandardDeviationValue
		DataRow(sCellSize) = _source.CellSize
	End Sub
	Public Overrides Function EqualXY(ByVal feature As Feature) As Boolean
		Return _extent.EqualXY(feature)
	End Function
	Public Overrides Function Transform(ByVal transformer As Transform) As Feature
		' Grids are not transformed; callers receive Nothing.
		Return Nothing
	End Function
	Public Overrides Function SpatialSelect(ByVal point As Point, ByVal nearDistance As Double) As Boolean
		' The old selection flag, row and column are kept so the result can report a change in any
		' of them.
		Dim rowChanged, colChanged As Integer
		Dim selChanged As Boolean
		selChanged = _selected
		rowChanged = _rowSel
		colChanged = _colSel
		_selected = MBROverlaps(point)
		If _selected Then
			' Map Y gives the row and map X gives the column; only that single column is read to
			' fetch the cell value.
			_rowSel = _source.GetRow(point.Y)
			_colSel = _source.GetCol(point.X)
			_source.OpenFileReadOnly()
			_source.ReadRow(_rowSel, _source.rowValue, _colSel, _colSel)
			_valueSel = _source.rowValue(_colSel)
			_source.CloseFile()
		Else
			_rowSel = -1
			_colSel = -1
		End If
		' Clicking again inside the same cell returns False, while moving to a neighbouring cell
		' returns True even though the grid stays selected.
		Return Not (selChanged = _selected) Or Not (rowChanged = _rowSel) Or Not (colChanged = _colSel)
	End Function

	Public Overrides Function SpatialSelect(ByVal extent As Extent) As Boolean
		Dim selChanged As Boolean
		selChanged = _selected
		_selected = extent.Overlaps(Me)
		' Extent selection never picks a cell, so any earlier cell selection is cleared; the
		' result still reflects only the change in the selected flag.
		_rowSel = -1
		_colSel = -1
		Return Not (selChanged = _selected)
	End Function
	Public Overrides ReadOnly Property HasZ() As Boolean
		Get
			Return True
		End Get
	End Property
	Public Overrides ReadOnly Property HasM() As Boolean
		Get
			Return False
		End Get
	End Property
	Public Function Extent() As Extent
		Return _extent
	End Function
	Public Overrides ReadOnly Property MaxX() As Double
		Get
			Return _extent.MaxX
		End Get
	End Property
	Public Overrides ReadOnly Property MinX() As Double
		Get
			Return _extent.MinX
		End Get
	End Property
	Public Overrides ReadOnly Property MaxY() As Double
		Get
			Return _extent.MaxY
		End Get
	End Property
	Public Overrides ReadOnly Property MinY() As Double
		Get
			Return _extent.MinY
		End Get
	End Property
	Public Overrides ReadOnly Property MaxZ() As Double
		Get
			Return _extent.MaxZ
		End Get
	End Property
	Public Overrides ReadOnly Property MinZ() As Double
		Get
			Return _extent.MinZ
		End Get
	End Property
	Public Overrides ReadOnly Property MaxM() As Double
		Get
			' HasM is False, so both M bounds are NaN.
			Return Double.NaN
		End Get
	End Property
	Public Overrides ReadOnly Property MinM() As Double
		Get
			Return Double.NaN
		End Get
	End Property
#End Region

End Class
