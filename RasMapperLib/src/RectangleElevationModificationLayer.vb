' Keeps a set of rectangle features that change terrain elevations and applies them to rasters and
' profiles. Each feature row holds a name, an elevation value and a modification type, read back
' through the Get/Set accessors. ObstructRaster changes only the raster cells whose centres fall
' inside a rectangle. ObstructProfiles changes only the profile station ranges that lie inside
' one. Both hand the arithmetic to ElevationModificationGroup.GetReplacementValue or
' ReplaceProfileSubsection and skip features whose value is NaN. The context menu moves the
' layer's priority up or down through the shared RasMapper instance.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports RasMapperLib.EditLayers

Public Class RectangleElevationModificationLayer
	Inherits RectangleFeatureLayer
	Implements IElevationModificationLayer

#Region "Constructor"

	Public Sub New(lyrName As String)
		MyBase.New(lyrName)
	End Sub

#End Region


#Region "Config Properties"

	Private _CanMoveToAnotherLevel As Boolean = False
	Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
		Get
			Return Me._CanMoveToAnotherLevel
		End Get
	End Property

	Private _CanMoveWithinLevel As Boolean = False
	Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean
		Get
			Return Me._CanMoveWithinLevel
		End Get
	End Property

	''' <summary>
	''' Renaming here and removal below are allowed only while the layer is in edit mode.
	''' </summary>
	Public Overrides ReadOnly Property CanRename As Boolean
		Get
			If IsEditing = False Then
				Return False
			End If
			Return True
		End Get
	End Property

	Public Overrides ReadOnly Property CanRemove As Boolean
		Get
			If IsEditing = True Then
				Return True
			End If
			Return False
		End Get
	End Property

	Private _UsesParentSourceFilename As Boolean = True
	Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean
		Get
			Return Me._UsesParentSourceFilename
		End Get
	End Property

	Private _ForwardEditRequestsToParent As Boolean = True
	Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
		Get
			Return Me._ForwardEditRequestsToParent
		End Get
	End Property

	''' <summary>
	''' The group path comes from the layer name, so a layer named "Levee" maps to
	''' "/Modifications/Levee".
	''' </summary>
	Public Overrides ReadOnly Property HDFGroup As String
		Get
			Return "/Modifications/" & LayerName
		End Get
	End Property

#End Region


#Region "Attribute Table Management"

	Protected Overrides Sub LoadDefaultAttributeColumns()
		Call MyBase.LoadDefaultAttributeColumns()
		' The serializer is set up before the column typed as ElevationModificationType is
		' registered below.
		ElevationModificationGroup.InitializeElevationModTypeSerializer()
		Me.AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
		Me.AddManagedAttributeColumn("Elevation Value", "Elevation Value", GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
		' The type column is shown grayed out, unlike the name and value columns.
		Me.AddManagedAttributeColumn("Elevation Type", "Elevation Type", GetType(ElevationModificationType), Nothing, DataColumnViewState.GrayedOut, False)
		Return
	End Sub

#End Region


	''' <summary>
	''' Returns the closest TerrainLayer "ancestor" by using the TreeNode hierarchy,
	''' otherwise the terrain layer found by the base implementation.
	''' </summary>
	Protected Overrides Function GetAssociatedTerrainLayer() As TerrainLayer
		' The walk starts at this node but moves to its parent before the first test, so only
		' ancestors are checked. At the root, Parent is Nothing, TryCast gives Nothing and the
		' loop ends with the base lookup used as the fallback.
		Dim parentTerrainLayer As TerrainLayer = Nothing
		Dim workingParent As TreeNode = Me
		Do Until workingParent Is Nothing
			workingParent = workingParent.Parent
			parentTerrainLayer = TryCast(workingParent, TerrainLayer)
			If parentTerrainLayer IsNot Nothing Then Exit Do
		Loop

		If parentTerrainLayer Is Nothing Then
			parentTerrainLayer = MyBase.GetAssociatedTerrainLayer()
		End If

		Return parentTerrainLayer
	End Function


#Region "Context Menu"

	Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
		Call MyBase.LoadContextMenuItems(sender, e)
		' The priority items are appended after whatever the base class added.
		Me.ContextMenuStrip.Items.Add("Move Priority Up", Nothing, AddressOf layerPriorityUp_action)
		Me.ContextMenuStrip.Items.Add("Move Priority Down", Nothing, AddressOf layerPriorityDown_action)
		Return
	End Sub

	Private Sub layerPriorityUp_action(ByVal ob As Object, ByVal ev As EventArgs)
		' The layer moves only when EnsureCanEditPriority approves. Otherwise the click does
		' nothing.
		If ElevationModificationGroup.EnsureCanEditPriority(Me) Then
			RasMapperLib.SharedData.RasMapper.LayerMove(Me, RASMapper.MoveAction.Up)
		End If
		Return
	End Sub

	Private Sub layerPriorityDown_action(ByVal ob As Object, ByVal ev As EventArgs)
		If ElevationModificationGroup.EnsureCanEditPriority(Me) Then
			RasMapperLib.SharedData.RasMapper.LayerMove(Me, RASMapper.MoveAction.Down)
		End If
		Return
	End Sub

#End Region


#Region "IElevationModificationLayer"

	''' <summary>
	''' values is indexed by raster.CellIndex and is changed in place. Features are applied in row
	''' order and each receives the current cell value, so where rectangles overlap, a later feature
	''' works on an earlier one's result.
	''' </summary>
	Public Sub ObstructRaster(raster As RasterM, values() As Single) Implements IElevationModificationLayer.ObstructRaster
		If Me.FeatureCount = 0 Then Return
		For i As Integer = 0 To Me.FeatureCount - 1
			Dim modSub As RectangleFeature = Me.Rectangle(i)
			Dim modValue As Single = Me.GetElevationModificationValue(i)
			' An unset value reads as NaN, the fallback passed in GetElevationModificationValue,
			' so such features leave the raster untouched.
			If Single.IsNaN(modValue) Then Continue For
			Dim modType As ElevationModificationType = Me.GetElevationModificationType(i)
			Dim ext As Extent = modSub.ModificationBoundingBox.GetExtent

			If raster.Overlaps(ext) Then

				' Only the row and column block under the bounding box is scanned. A cell in that
				' block whose centre lies outside the rectangle keeps its value.
				Dim cellRange As RowColRangeM = raster.RowColRange(ext)
				For rowIndex As Integer = cellRange.MinRow To cellRange.MaxRow
					For colIndex As Integer = cellRange.MinCol To cellRange.MaxCol
						If modSub.Contains(raster.CellCenter(rowIndex, colIndex)) Then
							Dim cellIndex As Integer = raster.CellIndex(rowIndex, colIndex)
							values(cellIndex) = ElevationModificationGroup.GetReplacementValue(values(cellIndex), modType, modValue)
						End If
					Next
				Next
			End If
		Next
		Return
	End Sub


	''' <summary>
	''' polylines and profiles are parallel lists matched by index. Each profile is changed in place
	''' and stored back at the same index.
	''' </summary>
	Public Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
		If Me.FeatureCount = 0 Then Return
		' Each profile is sorted by station at most once, lazily, the first time any rectangle's
		' box overlaps its polyline. Profiles that no rectangle reaches are never sorted.
		Dim hasBeenSorted As New BitArray(profiles.Count)
		For subIndex As Integer = 0 To Me.FeatureCount - 1
			Dim modSub As RectangleFeature = Me.Rectangle(subIndex)
			If RectangleFeature.IsValid(modSub) = False Then
				Continue For
			End If
			Dim modType As ElevationModificationType = Me.GetElevationModificationType(subIndex)
			Dim modValue As Single = Me.GetElevationModificationValue(subIndex)
			If Single.IsNaN(modValue) Then Continue For

			Dim ext As Extent = modSub.ModificationBoundingBox.GetExtent

			Dim polyIdx As Integer
			For polyIdx = 0 To polylines.Count - 1
				Dim polyline As Polyline = polylines(polyIdx)
				' The bounding-box overlap is a cheap filter applied before the exact containment
				' tests.
				If Not ext.Overlaps(polyline) Then Continue For

				Dim profile As Profile = profiles(polyIdx)
				Dim polyLen As Single = CSng(polyline.Length)
				If hasBeenSorted(polyIdx) = False Then
					profile.SortByStation()
					hasBeenSorted(polyIdx) = True
				End If

				' If the whole polyline is inside, the full station range from 0 to the polyline
				' length is replaced. Otherwise only the stretches returned by
				' GetContainedSubsegments are replaced.
				If modSub.Contains(polyline) Then
					ElevationModificationGroup.ReplaceProfileSubsection(pf:=profile, pfLength:=polyLen, startStation:=0, endStation:=polyLen, modType:=modType, modValue:=modValue)
					profiles(polyIdx) = profile
				Else
					' Each tuple is a start and end station, narrowed to Single for
					' ReplaceProfileSubsection.
					Dim modSubsegs As List(Of Tuple(Of Double, Double)) = modSub.GetContainedSubsegments(polyline)

					If Global.Utility.Extensions.IListExtensions.IsNullOrEmpty(modSubsegs) Then
						Continue For
					End If

					For contIdx As Integer = 0 To modSubsegs.Count - 1
						Dim modSubSeg As Tuple(Of Double, Double) = modSubsegs(contIdx)
						ElevationModificationGroup.ReplaceProfileSubsection(pf:=profile, pfLength:=polyLen,
																			startStation:=CSng(modSubSeg.Item1), endStation:=CSng(modSubSeg.Item2),
																			modType:=modType, modValue:=modValue)
						profiles(polyIdx) = profile
					Next
				End If
			Next

		Next
	End Sub

	Public Sub ObstructPoints(points As IPoints, valuesPerPoint() As Single, pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
		If Me.FeatureCount = 0 Then Return
	End Sub


	Public Function GetElevationModificationValue(fid As Integer) As Single
		Return FeatureTable.GetSingle(fid, "Elevation Value", Single.NaN)
	End Function

	Public Sub SetElevationModificationValue(fid As Integer, value As Single)
		Me.FeatureRow(fid)("Elevation Value") = value
		Return
	End Sub

	''' <summary>
	''' A missing or DBNull type falls back to SetValue.
	''' </summary>
	Public Function GetElevationModificationType(fid As Integer) As ElevationModificationType
		Dim objModVal As Object = Me.FeatureRow(fid)("Elevation Type")
		If objModVal Is Nothing OrElse IsDBNull(objModVal) Then
			Return ElevationModificationType.SetValue
		End If
		Return CType(objModVal, ElevationModificationType)
	End Function

	Public Sub SetElevationModificationType(fid As Integer, modType As ElevationModificationType)
		Me.FeatureRow(fid)("Elevation Type") = modType
		Return
	End Sub

#End Region


#Region "Feature Editing"

	Public Overrides Function GetFeatureEditor() As FeatureEditor
		Return New RectangleElevationFeatureEditor(Me)
	End Function

#End Region

End Class
