' Keeps rectangle features in an HDF5 file and reads them back. Loading reads the rectangles from
' a dataset inside the layer's group, then reads the managed attribute columns from an
' "Attributes" dataset in that group when it exists. Saving writes both of these back. It then
' removes the group when the layer has no features, or tags the group with the rectangle type name
' when it does. The accessor methods cast the base layer's generic features to RectangleFeature
' for callers.
Imports Utility.Extensions
Imports Utility.Geometry
Imports Utility.Geospatial

Public Class RectangleFeatureLayer
	Inherits AffineFeatureLayer

	Public Const RectangleType As String = "Rectangle"

	Public Overridable ReadOnly Property HDFGroup As String = "/Rectangles"
	Public Overridable ReadOnly Property HDFDataset As String
		Get
			Return HDFGroup & "/Rectangles"
		End Get
	End Property

	Public Overrides ReadOnly Property CanExportAsShapefile As Boolean = False
	Public Overrides ReadOnly Property UsesBrush As Boolean = True
	Public Overrides Property SimpleFeatureTypeName As String = RectangleType

	Public Sub New()
		MyBase.New("Rectangle Layer")
	End Sub

	Public Sub New(name As String)
		MyBase.New(name)
	End Sub

	Public Sub New(name As String, filename As String)
		MyBase.New(name, filename)
	End Sub

	Protected Overrides Sub LoadFeatureTable()
		' Without a file name or an existing file, the layer stays empty with no error. Read
		' failures are caught and stored in ErrorMessage instead of being thrown.
		If String.IsNullOrEmpty(SourceFilename) OrElse SourceFileExists = False Then Return
		Try
			Using hdf = New H5Assist.H5Reader(SourceFilename)
				If hdf.ExistsAsGroup(HDFGroup) = False Then Return
				HDF5Storage.ReadRectangleFeatures(Me, hdf, HDFDataset)

				Dim projGroup = HDFGroup & "/Attributes"
				' Older or attribute-less files still load their rectangles; only the attribute
				' columns are skipped.
				If hdf.ExistsAsDataset(projGroup) = False Then Return
				Me.ReadManagedColumns(hdf, projGroup)
			End Using
		Catch ex As Exception
			ErrorMessage = "Could not load layer: " & ex.Message
		End Try
	End Sub

	Protected Overrides Function SaveFeatureTableInternal() As Boolean
		If IsFeatureTableLoaded() = False Then Return False
		If String.IsNullOrEmpty(SourceFilename) Then Return False
		' A name such as "layers" becomes "layers.hdf"; names that RoughlyEndsWith accepts are
		' kept as they are.
		If SourceFilename.RoughlyEndsWith(".hdf") = False Then SourceFilename &= ".hdf"

		' An empty layer with no file on disk has nothing to save, so it reports success without
		' creating a file.
		If FeatureCount() = 0 AndAlso SourceFileExists = False Then Return True

		Try
			Using hdf = New H5Assist.H5Writer(SourceFilename)
				HDF5Storage.WriteRectangleFeatures(Me, hdf, HDFDataset)

				Dim projGroup = HDFGroup & "/Attributes"
				WriteManagedColumns(hdf, projGroup)

				' Rectangles and attributes are always written first. An empty layer then loses
				' its whole group, so no empty group is left in the file.
				If FeatureCount() = 0 Then hdf.Delete(HDFGroup) Else hdf.WriteAttribute(Of String)(HDFGroup, XMLTypeAttr, RectangleType)
			End Using
		Catch ex As Exception
			ErrorMessage = "Could not save layer: " & ex.Message
			Return False
		End Try

		Return True
	End Function

	Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
		Return MyBase.GetStaticPlotOptions()
	End Function

	Default Public ReadOnly Property Item(index As Integer) As RectangleFeature
		Get
			Return Rectangle(index)
		End Get
	End Property

	Public Overloads Function AddFeature(rect As RectangleFeature) As DataRow
		Return MyBase.AddFeature(rect)
	End Function

	''' <summary>
	''' The feature count is read once when the loop starts, so features added during enumeration
	''' are not yielded.
	''' </summary>
	Public Iterator Function Rectangles() As IEnumerable(Of RectangleFeature)
		For i = 0 To FeatureCount() - 1
			Yield Rectangle(i)
		Next
	End Function

	Public Function Rectangle(fid As Integer) As RectangleFeature
		' Throws InvalidCastException if the feature at this index is not a RectangleFeature.
		Return CType(Feature(fid), RectangleFeature)
	End Function

	Public Function GetWidth(fid As Integer) As Double
		Return Rectangle(fid).Width
	End Function

	Public Function GetHeight(fid As Integer) As Double
		Return Rectangle(fid).Height
	End Function

	Public Overrides Function AvailableFeatureTypes() As List(Of Type)
		Return {GetType(RectangleFeature)}.ToList
	End Function

	Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
		Return New EditLayers.RectangleFeatureEditor(Me)
	End Function

End Class
