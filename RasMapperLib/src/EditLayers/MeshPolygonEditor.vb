' Holds the shared behaviour of mesh polygon layers on top of the plain polygon editor. When a
' feature closes with a default name, the user is asked to name it. Deleting polygons can also
' remove the mesh points inside them, through PointGenerator. Subclasses can look up the
' MeshPointEditor of the same geometry to work on its points.
Imports RasMapperLib.EditLayers.EditOperations

Namespace EditLayers
    Public Class MeshPolygonEditor
        Inherits PolygonFeatureEditor

        Private ReadOnly _meshPolyLayer As MeshPolygonLayer

        Public Sub New(polyLayer As MeshPolygonLayer)
            MyBase.New(polyLayer)
            _meshPolyLayer = polyLayer
        End Sub

        Protected Overrides Function OnFeatureClosing(fid As Int32) As Boolean
            ' The base result is checked first. A False from the base is returned as is, and the
            ' name check runs only otherwise.
            Dim cancel = MyBase.OnFeatureClosing(fid)

            If cancel = False Then Return False

            ' Prompt if user wants to give poly a name.
            If _meshPolyLayer.GetIsDefaultName(fid) Then
                ' For a feature that still has its default name, the result of the naming prompt
                ' becomes the return value.
                Return _meshPolyLayer.PromptSetFeatureName(fid, "")
            End If

            Return True
        End Function

        Protected Overrides Sub OnUserTryDelete(operation As DeleteFeatures)
            MyBase.OnUserTryDelete(operation)

            ' Each feature in the deletion gets its own Yes/No prompt, so three deleted regions
            ' raise three dialogs.
            For Each fid In operation.CopySelectedFeatures().FIDs()
                DeletePointsPrompt(fid)
            Next
        End Sub

        Public Sub DeletePointsPrompt(fid As Int32)
            Dim dlgresult = MessageBox.Show("Would you like to delete the Mesh Cell Points within " & _meshPolyLayer.GetFeatureName(fid).InSingleQuotes() & "?", "Delete 2D Cells?", MessageBoxButtons.YesNo)
            If dlgresult <> Windows.Forms.DialogResult.Yes Then Return

            Dim poly = _meshPolyLayer.Polygon(fid)

            ' If the polygon fails IsValidPolygon, nothing is deleted, even when the user answered
            ' Yes.
            If Polygon.IsValidPolygon(poly) Then
                PointGenerator.DeletePoints(_meshPolyLayer.Geometry, poly)
            End If
        End Sub


        Protected Overridable Sub OnPointsGenerated(fid As Int32, cellsize As Single)

        End Sub

        ''' <summary>
        ''' Both lookup failures show a message and return False. On the first failure meshPtEditor
        ''' is not assigned. On the second it holds the Nothing that TryCast produced.
        ''' </summary>
        Protected Function TryGetMeshPointEditorPopup(ByRef meshPtEditor As MeshPointEditor) As Boolean
            Dim geom = _meshPolyLayer.Geometry
            Dim meshPointLayer = geom.MeshPoints

            If meshPointLayer Is Nothing Then
                MessageBox.Show("Error - no MeshPointLayer found.")
                Return False
            End If

            meshPtEditor = TryCast(meshPointLayer.FeatureEditor, MeshPointEditor)
            If meshPtEditor Is Nothing Then
                MessageBox.Show("Error generating points - no MeshPointEditor found.")
                Return False
            End If

            Return True
        End Function

    End Class
End Namespace
