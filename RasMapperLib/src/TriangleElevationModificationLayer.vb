' Triangle features that change terrain elevations. Each triangle carries an elevation value and a
' modification type in managed attribute columns. Raster cells whose centres lie inside a triangle
' get a new value from ElevationModificationGroup.GetReplacementValue. Profiles have the stretches
' of their polyline that lie inside a triangle replaced the same way. Features are applied in
' index order, so where triangles overlap, later ones act on values already changed by earlier
' ones. The layer is stored in its parent's source file under a group named after the layer. Its
' priority among modifications is changed through context-menu moves.
Imports System.ComponentModel
Imports Utility.Extensions
Imports Utility.Geometry
Imports Utility.Geospatial

Public Class TriangleElevationModificationLayer
	Inherits TriangleFeatureLayer
	Implements IElevationModificationLayer

	Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean = False
	Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean = False


	''' <summary>
	''' Renaming, like removal below, is allowed only while the layer is being edited.
	''' </summary>
	Public Overrides ReadOnly Property CanRename As Boolean
		Get
			If Not IsEditing Then Return False
			Return True
		End Get
	End Property

	Public Overrides ReadOnly Property CanRemove As Boolean
		Get
			If IsEditing Then Return True
			Return False
		End Get
	End Property


	Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean = True
	Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

	Public Overrides ReadOnly Property HDFGroup As String
		Get
			' The storage path follows LayerName, so a layer named "Berm" lives under
			' "/Modifications/Berm".
			Return "/Modifications/" & LayerName
		End Get
	End Property

	Public Sub New(lyrName As String)
		MyBase.New(lyrName)

	End Sub

	Protected Overrides Sub LoadDefaultAttributeColumns()
		MyBase.LoadDefaultAttributeColumns()

		' Runs before the column typed ElevationModificationType is added below.
		ElevationModificationGroup.InitializeElevationModTypeSerializer()

		AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
		AddManagedAttributeColumn("Elevation Value", "Elevation Value", GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
		AddManagedAttributeColumn("Elevation Type", "Elevation Type", GetType(ElevationModificationType), Nothing, DataColumnViewState.GrayedOut, False)
	End Sub

	Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
		MyBase.LoadContextMenuItems(sender, e)
		ContextMenuStrip.Items.Add("Move Priority Up", Nothing, Sub(ob As Object, ev As EventArgs)
																	' The move happens only when EnsureCanEditPriority
																	' returns True.
																	If ElevationModificationGroup.EnsureCanEditPriority(Me) Then
																		SharedData.RasMapper.LayerMove(Me, RASMapper.MoveAction.Up)
																	End If
																End Sub)
		ContextMenuStrip.Items.Add("Move Priority Down", Nothing, Sub(ob As Object, ev As EventArgs)
																	  If ElevationModificationGroup.EnsureCanEditPriority(Me) Then
																		  SharedData.RasMapper.LayerMove(Me, RASMapper.MoveAction.Down)
																	  End If
																  End Sub)
	End Sub

	''' <summary>
	''' Walks up the tree nodes to the nearest TerrainLayer ancestor; at the root, Parent is
	''' Nothing, the loop ends and the base lookup is used instead.
	''' </summary>
	Protected Overrides Function GetAssociatedTerrainLayer() As TerrainLayer
		Dim current As System.Windows.Forms.TreeNode = Me
		Do
			current = current.Parent
			If TypeOf (current) Is RasMapperLib.TerrainLayer Then Return CType(current, RasMapperLib.TerrainLayer)
		Loop While current IsNot Nothing
		Return MyBase.GetAssociatedTerrainLayer()
	End Function

	''' <summary>
	''' values is indexed by raster.CellIndex, so it must match the raster's cell layout. Only cells
	''' within the triangle's bounding-box range are scanned, and a cell changes only when its
	''' centre is inside the triangle.
	''' </summary>
	Public Sub ObstructRaster(raster As RasterM, values As Single()) Implements IElevationModificationLayer.ObstructRaster
		If FeatureCount() = 0 Then Return

		For i = 0 To FeatureCount() - 1
			Dim tri = Me.Triangle(i)
			Dim elevation As Single = GetElevationModificationValue(i)
			' A missing elevation reads as NaN, so features without a value have no effect.
			If Single.IsNaN(elevation) Then Continue For

			Dim modtype = GetElevationModificationType(i)

			Dim ext = tri.ModificationBoundingBox.GetExtent
			If raster.Overlaps(ext) = False Then Continue For
			Dim rowColRange = raster.RowColRange(ext, True)
			For row = rowColRange.MinRow To rowColRange.MaxRow
				For col = rowColRange.MinCol To rowColRange.MaxCol
					Dim p = raster.CellCenter(row, col)
					If tri.Contains(p) = False Then Continue For
					Dim index = raster.CellIndex(row, col)
					values(index) = ElevationModificationGroup.GetReplacementValue(values(index), modtype, elevation)
				Next
			Next
		Next
	End Sub

	Public Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
		If FeatureCount() = 0 Then Return

		' Tracks which profiles have been sorted, so each one is sorted at most once and only if
		' some triangle touches it.
		Dim alreadySorted As New BitArray(profiles.Count)

		For i = 0 To FeatureCount() - 1
			Dim tri = Me.Triangle(i)
			If RasMapperLib.Triangle.IsValid(tri) = False Then Continue For

			Dim modType = GetElevationModificationType(i)
			Dim modValue = GetElevationModificationValue(i)
			If Single.IsNaN(modValue) Then Continue For

			Dim triExt As Extent = tri.ModificationBoundingBox.GetExtent
			For ii = 0 To polylines.Count - 1
				Dim pline As Polyline = polylines(ii)
				' profiles(ii) belongs to polylines(ii); the two lists must stay the same length
				' and in step.
				If triExt.Overlaps(pline) = False Then Continue For

				Dim profile = profiles(ii)
				Dim profLength = CSng(pline.Length)

				If alreadySorted(ii) = False Then
					profile.SortByStation()
					alreadySorted(ii) = True
				End If

				' A polyline wholly inside the triangle has every station from 0 to its length
				' replaced.
				If tri.Contains(pline) Then
					'replace entire profile
					ElevationModificationGroup.ReplaceProfileSubsection(profile, profLength, 0.0, profLength, modType, modValue)
					profiles(ii) = profile
				Else
					' Each subsegment gives the start and end stations of a stretch inside the
					' triangle; a subsegment (12.5, 30) replaces stations 12.5 through 30.
					Dim subsegments = tri.GetContainedSubsegments(pline)
					profiles(ii) = profile 'assuming that contained subsegments method might have removed colinear pts from the pline. hence, the profiles must be updated with these changes to maintain the correspondence.
					If subsegments.IsNullOrEmpty = False Then
						For j = 0 To subsegments.Count - 1
							Dim subseg = subsegments(j)
							ElevationModificationGroup.ReplaceProfileSubsection(profile, profLength, CSng(subseg.Item1), CSng(subseg.Item2), modType, modValue)
							profiles(ii) = profile
						Next
					End If
				End If
			Next
		Next
	End Sub

	Public Sub ObstructPoints(points As IPoints, valuesPerPoint As Single(), pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
		Dim count = FeatureCount()
		If count = 0 Then Return
	End Sub

	Public Function GetElevationModificationValue(fid As Integer) As Single
		' Returns NaN when the cell is empty, which makes the Obstruct methods skip the feature.
		Return FeatureTable.GetSingle(fid, "Elevation Value", Single.NaN)
	End Function

	Public Sub SetElevationModificationValue(fid As Integer, value As Single)
		FeatureRow(fid)("Elevation Value") = value
	End Sub

	Public Function GetElevationModificationType(fid As Integer) As ElevationModificationType
		Dim val = FeatureRow(fid)("Elevation Type")
		' A feature with no stored type acts as SetValue.
		If val Is Nothing OrElse IsDBNull(val) Then Return ElevationModificationType.SetValue
		' The stored value is read as an integer and converted to the enum on return.
		Return CInt(val)
	End Function

	Public Sub SetElevationModificationType(fid As Integer, modType As ElevationModificationType)
		FeatureRow(fid)("Elevation Type") = modType
	End Sub

	Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
		Return New EditLayers.TriangleElevationFeatureEditor(Me)
	End Function
End Class
