' Holds AffineFeature objects and supports their interactive editing. It draws selected features
' with a faint selection fill and, when a feature is flagged, its modification bounding box. It
' also answers handle hit tests on that box for the editor. Whenever features change other than by
' deletion, each changed feature's bounding box is rebuilt around its center, so the handles track
' the edited geometry. Feature access goes through DirectCast or CType, so a stored feature of
' another type makes AffineFeature or Item throw.
Imports Utility.Geospatial

Public Class AffineFeatureLayer
    Inherits FeatureLayer
    Public Sub New(name As String)
        MyBase.New(name)
    End Sub 'New
    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub 'New
    Public Sub New(name As String, useFeatureTable As DataTable)
        MyBase.New(name, useFeatureTable)
    End Sub 'New
    Public Overrides Sub PlotSelectedFeatures(plot As Plot, g As Graphics)
        FeatureTable()
        Dim r As RasterM = plot.Raster
        If (SelectedFeatures.Count <> 0) Then
            If (r.Overlaps(Me.Extent)) Then
                Dim selSym As Symbology = Symbology.GetSelectedSymbology()
                Dim selFillColor As Color = selSym.PolygonBrushColor
                ' An alpha of 10 out of 255 keeps the selection hue but makes the fill almost
                ' transparent, so the underlying map stays visible through selected features.
                Dim selLineColor As Color = System.Drawing.Color.FromArgb(10, selFillColor.R, selFillColor.G, selFillColor.B)
                Dim selBrush As Symbology = selSym.GetModifiedPolyBrush(New SolidBrush(selLineColor))
                For Each fSel As SelectedFeature In Me.SelectedFeatures
                    ' Selected FIDs outside 0 to FeatureCount - 1 are skipped rather than raising
                    ' an index error.
                    If (fSel.FID >= 0 AndAlso Me.FeatureCount > fSel.FID) Then
                        Dim ft As AffineFeature = Me.AffineFeature(fSel.FID)
                        If (ft IsNot Nothing) Then
                            ' An open feature gets the edit symbology and no bounding box, while
                            ' the others get the faint fill and, if flagged, the box.
                            If (fSel.IsOpen) Then
                                '... It's being edited by another layer so don't show it selected here or it won't be editable
                                ft.PlotGraphic(plot.Raster, g, SharedData.EditSymbology)
                            Else
                                ft.PlotGraphic(plot.Raster, g, selBrush)
                                If ft.CanDrawModificationBoundingBox Then
                                    ft.PlotModificationBoundingBox(plot.Raster, g)
                                End If
                            End If
                        End If
                    End If
                Next
                ' The editor's selected-feature options are drawn once after the loop, and only
                ' when the layer has an editor.
                Me.FeatureEditor?.RenderSelectedFeatureOptions(r, g)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 for no hit, 9 for the rotation point, or the index of a bounding-box vertex
    ''' within dist. The rotation point is tested first, so it wins where it lies close to a vertex.
    ''' The spatial index only narrows the candidates; each one is confirmed with CloseTo, and the
    ''' first match in the index's order is returned.
    ''' </summary>
    Public Overridable Function SpatialQueryModificationBoundingBox(fid As Integer, pt As PointM, dist As Double) As Integer
        If Not Me.AffineFeature(fid).UseModificationBoundingBox Then
            Return -1
        End If
        Dim aFt As AffineFeature = Me.AffineFeature(fid)
        Dim boundBox As Polyline = aFt.ModificationBoundingBox
        If (boundBox Is Nothing) Then
            Return -1
        End If
        If (boundBox.Count = 0) Then
            Return -1
        End If

        Dim rpt = aFt.MMBBRotationPoint
        If rpt.CloseTo(pt, dist) Then
            Return 9
        End If

        Dim spIndex As SpatialIndex(Of Integer) = boundBox.GetPointSpatialIndex()
        If spIndex Is Nothing Then
            Return -1
        End If
        Dim indices As List(Of Integer) = spIndex.GetElements(pt.X, pt.Y, dist, True)
        For Each pointIndex As Integer In indices
            Dim pointHit As PointM = boundBox.PointM(pointIndex)
            If (pointHit.CloseTo(pt, dist)) Then
                Return pointIndex
            End If
        Next
        Return -1
    End Function

    Public Function AffineFeature(fid As Integer) As AffineFeature
        Return DirectCast(Me.Feature(fid), AffineFeature)
    End Function
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' Deletions are skipped; for every other change type, each listed fid has its bounding box
        ' rebuilt around its current Center.
        If (args.ChangeType <> FeatureChangedType.FeatureDeleted) Then
            For Each fid As Integer In args.FeatureIndicesChanged
                Me.AffineFeature(fid).MakeModificationBoundingBox(Me.AffineFeature(fid).Center)
            Next
        End If
    End Sub
    Public Function GetAngleRotation(fid As Integer) As Double
        Return Me.AffineFeature(fid).AngleRotation
    End Function
    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return (New Type() {
        GetType(AffineFeature)}) _
        .ToList()
    End Function
    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return Nothing
    End Function
    Public Shadows Function AddFeature(afFeature As AffineFeature) As System.Data.DataRow
        Return MyBase.AddFeature(afFeature)
    End Function
    ''' <summary>
    ''' Hides the base indexer and returns the feature cast to Ellipse, which throws if the stored
    ''' affine feature is not an Ellipse.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal index As Integer) As Ellipse
        Get
            Return CType(CObj(Me.AffineFeature(index)), Ellipse)
        End Get
    End Property
End Class
