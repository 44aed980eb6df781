Imports System.Data
Imports System.Linq
Imports System.Drawing
Imports RasMapperLib.EditLayers

''' <summary>
''' Layer of 2D mesh computation points. Any feature change is passed to the geometry's 2D flow area
''' so it knows its mesh inputs changed.
''' </summary>
Public Class MeshPointLayer
    Inherits MultiPointFeatureLayer
    Implements IGeometryLayer

    Private _HDFGroupName As String = "Geometry/2D Flow Areas"
    Public Overrides Property SimpleFeatureTypeName As String = "Computation Points"
    Private _Geometry As RASGeometry

    Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return _HDFGroupName
        End Get
    End Property

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Computation Points"
        End Get
    End Property

    ''' <summary>
    ''' The geometry must not be Nothing; its source file also becomes the layer's file.
    ''' </summary>
    Sub New(ByVal geometry As RASGeometry)
        MyBase.New("Computation Points", geometry.SourceFilename)
        Me._Geometry = geometry
    End Sub

    ''' <summary>
    ''' Whole-feature changes ask for a full mesh input refresh. Point-level edits pass just the
    ''' affected points.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            Me.Geometry.D2FlowArea.NotifyMeshInputsChanged()
        ElseIf args.ChangeType = FeatureChangedType.FeatureModified Then
            ' A FeatureID change with no sub-feature detail refreshes everything once and returns,
            ' since later indices would add nothing.
            For Each fid In args.FeatureIndicesChanged
                Dim pts = Me.Points(fid)
                If args.SubFeatureChanged Is Nothing Then
                    Me.Geometry.D2FlowArea.NotifyMeshInputsChanged()
                    Return
                ElseIf args.SubFeatureChanged.ChangeType = FeatureChangedType.FeatureAdded Then
                    ' The Select is deferred, so pts is read by index only when the notification
                    ' enumerates it.
                    Me.Geometry.D2FlowArea.NotifyMeshInputsChanged(args.SubFeatureChanged.FeatureIndicesChanged.Select(Function(ptIdx As Integer) pts(ptIdx)))
                ElseIf args.SubFeatureChanged.ChangeType = FeatureChangedType.FeatureModified Then
                    Me.Geometry.D2FlowArea.NotifyMeshInputsChanged(args.SubFeatureChanged.FeatureIndicesChanged.Select(Function(ptIdx As Integer) pts(ptIdx)))
                Else
                    ' The remaining sub-feature changes are reported through the deleted points,
                    ' because their indices no longer exist.
                    Me.Geometry.D2FlowArea.NotifyMeshInputsChanged(args.SubFeatureChanged.FeaturesDeleted.Select(Function(deletedFeature) TryCast(deletedFeature, Point).PointM()))
                End If
            Next 'fid in feature indices changed
        Else
            Me.Geometry.D2FlowArea.NotifyMeshInputsChanged()
        End If
    End Sub

    Public Overrides Sub PlotLayer(plot As RasMapperLib.Plot, g As System.Drawing.Graphics)
        Me.DrawBaseBitmap(plot, g, False)
    End Sub

    ''' <summary>
    ''' Selected points are drawn over the base only when the base drew individual points; after a
    ''' fill there is nothing to overlay.
    ''' </summary>
    Public Overrides Sub PlotSelectedFeatures(ByVal plot As RasMapperLib.Plot, ByVal g As System.Drawing.Graphics)
        Dim wasFilled As Boolean = False
        'lines don't need to be redrawn - they're the same
        Me.DrawBaseBitmap(plot, g, False, , wasFilled)

        'Only draw selected symbols if the base bitmap was not filled
        If Not wasFilled Then
            If Me.FeatureCount = 0 OrElse Me.SelectedFeatures.Count = 0 Then Return
            Dim r = plot.Raster
            r.ComputeExtent()
            If Not (r.Overlaps(Me.Extent)) Then Return

            'plot the selected features on top
            For Each sf In Me.SelectedFeatures
                ' Skips selections whose FID no longer falls inside the feature table.
                If sf.FID < 0 OrElse sf.FID >= Me.FeatureCount Then Continue For    'Sanity check
                Dim pts = Points(sf.FID)
                If pts Is Nothing OrElse pts.Count = 0 OrElse Not sf.IsOpen Then Continue For
                pts.PlotSubset(plot, g, Symbology.GetSelectedSymbology, sf.SelectedPoints)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Without a spatial index nothing is drawn. When at least 15000 points may be in view,
    ''' RenderPointFiller runs for every feature instead of drawing points, and wasFilled is set.
    ''' </summary>
    Private Sub DrawBaseBitmap(plot As Plot, g As Graphics, skipIfSelected As Boolean, Optional overrideSymbology As Symbology = Nothing, Optional ByRef wasFilled As Boolean = False)
        If FeatureCount = 0 Then Return

        If overrideSymbology Is Nothing Then overrideSymbology = Me.Symbology

        Dim ext = plot.Raster.ComputeExtent()
        Dim spIdx = EnsureMultipointSpatialIndex()

        If spIdx IsNot Nothing Then
            Dim inBinsX As List(Of Integer) = Nothing, inBinsY As List(Of Integer) = Nothing
            spIdx.GetBinRange(ext, inBinsX, inBinsY)
            Dim accumPoints As Integer = 0
            ' Whole X bin counts give a high estimate. Only below the limit is it refined with Y
            ' bins.
            For Each idxX In inBinsX
                accumPoints += spIdx.Bins(idxX).Count
            Next

            'Try to determine how many points there actually are
            'The count above is a worst case situation, but not plotting the whole set may make it a better estimate.
            If accumPoints < 15000 Then
                For Each iy In inBinsY
                    Dim binExt = spIdx.Raster.CellExtent(iy)
                    Dim binViewExt = binExt.IntersectionXY(ext)
                    ' For example, a 100 x 100 bin whose visible part is 50 x 40 gives 0.2, so a
                    ' bin holding 500 points adds 100.
                    Dim overlapFraction As Double = (binViewExt.Width * binViewExt.Height) / (binExt.Width * binExt.Height)
                    accumPoints += CInt(spIdx.Bins(iy).Count * overlapFraction)
                    'There will always be at least one row of bins, so we can break out as soon as we are over 15000
                    If accumPoints >= 15000 Then Exit For
                Next
            End If

            'Fill the polygons if there aren't too many in view
            If accumPoints >= 15000 Then
                For fid As Integer = 0 To Me.FeatureCount - 1
                    Dim pts = Me.Points(fid)
                    Me.RenderPointFiller(plot, g, pts)
                Next
                wasFilled = True
                Return
            End If
        Else
            Return
        End If

        Dim selFeature = SelectedFeatures.GetFirstOpenFeature
        Dim selPoints As IEnumerable(Of Integer) = Nothing
        If selFeature IsNot Nothing Then
            selPoints = selFeature.SelectedPoints
        End If

        'Render with selected subset excluded
        If skipIfSelected AndAlso selFeature IsNot Nothing Then Exit Sub

        'Render all points normally
        For fid As Integer = 0 To Me.FeatureCount - 1
            Dim pts = Me.Points(fid)

            ' Only the first open selected feature has its selected points left out, so the
            ' selection overlay can draw them.
            If selFeature IsNot Nothing AndAlso selPoints IsNot Nothing AndAlso fid = selFeature.FID Then
                'Just plot the part of this that is not selected
                pts.PlotWithoutSubset(plot, g, overrideSymbology, selPoints)
            Else
                'Clip all existing lines to the plot extent and then draw them
                pts.PlotFeature(plot, g, overrideSymbology, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' This override draws nothing, so the fill path leaves the view empty for this layer.
    ''' </summary>
    Protected Overrides Sub RenderPointFiller(plot As Plot, g As Graphics, pts As Points)
        Return
    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        HDF5Storage.ReadMultipointFeatures(Me, hr, Me.HDFGroupName & "/Cell")
    End Sub

    ''' <summary>
    ''' Writes one point feature per mesh perimeter, in perimeter order. Each holds every point from
    ''' any feature that lies inside that perimeter's development TIN. A point inside two perimeters
    ''' is written twice, and a perimeter with no points gets an empty feature. The stored set
    ''' therefore does not follow the in-memory feature split.
    ''' </summary>
    Public Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        hw.CreateGroup(HDFGroupName)

        '2020.01.29 - Since we allow multiple Cell point sets per 2D area, we'll add back the 
        'old-style larger datasets to each mesh perimeter/area (note, old-style is where a new fid was not added
        'when the Cell points were added to an existing polygon.
        'This should re-create older versions that didn't support multiple Cell polygons
        Dim mpGlobal As New MultiPointFeatureLayer("")
        Dim mpPerimeterLayer = Geometry.MeshPerimeters
        For colPoly = 0 To mpPerimeterLayer.FeatureCount - 1
            Dim devTin = mpPerimeterLayer.GetDevelopmentTin(colPoly)
            Dim newPts = New PointMs()
            For fid = 0 To Me.FeatureCount - 1
                Dim dataPoints = Points(fid)
                For ptIdx = 0 To dataPoints.Count - 1
                    Dim dpt = dataPoints.PointM(ptIdx)
                    If devTin.ContainsPoint(dpt) Then
                        newPts.Add(dpt)
                    End If
                Next
            Next
            mpGlobal.AddFeature(New Points(newPts))
        Next colPoly
        ' This path matches the one HDFLoadFeatureTable reads.
        HDF5Storage.WriteMultiPointFeatures(mpGlobal, hw, Me.HDFGroupName & "/Cell")
    End Sub

    ''' <summary>
    ''' Only feature 0 is edited. An empty layer yields an empty point set rather than Nothing.
    ''' </summary>
    Public Function GetMeshEditingPoints() As Points
        Dim pointCount = Me.FeatureCount
        If pointCount = 0 Then Return New Points(New PointM() {})
        Return Me.Points(0)
    End Function

    Public Overrides Function GetFeatureEditor() As FeatureEditor
        Return New MeshPointEditor(Me)
    End Function
End Class
