' Applies pier shapes as elevation modifications to terrain data, so that raster cells or profile
' stations falling inside a pier get new elevations. Each pier feature carries an elevation value
' and a modification type in the columns added by LoadDefaultAttributeColumns, which the getter
' methods read back. ObstructRaster and ObstructProfiles walk the features in id order, skip those
' whose value is NaN, and hand the covered cells or station ranges to ElevationModificationGroup
' to compute replacements. The layer shares its parent's source file, forwards edit requests to
' the parent and stores its data under the "/Modifications/" HDF group.
Imports RasMapperLib.EditLayers
Imports System.ComponentModel
Imports RasMapperLib.Utilities
Imports RasMapperLib.Terrain
Imports RasMapperLib.Editor
Imports System.Windows.Forms
Imports Utility.Extensions

Public Class PierElevationModificationLayer
    Inherits PierFeatureLayer
    Implements IElevationModificationLayer

#Region "Fields and Properties"

    Private _CanMoveToAnotherLevel As Boolean = False
    ''' <summary>
    ''' Piers cannot be moved between ElevationModificationLayers locations. 
    ''' This functionality is not applicable.
    ''' </summary>
    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            Return _CanMoveToAnotherLevel
        End Get
    End Property
    Private _CanMoveWithinLevel As Boolean = False
    ''' <summary>
    ''' Piers cannot be moved within ElevationModificationLayers locations. 
    ''' This functionality is not applicable.
    ''' </summary>
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean
        Get
            Return _CanMoveWithinLevel
        End Get
    End Property

    ''' <summary>
    ''' Renaming is offered only in edit mode; outside editing this reports False.
    ''' </summary>
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            If Not IsEditing Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Removal follows the same rule as renaming: True only while editing.
    ''' </summary>
    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            If IsEditing Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Fixed at True here, so the layer always reports that it uses its parent's source filename.
    ''' </summary>
    Private _UsesParentSourceFilename As Boolean = True
    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean
        Get
            Return _UsesParentSourceFilename
        End Get
    End Property

    ''' <summary>
    ''' Fixed at True here, so edit requests are always reported as forwarded to the parent layer.
    ''' </summary>
    Private _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on every read from LayerName, so renaming the layer changes the group path it
    ''' reports.
    ''' </summary>
    Public Overrides ReadOnly Property HDFGroup As String
        Get
            Return "/Modifications/" & LayerName
        End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New(lyrName As String)
        MyBase.New(lyrName)
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        ' Runs before the "Elevation Type" column is added, because that column is typed as
        ' ElevationModificationType; keep this order.
        ElevationModificationGroup.InitializeElevationModTypeSerializer()

        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Elevation Value", "Elevation Value", GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        ' Shown grayed out, unlike the two free-range columns; an empty cell here is read back as
        ' SetValue by GetElevationModificationType.
        AddManagedAttributeColumn("Elevation Type", "Elevation Type", GetType(ElevationModificationType), Nothing, DataColumnViewState.GrayedOut, False)
    End Sub

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        ContextMenuStrip.Items.Add("Move Priority Up",
                                   Nothing,
                                   Sub(ob As Object, ev As EventArgs)
                                       ' The layer moves only when EnsureCanEditPriority(Me)
                                       ' returns True; otherwise the click does nothing.
                                       If ElevationModificationGroup.EnsureCanEditPriority(Me) Then
                                           SharedData.RasMapper.LayerMove(Me, RASMapper.MoveAction.Up)
                                       End If
                                   End Sub)
        ContextMenuStrip.Items.Add("Move Priority Down",
                                   Nothing,
                                   Sub(ob As Object, ev As EventArgs)
                                       If ElevationModificationGroup.EnsureCanEditPriority(Me) Then
                                           SharedData.RasMapper.LayerMove(Me, RASMapper.MoveAction.Down)
                                       End If
                                   End Sub)
    End Sub

    ''' <summary>
    ''' Walks up the tree from this node and returns the first TerrainLayer ancestor. At the root
    ''' the parent is Nothing, the TypeOf test fails and the loop ends, so the base lookup decides.
    ''' </summary>
    Protected Overrides Function GetAssociatedTerrainLayer() As TerrainLayer
        ' First look to the parent group
        ' We do this because the TerrainLayer may not exist yet. Tree hasn't been built.
        Dim _node As TreeNode = CType(Me, TreeNode)
        Do While _node IsNot Nothing
            _node = _node.Parent
            If TypeOf _node Is TerrainLayer Then Return DirectCast(_node, TerrainLayer)
        Loop

        ' else let the base class determine it.
        Return MyBase.GetAssociatedTerrainLayer()
    End Function

    ''' <summary>
    ''' Piers are applied one after another into values in place, so a later pier's replacement sees
    ''' cells already changed by earlier piers. Each cell is addressed through raster.CellIndex.
    ''' </summary>
    Public Sub ObstructRaster(raster As RasterM, values() As Single) Implements IElevationModificationLayer.ObstructRaster
        If FeatureCount() = 0 Then Return
        For fid = 0 To FeatureCount() - 1
            Dim _currentPier As Pier = Pier(fid)
            Dim elevModVal As Single = GetElevationModificationValue(fid)
            If Single.IsNaN(elevModVal) Then Continue For
            Dim elevModType As ElevationModificationType = GetElevationModificationType(fid)
            Dim _pierBbox As Extent = _currentPier.ModificationBoundingBox.GetExtent()
            ' Piers whose extent misses the raster are skipped before any per-cell work.
            If Not raster.Overlaps(_pierBbox) Then Continue For

            ' cellCenters holds one entry per cell of this range, filled row by row, so the index
            ' i matches (row, col) in the final loop. For rows 10 to 11 and cols 5 to 7 there are
            ' 6 entries, and cell (11, 6) is i = 1*3 + 1 = 4.
            Dim _rowColRange As RowColRangeM = raster.RowColRange(_pierBbox, True)
            Dim cellCenters(_rowColRange.Width * _rowColRange.Height - 1) As PointF
            Dim _overlapsTopCap As Boolean = False
            Dim _overlapsBottomCap As Boolean = False
            Dim _overlapsBody As Boolean = False

            Dim i As Integer = 0

            If _currentPier.TopCap IsNot Nothing Then
                Dim _topBbox As Extent = _currentPier.TopCap.ModificationBoundingBox.GetExtent()
                If raster.Overlaps(_topBbox) Then
                    _overlapsTopCap = True
                    If TypeOf _currentPier.TopCap Is Ellipse Then
                        i = 0
                        For row As Integer = _rowColRange.MinRow To _rowColRange.MaxRow
                            For col As Integer = _rowColRange.MinCol To _rowColRange.MaxCol
                                Dim ptm As PointM = raster.CellCenter(row, col)
                                cellCenters(i) = New PointF(ptm.X, ptm.Y)
                                i += 1
                            Next
                        Next
                        ' Every cell center in the range is rotated about the top cap's center by
                        ' its AngleRotation. These rotated copies, not the raw centers, are what
                        ' ContainsRotatedPt later receives as its second point.
                        Utility.Math.SmartRotatePoints(_currentPier.TopCap.AngleRotation, New PointF(_currentPier.TopCap.Center.X, _currentPier.TopCap.Center.Y), cellCenters)
                    End If
                End If
            End If

            If _currentPier.BottomCap IsNot Nothing Then
                Dim _bottomBbox As Extent = _currentPier.BottomCap.ModificationBoundingBox.GetExtent()
                If raster.Overlaps(_bottomBbox) Then
                    _overlapsBottomCap = True
                    If TypeOf _currentPier.BottomCap Is Ellipse Then
                        ' The bottom cap's rotation is used only when the top cap is not an
                        ' overlapping ellipse. When both caps are overlapping ellipses, the
                        ' centers stay rotated about the top cap. When neither cap is an ellipse,
                        ' cellCenters keeps its default zero points.
                        If Not TypeOf _currentPier.TopCap Is Ellipse OrElse Not _overlapsTopCap Then
                            i = 0
                            For row As Integer = _rowColRange.MinRow To _rowColRange.MaxRow
                                For col As Integer = _rowColRange.MinCol To _rowColRange.MaxCol
                                    Dim ptm As PointM = raster.CellCenter(row, col)
                                    cellCenters(i) = New PointF(ptm.X, ptm.Y)
                                    i += 1
                                Next
                            Next
                            Utility.Math.SmartRotatePoints(_currentPier.BottomCap.AngleRotation, New PointF(_currentPier.BottomCap.Center.X, _currentPier.BottomCap.Center.Y), cellCenters)
                        End If
                    End If
                End If
            End If

            If _currentPier.Body IsNot Nothing Then
                ' The body's overlap flag is set from its own extent, like the caps, and all three
                ' flags go to ContainsRotatedPt.
                _overlapsBody = raster.Overlaps(_currentPier.Body.ModificationBoundingBox.GetExtent())
            End If

            i = 0
            For row As Integer = _rowColRange.MinRow To _rowColRange.MaxRow
                For col As Integer = _rowColRange.MinCol To _rowColRange.MaxCol
                    Dim cellCenter As New PointM(cellCenters(i).X, cellCenters(i).Y)
                    ' The containment test gets the raw cell center, the rotated center of the
                    ' same cell, and the three overlap flags.
                    If _currentPier.ContainsRotatedPt(raster.CellCenter(row, col), cellCenter, _overlapsBody, _overlapsTopCap, _overlapsBottomCap) Then
                        Dim idx As Integer = raster.CellIndex(row, col)
                        values(idx) = ElevationModificationGroup.GetReplacementValue(values(idx), elevModType, elevModVal)
                    End If
                    i += 1
                Next
            Next
        Next
    End Sub

    Public Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
        If FeatureCount() = 0 Then Return

        ' One bit per profile records whether it has been sorted by station. Each profile is then
        ' sorted at most once, and only when some pier's extent overlaps its polyline.
        Dim _sortStatus As New BitArray(profiles.Count)

        For fid As Integer = 0 To FeatureCount() - 1
            Dim _currentPier As Pier = Pier(fid)
            If Not RasMapperLib.Pier.IsValid(_currentPier) Then Continue For
            Dim elevModType As ElevationModificationType = GetElevationModificationType(fid)
            Dim elevModVal As Single = GetElevationModificationValue(fid)
            If Single.IsNaN(elevModVal) Then Continue For
            Dim _pierBbox As Extent = _currentPier.ModificationBoundingBox.GetExtent()

            ' Polylines and profiles are paired by index, so profiles must follow the same order
            ' and hold at least as many entries.
            For i As Integer = 0 To polylines.Count - 1

                Dim _pline As Polyline = polylines(i)
                If Not _pierBbox.Overlaps(_pline) Then Continue For
                Dim _prof As Profile = profiles(i)

                ' The polyline length is passed with every station range to
                ' ReplaceProfileSubsection.
                Dim _len As Single = _pline.Length

                If Not _sortStatus(i) Then
                    _prof.SortByStation()
                    _sortStatus(i) = True
                End If

                'Modify full profile
                If _currentPier.Contains(_pline) Then
                    ElevationModificationGroup.ReplaceProfileSubsection(_prof, _len, 0, _len, elevModType, elevModVal)
                    profiles(i) = _prof
                Else
                    'Modify portions
                    Dim _containedSubsegments As List(Of Tuple(Of Double, Double)) = _currentPier.GetContainedSubsegments(_pline)
                    If _containedSubsegments.IsNullOrEmpty() Then Continue For

                    For j As Integer = 0 To _containedSubsegments.Count - 1
                        Dim tup As Tuple(Of Double, Double) = _containedSubsegments(j)
                        ElevationModificationGroup.ReplaceProfileSubsection(_prof, _len, tup.Item1, tup.Item2, elevModType, elevModVal)
                        profiles(i) = _prof
                    Next
                End If
            Next
        Next
    End Sub

    Public Sub ObstructPoints(points As IPoints, valuesPerPoint() As Single, pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
        If FeatureCount() = 0 Then Return
    End Sub

#Region "Class-Specific methods"

    Public Function GetElevationModificationValue(fid As Integer) As Single
        ' A missing value comes back as NaN, which both Obstruct methods treat as a signal to skip
        ' the feature.
        Return FeatureTable.GetSingle(fid, "Elevation Value", Single.NaN)
    End Function

    Public Sub SetElevationModificationValue(fid As Integer, value As Single)
        FeatureRow(fid)("Elevation Value") = value
    End Sub

    Public Function GetElevationModificationType(fid As Integer) As ElevationModificationType
        Dim _type As Object = FeatureRow(fid)("Elevation Type")
        ' An unset type defaults to SetValue; any other stored value is converted from its integer
        ' form to the enum.
        If _type Is Nothing OrElse IsDBNull(_type) Then Return ElevationModificationType.SetValue
        Return CInt(_type)
    End Function

    Public Sub SetElevationModificationType(fid As Integer, modType As ElevationModificationType)
        ' Writes the enum into the feature row, where GetElevationModificationType reads it back
        ' through CInt.
        FeatureRow(fid)("Elevation Type") = modType
    End Sub

#End Region

    Public Overrides Function GetFeatureEditor() As FeatureEditor
        ' Features of this layer are edited with a PierElevationFeatureEditor bound to this layer.
        Return New PierElevationFeatureEditor(Me)
    End Function

#End Region

End Class
