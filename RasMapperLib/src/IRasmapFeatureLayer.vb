''' <summary>
''' Three concrete feature layers (points, polylines, polygons) supply the XML group and element
''' names under which IRasmapFeatureLayer stores their features, and add default attribute columns
''' on top of the base layer's. The point and polygon layers build their right-click menus by
''' scanning features in FID order and acting on the first one the click hits. The polyline layer is
''' handed the clicked FID. Each menu highlights the feature and titles it with its name, or "[FID =
''' n]" when the name is empty. Line and polygon features convert to and from flat "x,y,x,y" text
''' that carries no Z or M.
''' </summary>
Public Class RasmapPointLayer
	Inherits PointFeatureLayer
	Implements IRasmapFeatureLayer

	''' <summary>
	''' Element names used when the features are stored in the .rasmap: a "Points" group of "Point"
	''' elements.
	''' </summary>
	Private _XMLGroupName As String = "Points"
	Private _XMLElementName As String = "Point"
	Private _DefaultLayerName As String = "Points"

	Protected ReadOnly Property XMLGroupName() As String Implements IRasmapFeatureLayer.XMLGroupName
		Get
			Return Me._XMLGroupName
		End Get
	End Property

	Protected ReadOnly Property XMLElementName() As String Implements IRasmapFeatureLayer.XMLElementName
		Get
			Return Me._XMLElementName
		End Get
	End Property

	Public Sub New()
		MyBase.New("Points")
	End Sub
	Protected Overrides Sub LoadDefaultAttributeColumns()
		Call MyBase.LoadDefaultAttributeColumns()
		' The Name column is editable and is what GetFeatureName reads back for menu titles.
		Call AddAttributeColumn("Name", GetType(String), Nothing, DataColumnViewState.FreeRange)
	End Sub

	Public Overrides ReadOnly Property DefaultLayerName() As String
		Get
			Return Me._DefaultLayerName
		End Get
	End Property

	''' <summary>
	''' Only the first point within nearDistance of the click gets a menu; Exit Sub stops the scan,
	''' so overlapping points further on in FID order are never offered. For example, with no name
	''' at FID 3 the title is "Point: [FID = 3]".
	''' </summary>
	Public Overrides Sub RightClickContextMenuStripItems(ByVal row As Integer, ByVal col As Integer, ByVal point As PointM, ByVal nearDistance As Double, ByVal cms As ContextMenuStrip)
		For i As Integer = 0 To Me.FeatureCount - 1
			Dim bcp As Point = Me.Point(i)
			If bcp IsNot Nothing Then
				If bcp.SpatialSelect(point, nearDistance) Then
					SharedData.RASMapperHighlight(bcp)
					Dim name As String = Me.GetFeatureName(i)
					If String.IsNullOrEmpty(name) Then name = "[FID = " & i.ToString & "]"
					Dim title As String = "Point: " & name
					Call cms.AddTitle(title)
					Call SharedData.RasMapper.AddActiveMapTimeSeriesPlots(bcp.PointM, cms)
					Call Me.AddRenameMenu(i, cms)
					' The label shows Z as it was when the menu was built. If the input does not
					' parse as a Double (an empty string from a cancelled InputBox does not),
					' nothing changes.
					Call cms.Items.Add("  Set Z (" & bcp.Z.ToString & ")", Nothing, Sub(ob, ev)
																					  Dim r As String = InputBox("Z Value?", "Enter Z Value", bcp.Z.ToString)
																					  Dim d As Double = 0.0
																					  If Double.TryParse(r, d) Then bcp.SetZTemporary(d)
																				  End Sub)
					Call cms.Items.Add("  Set M (" & bcp.M.ToString & ")", Nothing, Sub(ob, ev)
																					  Dim r As String = InputBox("M Value?", "Enter M Value", bcp.M.ToString)
																					  Dim d As Double = 0.0
																					  If Double.TryParse(r, d) Then bcp.SetMTemporary(d)
																				  End Sub)
					Exit Sub
				End If
			End If
		Next
	End Sub
End Class

