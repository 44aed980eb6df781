''' <summary>
''' Map Layers > Map Data Layers > Create New RAS Layer > "Manning's n Polygon Layer", whose name
''' prompt the user cancels.
''' </summary>
<Collection("Window")>
Public Class NewManningsLayerTests

    <Fact>
    Public Sub CancellingTheNamePromptCreatesNoLayer()
        Dim dir = NewFolder()
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       WhenShown(Function(f) f.Controls.OfType(Of TextBox)().Any(), Sub(dlg) Button(dlg, "Cancel").PerformClick())
                       ContextItem(form.MapLayersGroup, "Map Data Layers", "Create New RAS Layer", "Manning's n Polygon Layer").PerformClick()
                       Assert.Empty(form.MapLayersGroup.Nodes)
                   End Sub)
    End Sub
End Class
