' Represents a georeferenced raster image as a map feature whose bounds come from its companion
' world file. Each constructor stores a filename and calls ReadWorldFile. ReadWorldFile derives
' the world file's name with GetWorldFilename, reads six coefficients and combines them with the
' bitmap's pixel size to fill the four bound fields. Those fields back the MaxX..MinY properties,
' EqualXY and the bounding-rectangle selection tests, and PlotSelectedFeature outlines them
' through an Extent.
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging

Public Class Image
	Inherits Feature

	Private _filename As String
	Private _bitmap As Bitmap
	''' <summary>
	''' World-file coefficients in file order; the comment in ReadWorldFile shows how they map
	''' columns and rows to map coordinates.
	''' </summary>
	Private _A As Double
	Private _B As Double
	Private _C As Double
	Private _D As Double
	Private _E As Double
	Private _F As Double
	Private _maxX As Double
	Private _minX As Double
	Private _maxY As Double
	Private _minY As Double

	''' <summary>
	''' The result of ReadWorldFile is ignored here, so after a failed read any bound not yet set
	''' stays at zero.
	''' </summary>
	Public Sub New(ByVal Filename As String)
		_filename = Filename
		ReadWorldFile()
	End Sub

	Public Sub New(ByVal grid As Grid, ByVal histogram As SurfaceFill)
		' Uses the grid's filename, so the world file is looked up beside the grid's file.
		_filename = grid.Filename
		ReadWorldFile()
	End Sub

	''' <summary>
	''' Reads six lines, in order, into _A.._F, then sets the bounds from them and the image's size
	''' in pixels. A missing file, an unparsable line or an unreadable image returns False, and
	''' values set before the failure stay assigned.
	''' </summary>
	Public Function ReadWorldFile() As Boolean
		Dim worldFilename As String = GetWorldFilename(_filename)
		Try
			Using myFile As New StreamReader(worldFilename)
			_A = Double.Parse(myFile.ReadLine)
			_B = Double.Parse(myFile.ReadLine)
			_C = Double.Parse(myFile.ReadLine)
			_D = Double.Parse(myFile.ReadLine)
			_E = Double.Parse(myFile.ReadLine)
			_F = Double.Parse(myFile.ReadLine)
			myFile.Close()
			End Using
			' The six values place pixel centres (x = _A * col + _C * row + _E, y = _B * col + _D * row + _F),
			' so the bounds run along the outer edges of the corner pixels, half a pixel further out.
			Using bmp As New Bitmap(_filename)
			' The bitmap is opened only for its width and height. E.g. _A = 10, _D = -10, _B = _C
			' = 0, _E = 105, _F = 995 on a 3 x 2 image give x0 = 100, y0 = 1000, so X runs
			' 100..130 and Y runs 980..1000.
			Dim x0 As Double = _E - (_A + _C) / 2, y0 As Double = _F - (_B + _D) / 2
			_minX = x0 + System.Math.Min(0, bmp.Width * _A) + System.Math.Min(0, bmp.Height * _C)
			_maxX = x0 + System.Math.Max(0, bmp.Width * _A) + System.Math.Max(0, bmp.Height * _C)
			_minY = y0 + System.Math.Min(0, bmp.Width * _B) + System.Math.Min(0, bmp.Height * _D)
			_maxY = y0 + System.Math.Max(0, bmp.Width * _B) + System.Math.Max(0, bmp.Height * _D)
			End Using
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Function CreatePyramids() As Boolean

	End Function

#Region "Static Methods"
	Public Shared Function GetWorldFilename(ByVal filename As String)
		Dim ext As String = IO.Path.GetExtension(filename)
		' Keeps the dot and first letter, then adds the last letter and a w: ".tif" gives ".tfw",
		' ".jpg" gives ".jgw", ".tiff" gives ".tifw". An empty extension makes Left's length
		' negative, which raises ArgumentException outside ReadWorldFile's Try.
		Dim worldExt As String = Left(ext, Len(ext) - 2) & Right(ext, 1) & "w"
		Return IO.Path.ChangeExtension(filename, worldExt)
	End Function
	Public Shared Function FileExtensions() As List(Of String)
		' Entries are lower case without leading dots, and a fresh list is built on each call.
		Dim fileExt As New List(Of String)
		fileExt.Add("bmp")
		fileExt.Add("gif")
		fileExt.Add("jpg")
		fileExt.Add("png")
		fileExt.Add("tif")
		Return fileExt
	End Function
#End Region

#Region "Feature Members"
	Public Overrides Function ToString() As String
		Return "image"
	End Function
	Public Overrides ReadOnly Property SummaryText() As String
		Get
			Dim imageName As String = IO.Path.GetFileNameWithoutExtension(_filename)
			Return ToString()
		End Get
	End Property
	Public Overrides Function EqualXY(ByVal feature As Feature) As Boolean
		' Compares the four X/Y bounds exactly; Z and M play no part.
		If _maxX = feature.MaxX AndAlso _minX = feature.MinX AndAlso _maxY = feature.MaxY AndAlso _minY = feature.MinY Then
			Return True
		Else
			Return False
		End If
	End Function
	Public Overrides Function Transform(ByVal transformer As Transform) As Feature
		Return Nothing
	End Function

	Public Overrides Function SpatialSelect(ByVal point As Point, ByVal nearDistance As Double) As Boolean
		Dim selChanged As Boolean
		selChanged = _selected
		' Only the bounding rectangle is tested, whatever nearDistance is.
		_selected = MBROverlaps(point)
		Return Not (selChanged = _selected)
	End Function

	Public Overrides Function SpatialSelect(ByVal extent As Extent) As Boolean
		Dim selChanged As Boolean
		selChanged = _selected
		_selected = extent.Overlaps(Me)
		Return Not (selChanged = _selected)
	End Function
	Public Overrides ReadOnly Property HasZ() As Boolean
		Get
			Return False
		End Get
	End Property
	Public Overrides ReadOnly Property HasM() As Boolean
		Get
			Return False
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
			Return Double.NaN
		End Get
	End Property
	Public Overrides ReadOnly Property MinZ() As Double
		Get
			Return Double.NaN
		End Get
	End Property
	Public Overrides ReadOnly Property MaxM() As Double
		Get
			Return Double.NaN
		End Get
	End Property
	Public Overrides ReadOnly Property MinM() As Double
		Get
			Return Double.NaN
		End Get
	End Property
#End Region

#Region "Plot"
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
			Return False
		End Get
	End Property
	Public Overrides Function PlotFeature(ByVal plot As Plot, ByVal layer As Layer, ByVal g As System.Drawing.Graphics) As Boolean
		Dim r As New Rectangle(0, 0, _bitmap.Width, _bitmap.Height)
		Dim bmpD As BitmapData = _bitmap.LockBits(r, ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
		Dim buffer(1000) As Byte


	End Function
	Public Overrides Function PlotSelectedFeature(ByVal plot As Plot, ByVal layer As Layer, ByVal g As Graphics) As Boolean
		' Outlines the image's bounds by wrapping this feature in a new Extent.
		Dim ext As New Extent(Me)
		Return ext.PlotSelectedFeature(plot, layer, g)
	End Function
#End Region

End Class
