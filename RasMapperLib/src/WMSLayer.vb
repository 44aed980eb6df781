Imports System.ComponentModel
Imports System.Data.Common
Imports Geospatial.GDALAssist

Public Class WMSLayer
	Inherits ImageLayer

	''' <summary>
	''' Returns the backing field, which starts as False, so the zoom-to-layer menu option stays off
	''' unless that field changes.
	''' </summary>
	Public Overrides ReadOnly Property AllowZoomToLayerMenuOption() As Boolean
		Get
			Return  _AllowZoomToLayerMenuOption
		End Get
	End Property

	Private _AllowZoomToLayerMenuOption As Boolean = False

	Public Sub New()
		MyBase.New("Web Map Service")
	End Sub

	Public Sub New(ByVal name As String, filename As String)
		MyBase.New(name, filename)
	End Sub

	Public Overloads Overrides Sub PlotLayer(ByVal plot As Plot, g As Graphics)
		' CanRender also sets or clears ErrorMessage, so plotting is skipped and a message is left
		' whenever no SRS projection is loaded.
		If CanRender Then
			Call MyBase.PlotLayer(plot, g)
		End If
	End Sub

	Private Function CanRender() As Boolean
		If SharedData.SRSProjection Is Nothing Then
			' An empty filename means no projection was chosen; otherwise the named file was not
			' found.
			If SharedData.SRSFilename = "" Then
				ErrorMessage = "Error loading WMS imagery - SRS Projection not specifed."
			Else
				ErrorMessage = "Error loading WMS imagery - SRS Projection file: '" & SharedData.SRSFilename & "' not found."
			End If
			Return False
		Else
			' Clearing the message keeps an earlier projection error from lingering once a
			' projection is set.
			ErrorMessage = ""
			Return True
		End If
	End Function

	Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
		MyBase.LoadContextMenuItems(sender, e)
		' The label shows the state when the menu opens; clicking flips it.
		ContextMenuStrip.Items.Add("Render Beneath Terrain " & PaintAtBottomHack.ToString.InParentheses, Nothing, Sub(ob, ev)
															   ' Only the flag is flipped here; the new label shows
															   ' when the menu is next built.
															   PaintAtBottomHack = Not PaintAtBottomHack
		End Sub)
	End Sub

	Public Overrides ReadOnly Property Extent() As Extent
		Get
			' The layer reports no extent of its own, so callers get Nothing rather than a
			' bounding box.
			Return Nothing
		End Get
	End Property

	Public Overrides Sub ShowInfo(sender As Object, e As EventArgs)
		Dim gfi As New GDALFileInfo(SourceFilename)
		gfi.ShowInfo()
	End Sub

	Protected Overrides Function CreateIcon() As Bitmap
		Dim smallbmp As Bitmap = Nothing

		' The server's own icon is tried first, and the generic image is used only when that gives
		' nothing.
		smallbmp = GetServerSmallIcon(SourceFilename)

		If smallbmp Is Nothing Then
			smallbmp = CreateImageIcon("wms")
		End If

		Return smallbmp

	End Function

	Public Shared Function GetServerSmallIcon(wmsfilename As String) As Bitmap
		' Returning Nothing makes CreateIcon fall back to the generic "wms" image.
		If Not IO.File.Exists(wmsfilename) Then Return Nothing
		Dim bmp As Bitmap = GDALAssist.WebMapServices.GetServerIcon(wmsfilename)

		Dim maxw As Integer = 16
		Dim maxh As Integer = 16

		If bmp Is Nothing Then
			Return Nothing
		ElseIf bmp.Width > maxw Or bmp.Height > maxh Then
			Dim databmp As New Bitmap(maxw, maxh)
			Dim g As Graphics = Graphics.FromImage(databmp)
			g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
			g.DrawImage(bmp, New Rectangle(0, 0, databmp.Width, databmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
			g.Dispose()
			' The full-size icon is released because only the scaled copy is returned.
			bmp.Dispose()
			Return databmp
		Else
			Return bmp
		End If
	End Function

End Class