Public Class RasmapPolylineLayer
	Inherits PolylineFeatureLayer
	Implements IRasmapFeatureLayer

	Private _XMLGroupName As String = "Lines"
	Private _XMLElementName As String = "Line"

	Protected ReadOnly Property XMLGroupName() As String Implements IRasmapFeatureLayer.XMLGroupName
		Get
			Return Me._XMLGroupName
		End Get
	End Property

	Protected ReadOnly Property XMLElementName() As String Implements IRasmapFeatureLayer.XMLElementName
		Get
			Return Me._XMLElementName
		End Get
	End Property

	Public Sub New()
		MyBase.New("Lines")
	End Sub
	''' <summary>
	''' Lets callers give the layer a name other than the default "Lines".
	''' </summary>
	Public Sub New(lyrName As String)
		MyBase.New(lyrName)
	End Sub

	Protected Overrides Sub LoadDefaultAttributeColumns()
		Call MyBase.LoadDefaultAttributeColumns()
		Call AddAutoNameColumn()
	End Sub
	''' <summary>
	''' The base items are added first, then the polyline-specific menu is appended for the same
	''' feature.
	''' </summary>
	Protected Overrides Sub OnFeatureRightClicked(ByVal fid As Integer, ByVal hitPt As PointM, ByVal cms As ContextMenuStrip)
		MyBase.OnFeatureRightClicked(fid, hitPt, cms)
		Dim poly As Polyline = Me.GetPolyline(fid)
		SharedData.RASMapperHighlight(poly)
		Dim name As String = Me.GetFeatureName(fid)
		If String.IsNullOrEmpty(name) Then name = "[FID = " & fid.ToString & "]"
		SharedData.RasMapper.AddPolylineContextMenu(poly, name, cms, Nothing)
	End Sub
	''' <summary>
	''' Writes the vertices in order as "x,y" pairs joined by commas with no trailing comma. For
	''' example, vertices (1,2) and (3,4) give "1,2,3,4". A missing or non-polyline feature gives
	''' "".
	''' </summary>
	Protected Overrides Function FeatureToCSV(ByVal fId As Integer) As String
		Dim poly As Polyline = Me.GetPolyline(fId)
		If poly Is Nothing Then Return ""
		Dim s As New Text.StringBuilder
		For i As Integer = 0 To poly.Count - 1
			Dim p As PointM = poly.PointM(i)
			Call s.Append(p.X.ToString & "," & p.Y.ToString)
			If i <> poly.Count - 1 Then Call s.Append(",")
		Next
		Return s.ToString
	End Function

	Protected Overrides Function CSVToFeature(ByVal featureCSV As String, ByVal typeName As String) As Feature
		' Empty entries are dropped, so "1,,2" reads as two values. An odd count after that cannot
		' form pairs and returns Nothing. For example, "1,2,3,4" becomes vertices (1,2) and (3,4),
		' and any value that fails to parse also returns Nothing.
		Dim values() As String = featureCSV.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
		If values.Length Mod 2 <> 0 Then Return Nothing
		Dim pnts As New PointMs
		For i As Integer = 0 To values.Length - 1 Step 2
			Dim x As Double
			Dim y As Double
			Dim xs As String = values(i)
			Dim ys As String = values(i + 1)
			If Double.TryParse(xs, x) AndAlso Double.TryParse(ys, y) Then
				Call pnts.Add(x, y)
			Else
				Return Nothing
			End If
		Next
		Return RasMapperLib.Polyline.FromBuffers(pnts)
	End Function

End Class

