' Base class for polygon obstruction layers kept either in a shapefile or in an HDF5 geometry
' group whose path each subclass supplies. Loading chooses storage by file extension, reads
' polygons and managed attribute columns, then turns Auto Update off for the loaded features.
' Features added later are switched on through OnFeatureChanged. Saving follows the same split and
' removes the HDF5 group once no features remain. Typed accessors read and write the Name,
' Elevation and Auto Update columns declared in LoadDefaultAttributeColumns.
Imports System.IO
Imports H5Assist

Public MustInherit Class ObstructionAreaLayer
	Inherits PolygonFeatureLayer
	Implements IGeometryLayer

#Region "Overrides"
	Public MustOverride ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
#End Region

#Region "Constants"
	Public Const sElevation As String = "Elevation"
#End Region

#Region "Fields"
	Private _Geometry As RASGeometry
#End Region

#Region "Constructor"
	Public Sub New(name As String, geometry As RASGeometry)
		MyBase.New(name, geometry.SourceFilename)
		_Geometry = geometry
	End Sub
#End Region

#Region "Properties"
	Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
		Get
			Return _Geometry
		End Get
	End Property
#End Region

#Region "Methods"

#Region "Storage"

	''' <summary>
	''' Any extension other than ".shp" is read as HDF5. An early Return for a missing group or
	''' Attributes dataset leaves the Using block and also skips the Auto Update loop below.
	''' </summary>
	Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
		If Not String.IsNullOrEmpty(SourceFilename) AndAlso SourceFileExists Then
			If Path.GetExtension(SourceFilename).ToLowerInvariant = ".shp" Then
				ShapefileStorage.LoadFeatureTable(SourceFilename, Me)
			Else
				Using hdf As New H5Reader(SourceFilename)
					If Not hdf.ExistsAsGroup(HDFGroupName) Then Return

					HDF5Storage.ReadPolyFeatures(Me, hdf, HDFGroupName & "/Polygon", False, False)
					Dim atrPath As String = HDFGroupName & "/Attributes"
					If Not hdf.ExistsAsDataset(atrPath) Then Return

					ReadManagedColumns(hdf, atrPath)
				End Using
			End If
			' Features that come from storage are marked not auto-updating, unlike features added
			' later.
			For i As Integer = 0 To FeatureCount() - 1
				SetAutoUpdate(i, False)
			Next
		End If
	End Sub

	Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
		If IsFeatureTableLoaded AndAlso Not String.IsNullOrEmpty(SourceFilename) Then
			' Example: an empty layer whose file does not exist on disk writes nothing at all.
			If FeatureCount() = 0 AndAlso Not SourceFileExists Then Return  'no need to create shapefiles/hdf groups that don't already exist

			Dim ext As String = Path.GetExtension(SourceFilename).ToLowerInvariant
			Using New FeatureTableReloadSuppressor(Me)
				If ext = ".shp" Then
					Dim errMsg As String = ""
					' A failed shapefile write surfaces as an IOException carrying the storage
					' error text.
					If Not ShapefileStorage.WriteShapefile(Me, SourceFilename, errMsg) Then Throw New IOException("Could not write '" & SourceFilename & "'. " & errMsg)
				ElseIf ext = ".h5" OrElse ext = ".hdf" Then
					Using hdf As New H5Writer(SourceFilename)
						' An empty layer deletes the whole group, so no earlier polygons or
						' attributes remain in the file.
						If FeatureCount() = 0 Then
							hdf.Delete(HDFGroupName)
							Return
						End If
						Dim atrPath As String = HDFGroupName & "/Attributes"
						WriteManagedColumns(hdf, atrPath)
						HDF5Storage.WritePolygonFeatures(Me, hdf, HDFGroupName & "/Polygon")
					End Using
				End If
			End Using
		End If
	End Sub

#End Region

	Protected Overrides Sub LoadDefaultAttributeColumns()
		MyBase.LoadDefaultAttributeColumns()
		AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
		AddManagedAttributeColumn(sElevation, sElevation, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
		AddManagedAttributeColumn("Auto Update", "AutoUpdate", GetType(Boolean), Nothing, DataColumnViewState.Invisible, False)
	End Sub

	Public Sub Stream(bw As System.IO.BinaryWriter)
		' The count is written first, then that many polygons, so a reader must consume them in
		' the same order.
		bw.Write(FeatureCount)
		For i As Integer = 0 To FeatureCount() - 1
			Polygon(i).Stream(bw)
		Next
	End Sub

	''' <summary>
	''' True only when the geometry is not a result file, has at least one cross-section feature,
	''' and this layer has no features yet.
	''' </summary>
	Protected Function NeedToRecompute() As Boolean
		With Geometry
			If .IsResultFile Then
				Return False
			ElseIf .XS.FeatureCount = 0 Then
				Return False
			ElseIf Me.FeatureCount = 0 Then
				Return True
			Else
				Return False
			End If
		End With
	End Function

	''' <summary>
	''' Base handling runs first; then each newly added feature is flagged for automatic update.
	''' </summary>
	Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
		MyBase.OnFeatureChanged(args)
		If args.ChangeType = FeatureChangedType.FeatureAdded Then
			For Each i As Integer In args.FeatureIndicesChanged
				SetAutoUpdate(i, True)
			Next
		End If
	End Sub


#Region "Access feature data table"

	Public Function GetElevation(fid As Integer) As Single
		' A missing elevation reads as NaN, and GetName returns "" for a missing name.
		Return FeatureTable.GetSingle(fid, sElevation, Single.NaN)
	End Function
	Public Sub SetElevation(fid As Integer, value As Single)
		FeatureRow(fid).Item(sElevation) = value
	End Sub

	Public Function GetAutoUpdate(fid As Integer) As Boolean
		Return FeatureTable.GetBoolean(fid, "Auto Update")
	End Function
	Public Sub SetAutoUpdate(fid As Integer, value As Boolean)
		FeatureRow(fid).Item("Auto Update") = value
	End Sub

	Public Function GetName(fid As Integer) As String
		Return FeatureTable.GetString(fid, "Name", "")
	End Function
	Public Sub SetName(fid As Integer, value As String)
		FeatureRow(fid).Item("Name") = value
	End Sub

#End Region

#End Region

End Class
