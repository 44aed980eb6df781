' Junction names given through the junction's name prompt (RASJunction.SetJunctionNameByFID, as
' splitting a reach into a new junction asks for it) and checked by EnsureValidJunctionName.
<Collection("GDAL")>
Public Class JunctionNameTests

    ''' <summary>An empty geometry with one junction per name, 100 apart.</summary>
    Private Shared Function GeometryWithJunctions(ParamArray names As String()) As RasMapperLib.RASGeometry
        Dim geom = RasMapperLib.RASGeometry.CreateEmpty(Path.Combine(NewFolder(), "Project.g01.hdf"), "Creek", RasMapperLib.SharedData.EnumUnits.SIUnits)
        For i = 0 To names.Length - 1
            geom.Junctions.AddFeature(New RasMapperLib.Point(100 * i, 0))
            geom.Junctions.SetFeatureName(i, names(i))
        Next
        Return geom
    End Function

    <Fact>
    Public Sub AJunctionRenamedInThePromptTakesTheNewName()
        RunSta(Sub()
                   Dim geom = GeometryWithJunctions("Junction 1", "Junction 2")
                   FeatureEditorToolbarTests.WhenShown(Function(f) TypeOf f Is RasMapperLib.ShowPrompt,
                                                       Sub(dlg)
                                                           dlg.Controls.Find("tbResponse", True).Single().Text = "Confluence"
                                                           DirectCast(dlg.Controls.Find("btnOK", True).Single(), System.Windows.Forms.Button).PerformClick()
                                                       End Sub)
                   geom.Junctions.SetJunctionNameByFID(1)
                   Assert.Equal("Confluence", geom.Junctions.GetFeatureName(1))
                   Assert.Equal("Junction 1", geom.Junctions.GetFeatureName(0))
               End Sub)
    End Sub

    ''' <summary>A name cut to 16 characters that then equals another junction's name is replaced.</summary>
    <Fact>
    Public Sub ANameEqualToAnotherJunctionsOnceCutTo16CharactersIsReplaced()
        Dim geom = GeometryWithJunctions("Confluence Junct", "Junction 2")
        Dim valid As String = geom.Junctions.EnsureValidJunctionName("Confluence Junction West")
        Assert.NotEqual("Confluence Junct", valid)
        Assert.False(geom.Junctions.ContainsFeatureName(valid))
    End Sub
End Class
