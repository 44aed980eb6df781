' Editor for the 2D flow area mesh layer that refuses opening, adding and editing features and
' draws no insertion, movement or add-new overlay. Instead it exposes shared actions: a mesh
' properties dialog and a recompute of out-of-date meshes. The shared functions take a geometry
' directly, so the perimeter editor reuses the recompute action. ComputeOutOfDateMeshes counts
' out-of-date meshes first and only computes and times the run when that count is nonzero.
Imports RASMapperLib.Mapping

Namespace EditLayers

    Public Class MeshEditor : Inherits FeatureEditor

        ''' <summary>
        ''' _Type and both capability flags keep their initial values, so Type is Nothing and the
        ''' editor reports it can't add or edit features.
        ''' </summary>
        Private _Type As Type = Nothing
        Private _CanAddNewFeatures As Boolean = False
        Private _CanEditExistingFeatures As Boolean = False

        Public Overrides ReadOnly Property Type As Type
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property CanAddNewFeatures As Boolean
            Get
                Return _CanAddNewFeatures
            End Get
        End Property

        Public Overrides ReadOnly Property CanEditExistingFeatures As Boolean
            Get
                Return _CanEditExistingFeatures
            End Get
        End Property

        Private _meshLayer As RASD2FlowArea

        Protected Overrides Function CanOpenFeature(selFt As SelectedFeature) As Boolean
            ' Returning False for every selection keeps any mesh feature from being opened in this
            ' editor.
            Return False
        End Function

        Public Sub New(meshLayer As RASD2FlowArea)
            MyBase.New(meshLayer)
            _meshLayer = meshLayer

            ' Redraw on feature changes is suppressed for this editor from construction on;
            ' nothing in this class turns it back on.
            Me.SupressFeatureChangedRedraw(True)

        End Sub

        Protected Overrides Sub RenderInsertionOverlay(raster As RasterM, g As Graphics)
            '' Do nothing
        End Sub

        Protected Overrides Sub RenderMovementOverlay(raster As RasterM, g As Graphics)
            '' Do nothing
        End Sub

        Protected Overrides Sub RenderAddNewOverlay(raster As RasterM, g As Graphics)
            '' Do nothing
        End Sub

        Public Overrides Function GetCustomActions() As List(Of CustomEditAction)
            ' Mesh actions are appended after whatever the base editor already provides.
            Dim rList = MyBase.GetCustomActions()
            rList.AddRange(GetAllMeshActions(_meshLayer.Geometry))
            Return rList
        End Function

        Public Shared Function GetAllMeshActions(g As RASGeometry) As List(Of CustomEditAction)
            Return New List(Of CustomEditAction) From {
                MeshEditor.Get2DEditorAction(g),
                MeshEditor.GetRecomputeEditAction(g)
            }
        End Function

        Public Shared Function GetRecomputeEditAction(g As RASGeometry) As CustomEditAction
            Return New CustomEditAction(My.Resources.MeshRecompute_16,
                                        "Recompute out-of-date Meshes",
                                        Sub()
                                            ComputeOutOfDateMeshes(g)
                                        End Sub)
        End Function

        Public Shared Function Get2DEditorAction(g As RASGeometry) As CustomEditAction
            Return New CustomEditAction(My.Resources.Edit_table_16,
                                        "Edit Mesh Properties",
                                        Sub()
                                            Using ed = New D2Editor(g, "")
                                                ed.ShowDialog()
                                            End Using
                                        End Sub)
        End Function

        Public Shared Sub ComputeOutOfDateMeshes(g As RASGeometry, Optional showProgress As Boolean = True)
            ' A null geometry makes this a no-op, matching GetNumberOutOfDateMeshes, which returns
            ' 0 for it.
            If g Is Nothing Then Exit Sub

            Dim d2flow = g.D2FlowArea
            Dim oodCount = GetNumberOutOfDateMeshes(g)
            If oodCount = 0 Then
                SharedData.ReportMessage("All meshes are already up-to-date.", False, False)
                Exit Sub
            End If

            Dim sw = Stopwatch.StartNew

            d2flow.ComputeOutOfDateMeshes(showProgress)

            sw.Stop()
            Dim meshStr = "mesh"
            If oodCount > 1 Then
                meshStr = "meshes"
            End If
            ' Elapsed milliseconds become seconds rounded to 3 places: 2 meshes taking 1534 ms
            ' report "2 meshes computed in 1.534s", while a count of 1 uses the singular "mesh".
            SharedData.ReportMessage(oodCount.ToString & " " & meshStr & " computed in " & (Math.Round(sw.ElapsedMilliseconds / 1000, 3)).ToString & "s", False, False)

        End Sub

        Public Shared Function GetNumberOutOfDateMeshes(g As RASGeometry) As Integer

            If g Is Nothing Then Return 0

            Dim d2flow = g.D2FlowArea
            Dim oodMeshes = d2flow.GetOutOfDateMeshes
            Return oodMeshes.Count

        End Function

    End Class

End Namespace