Public Class RasmapPolygonLayer
	Inherits PolygonFeatureLayer
	Implements IRasmapFeatureLayer

	Private _XMLGroupName As String = "Polygons"
	Private _XMLElementName As String = "Polygon"

	Protected ReadOnly Property XMLGroupName() As String Implements IRasmapFeatureLayer.XMLGroupName
		Get
			Return Me._XMLGroupName
		End Get
	End Property

	Protected ReadOnly Property XMLElementName() As String Implements IRasmapFeatureLayer.XMLElementName
		Get
			Return Me._XMLElementName
		End Get
	End Property

	Public Sub New()
		MyBase.New("Polygons")
	End Sub
	Protected Overrides Sub LoadDefaultAttributeColumns()
		Call MyBase.LoadDefaultAttributeColumns()
		Call AddAttributeColumn("Name", GetType(String), Nothing, DataColumnViewState.FreeRange)
		' Area is shown grayed out, unlike the freely editable Name.
		Call AddAttributeColumn("Area", GetType(Double), Nothing, DataColumnViewState.GrayedOut)
	End Sub

	''' <summary>
	''' Returns Nothing when the FID holds a feature that is not a Polygon.
	''' </summary>
	Public Function GetPolygon(ByVal fid As Integer) As Polygon
		Return TryCast(Me.Feature(fid), Polygon)
	End Function
	Public Overrides Sub RightClickContextMenuStripItems(ByVal row As Integer, ByVal col As Integer, ByVal point As PointM, ByVal nearDistance As Double, ByVal cms As ContextMenuStrip)
		For i As Integer = 0 To Me.FeatureCount - 1
			Dim poly As Polygon = Me.Polygon(i)
			' AndAlso short-circuits, so SpatialSelect is called only on polygons that pass
			' IsValidPolygon.
			If RasMapperLib.Polygon.IsValidPolygon(poly) AndAlso poly.SpatialSelect(point, nearDistance) Then
				SharedData.RASMapperHighlight(poly)
				Dim name As String = Me.GetFeatureName(i)
				If String.IsNullOrEmpty(name) Then name = "[FID = " & i.ToString & "]"
				Dim title As String = "Line: " & name
				Call cms.AddTitle(title)
				Call AddRenameMenu(i, cms)
				Exit Sub
			End If
		Next
	End Sub
	Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
		MyBase.LoadContextMenuItems(sender, e)
		With ContextMenuStrip
			' The import item is offered only in debug mode.
			If SharedData.DebugMode Then
				Call .Items.Add("Import File Boundaries", Nothing, Sub()
																	   Me.ImportFileBoundaries()
																   End Sub)
			End If
		End With
	End Sub
	Private Sub ImportFileBoundaries()
		With New OpenFileDialog
			.Title = "Browse for Raster files"
			Dim initDir As String
			' The dialog opens in the terrain source folder when it exists, otherwise the RasMap
			' folder. Any exception while checking falls back to My Documents.
			Try
				If System.IO.Directory.Exists(SharedData.TerrainSourceFolder) Then
					initDir = SharedData.TerrainSourceFolder
				Else
					initDir = SharedData.RasMapFolder
				End If
			Catch ex As Exception
				initDir = My.Computer.FileSystem.SpecialDirectories.MyDocuments
			End Try
			.InitialDirectory = initDir
			.Filter = "Raster Data (*.tif,*.flt,*.adf)|*.tif;*.flt;*.adf|Raster Data (*.*)|*.*"
			.Multiselect = True
			.FilterIndex = 1
			.RestoreDirectory = False
			If .ShowDialog() = DialogResult.Cancel Then Exit Sub
			Dim o As New Object
			' The global static SRS list setting is saved and switched off while the files are
			' read in parallel. Parallel.ForEach returns only after every file is done, so the
			' restore runs after all work.
			Dim iUseGlobalSRSList As Boolean = GDALAssist.Projection.UseGlobalStaticSRSList
			GDALAssist.Projection.UseGlobalStaticSRSList = False
			Parallel.ForEach(.FileNames, Sub(fn)
											 Try
												 Using rs As New GDALAssist.GDALRaster(fn)
													 Dim bnd As Polygon
													 ' Each boundary is the raster's extent projected
													 ' into the map projection, built as a polygon.
													 bnd = RasMapperLib.Polygon.FromExtent(New Extent(rs.GetProjectedExtents(SharedData.SRSProjection)))
													 ' AddFeature is serialized through the shared lock
													 ' so parallel workers never add features at the same
													 ' time.
													 SyncLock o
														 Call AddFeature(bnd)
													 End SyncLock
												 End Using
											 Catch ex As Exception
											 End Try
										 End Sub)
			GDALAssist.Projection.UseGlobalStaticSRSList = iUseGlobalSRSList
		End With
	End Sub
	''' <summary>
	''' Same "x,y,x,y" layout as the polyline layer, with vertices written in stored order.
	''' </summary>
	Protected Overrides Function FeatureToCSV(ByVal fId As Integer) As String
		Dim poly As Polygon = Me.GetPolygon(fId)
		If poly Is Nothing Then Return ""
		Dim s As New Text.StringBuilder
		For i As Integer = 0 To poly.Count - 1
			Dim p As PointM = poly.PointM(i)
			Call s.Append(p.X.ToString & "," & p.Y.ToString)
			If i <> poly.Count - 1 Then Call s.Append(",")
		Next
		Return s.ToString
	End Function

	Protected Overrides Function CSVToFeature(ByVal featureCSV As String, ByVal typeName As String) As Feature
		' Same parsing rules as the polyline layer: pairs only, and any bad value yields Nothing.
		Dim values() As String = featureCSV.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
		If values.Length Mod 2 <> 0 Then Return Nothing
		Dim pnts As New PointMs
		For i As Integer = 0 To values.Length - 1 Step 2
			Dim x As Double
			Dim y As Double
			Dim xs As String = values(i)
			Dim ys As String = values(i + 1)
			If Double.TryParse(xs, x) AndAlso Double.TryParse(ys, y) Then
				Call pnts.Add(x, y)
			Else
				Return Nothing
			End If
		Next
		Return RasMapperLib.Polygon.FromBuffers(pnts)
	End Function

End Class

''' <summary>
''' A feature layer whose features are kept inside the .rasmap itself: FeatureLayer writes them
''' as XMLElementName elements (name, type and "x,y,..." text) under an XMLGroupName element of
''' the layer, and reads them back from there.
''' </summary>
Public Interface IRasmapFeatureLayer
    ReadOnly Property XMLGroupName As String
    ReadOnly Property XMLElementName As String
End Interface
