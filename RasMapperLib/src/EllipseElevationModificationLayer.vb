' Holds ellipse features that change terrain elevations inside their outline, as a member of an
' elevation modification group whose HDF path prefixes this layer's group. Each ellipse carries an
' Elevation Value and an Elevation Type, and an ellipse with an empty value is skipped.
' ObstructRaster rewrites raster cell values inside each ellipse, and ObstructProfiles rewrites
' profiles whose polylines cross one; both use the group's shared replacement rules in feature
' order, so a later ellipse works on values already changed by earlier ones. Priority moves pass
' the group's check before the layer is moved.
Imports System.ComponentModel
Imports System.Drawing
Imports Utility.Extensions

Public Class EllipseElevationModificationLayer : Inherits EllipseFeatureLayer : Implements IElevationModificationLayer

    Overrides ReadOnly Property CanMoveToAnotherLevel() As Boolean = False
    Overrides ReadOnly Property CanMoveWithinLevel() As Boolean = False
    ''' <summary>
    ''' Renaming and removal are offered only while the layer is being edited.
    ''' </summary>
    Overrides ReadOnly Property CanRename As Boolean
        Get
            If Not IsEditing Then Return False
            Return True
        End Get
    End Property

    Overrides ReadOnly Property CanRemove As Boolean
        Get
            'Hide remove button to prevent directly editing the layer
            If IsEditing Then Return True
            Return False
        End Get
    End Property
    Overrides ReadOnly Property UsesParentSourceFilename As Boolean = True
    Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    ''' <summary>
    ''' Built from the layer name on every read, so renaming the layer changes the group path
    ''' returned.
    ''' </summary>
    Public Overrides ReadOnly Property HDFGroup As String
        Get
            Return ElevationModificationGroup.HDFModificationGroup & "/" & LayerName
        End Get
    End Property

    Public Sub New(lyrName As String)
        MyBase.New(lyrName)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        ' Runs before the Elevation Type column, which holds ElevationModificationType values, is
        ' added.
        ElevationModificationGroup.InitializeElevationModTypeSerializer()

        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Elevation Value", "Elevation Value", GetType(Single), Nothing, DataColumnViewState.FreeRange, False)

        ' Shown grayed out in the table rather than freely editable.
        AddManagedAttributeColumn("Elevation Type", "Elevation Type", GetType(ElevationModificationType), Nothing, DataColumnViewState.GrayedOut, False)
    End Sub

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        ' Each priority move happens only if the group's EnsureCanEditPriority check returns True.
        ContextMenuStrip.Items.Add("Move Priority Up", Nothing, Sub(ob As Object, ev As EventArgs)
                                                                    If ElevationModificationGroup.EnsureCanEditPriority(Me) Then SharedData.RasMapper.LayerMove(Me, RASMapper.MoveAction.Up)
                                                                End Sub)
        ContextMenuStrip.Items.Add("Move Priority Down", Nothing, Sub(ob As Object, ev As EventArgs)
                                                                      If ElevationModificationGroup.EnsureCanEditPriority(Me) Then SharedData.RasMapper.LayerMove(Me, RASMapper.MoveAction.Down)
                                                                  End Sub)
    End Sub

    Protected Overrides Function GetAssociatedTerrainLayer() As TerrainLayer
        ' Walks up the tree starting at the parent, so this node is never tested, and returns the
        ' first TerrainLayer ancestor; with none, the base class decides.
        Dim nd As System.Windows.Forms.TreeNode = Me
        While nd IsNot Nothing
            nd = nd.Parent
            Dim tn = TryCast(nd, TerrainLayer)
            If tn IsNot Nothing Then Return tn
        End While
        Return MyBase.GetAssociatedTerrainLayer()
    End Function

    Public Sub ObstructRaster(raster As RasterM, values As Single()) Implements IElevationModificationLayer.ObstructRaster
        If FeatureCount = 0 Then Return
        For ellipseIndex = 0 To FeatureCount - 1
            Dim ellip = Ellipse(ellipseIndex)
            Dim w = ellip.RadiusX
            Dim hM = ellip.RadiusY
            Dim val = GetElevationModificationValue(ellipseIndex)
            If Single.IsNaN(val) Then Continue For
            Dim method As ElevationModificationType = GetElevationModificationType(ellipseIndex)
            Dim ext = ellip.ModificationBoundingBox.GetExtent
            If Not raster.Overlaps(ext) Then Continue For
            ' Cells covered by the ellipse's bounding extent; the two loops below must visit them
            ' in the same row-major order so ai pairs each cell with its rotated point.
            Dim rng = raster.RowColRange(ext, True)
            ' One slot per cell, e.g. 3 rows by 4 columns gives 12 points indexed 0 to 11.
            Dim rotatedPts(rng.Width * rng.Height - 1) As PointF
            Dim ai = 0
            For i = rng.MinRow To rng.MaxRow
                For j = rng.MinCol To rng.MaxCol
                    Dim xy = raster.CellCenter(i, j)
                    rotatedPts(ai) = New PointF(CSng(xy.X), CSng(xy.Y))
                    ai += 1
                Next
            Next
            ' Rotates every cell center about the ellipse center by the ellipse's rotation angle;
            ' the array is read back afterwards as the rotated centers.
            Utility.Math.SmartRotatePoints(CSng(ellip.AngleRotation), New PointF(CSng(ellip.Center.X), CSng(ellip.Center.Y)), rotatedPts)
            ai = 0
            For i = rng.MinRow To rng.MaxRow
                For j = rng.MinCol To rng.MaxCol
                    Dim indx = raster.CellIndex(i, j)
                    Dim ptM As New PointM(rotatedPts(ai).X, rotatedPts(ai).Y)
                    If ellip.ContainsRotatedPt(raster.CellCenter(i, j), ptM) Then
                        ' The new value depends on the current cell value, the ellipse's type and
                        ' its value, so overlapping ellipses build on each other.
                        values(indx) = ElevationModificationGroup.GetReplacementValue(values(indx), method, val)
                    End If
                    ai += 1
                Next
            Next
        Next
    End Sub

    Public Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
        If FeatureCount = 0 Then Return
        ' One bit per profile marks it as sorted by station, so each profile is sorted at most
        ' once, and only when some ellipse's extent overlaps its polyline.
        Dim bits As New BitArray(profiles.Count)
        For ellipseIndex = 0 To FeatureCount - 1
            Dim ellip = Ellipse(ellipseIndex)
            If RasMapperLib.Ellipse.IsValid(ellip) Then
                Dim method As ElevationModificationType = GetElevationModificationType(ellipseIndex)
                Dim val = GetElevationModificationValue(ellipseIndex)
                If Single.IsNaN(val) Then Continue For
                Dim ext = ellip.ModificationBoundingBox.GetExtent
                For i = 0 To polylines.Count - 1
                    Dim ln = polylines(i)
                    If Not ext.Overlaps(ln) Then Continue For
                    Dim profile = profiles(i)
                    Dim profileLength = CSng(ln.Length)
                    If Not bits(i) Then
                        profile.SortByStation()
                        bits(i) = True
                    End If
                    ' A polyline wholly inside the ellipse has its full station range, 0 to its
                    ' length, replaced.
                    If ellip.Contains(ln) Then
                        ElevationModificationGroup.ReplaceProfileSubsection(profile, profileLength, 0, profileLength, method, val)
                        profiles(i) = profile
                    Else
                        ' Otherwise the two values of each contained piece are passed as the start
                        ' and end of a replaced subsection; no pieces leaves the profile
                        ' unchanged.
                        Dim list = ellip.GetContainedSubsegments(ln)
                        If list.IsNullOrEmpty Then
                            Continue For
                        End If
                        For ii = 0 To list.Count - 1
                            Dim segment = list(ii)
                            ElevationModificationGroup.ReplaceProfileSubsection(profile, profileLength, segment.Item1, segment.Item2, method, val)
                            profiles(i) = profile
                        Next
                    End If
                Next
            End If
        Next
    End Sub


    Public Sub ObstructPoints(points As IPoints, valuesPerPoint As Single(), pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
        If (FeatureCount = 0) Then Return

    End Sub

    Public Function GetElevationModificationValue(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, "Elevation Value", Single.NaN)
    End Function

    Public Sub SetElevationModificationValue(fid As Integer, value As Single)
        FeatureRow(fid)("Elevation Value") = value
    End Sub

    Public Function GetElevationModificationType(fid As Integer) As ElevationModificationType
        Dim val = FeatureRow(fid).Item("Elevation Type")
        ' An empty cell reads as SetValue; stored values are integers cast to the enum.
        If val Is Nothing OrElse IsDBNull(val) Then Return ElevationModificationType.SetValue
        Return CType(CInt(val), ElevationModificationType)
    End Function

    Public Sub SetElevationModificationType(fid As Integer, modType As ElevationModificationType)
        FeatureRow(fid).Item("Elevation Type") = modType
    End Sub

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EditLayers.EllipseElevationFeatureEditor(Me)
    End Function

End Class
