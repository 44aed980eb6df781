''' <summary>
''' The "3D KML Export" dialog of an inundation boundary map: the plan made by PlanFile opened in
''' the main window as ResultsMapTests opens it, its Depth map stored as a boundary polygon.
''' </summary>
<Collection("Window")>
Public Class KmlExportTests

    ''' <summary>
    ''' The Depth map as an inundation boundary whose stored polygon is a 60 by 60 square over the
    ''' 2D area (the dialog estimates its first cell size only for an area of 2500 or more).
    ''' </summary>
    Private Shared Function Boundary() As RASResultsMap
        Dim depth = ResultsMapTests.Map(ResultsMapTests.OpenPlan(), "Depth")
        depth.OutputMode = Mapping.OutputModes.StoredPolygonSpecifiedDepth
        Dim shapes As New PolygonFeatureLayer
        shapes.AddFeature(New Polygon(New PointMs(New Double() {-20, -20, 40, 40}, New Double() {-20, 40, 40, -20})))
        Directory.CreateDirectory(Path.GetDirectoryName(depth.SHPFilename))
        Assert.True(ShapefileStorage.WriteShapefile(shapes, depth.SHPFilename))
        depth.ClearFeatureTable()
        Return depth
    End Function

    ''' <summary>A cell size of zero or of text (its box drawn red) stops OK: the dialog stays open and writes nothing.</summary>
    <Fact>
    Public Sub OkWithABadCellSizeExportsNothing()
        Window.Run(Sub()
                       Dim dlg As New KMLExport(Boundary())
                       dlg.Show()
                       Dim folder = Path.GetDirectoryName(Find(Of TextBox)(dlg, "tbFilename").Text)
                       For Each size In {"0", "ten"}
                           Find(Of TextBox)(dlg, "tbCellSize").Text = size
                           Find(Of Button)(dlg, "btnOK").PerformClick()
                           Assert.True(dlg.Visible, size)
                       Next
                       Assert.Empty(Directory.GetFiles(folder, "*.km?"))
                   End Sub)
    End Sub

    ''' <summary>A layer that is not a results map is refused: its message answered, the dialog shown closes at once.</summary>
    <Fact>
    Public Sub ALayerNotAResultsMapClosesTheDialog()
        Window.Run(Sub()
                       Answer(Of Form)(Sub(box) box.Close(), Function(f) f.GetType().Name = "MessageBoxForm")
                       Dim dlg As New KMLExport(New PolygonFeatureLayer)
                       dlg.Show()
                       Assert.False(dlg.Visible)
                       Assert.True(dlg.IsDisposed)
                   End Sub)
    End Sub
End Class
