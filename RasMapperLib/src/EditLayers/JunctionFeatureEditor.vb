' Point editor for the junction layer that blocks adding or editing junctions, sets the layer's
' Checked flag when a junction is added, and adds a layer menu command that recomputes junction
' distances across the river network.
Namespace EditLayers
    Public Class JunctionFeatureEditor : Inherits PointFeatureEditor

        Private _junction As RASJunction

        ''' <summary>
        ''' Both capability flags start False and nothing in this class changes them, so the
        ''' overridden properties report that junctions can't be added or edited here.
        ''' </summary>
        Private _CanAddNewFeatures As Boolean = False
        Private _CanEditExistingFeatures As Boolean = False

        Public Sub New(jxnLayer As RASJunction)
            MyBase.New(jxnLayer)

            _junction = jxnLayer

        End Sub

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

        Protected Overrides Sub OnFeatureChanged(ev As FeatureChangedEventArgs)
            MyBase.OnFeatureChanged(ev)
            If ev.ChangeType = FeatureChangedType.FeatureAdded Then
                ' Checked is only assigned when it is False, so an already-checked layer sees no
                ' redundant assignment.
                If _junction.Checked = False Then
                    _junction.Checked = True
                End If
            End If
        End Sub

        Public Overrides Sub OnTreeviewLayerRightClicked(cms As ContextMenuStrip)
            MyBase.OnTreeviewLayerRightClicked(cms)

            cms.Items.Add("Recompute Junction Lengths", Nothing, Sub(ob As Object, ev As EventArgs)


                                                                     Dim geom = _junction.Geometry
                                                                     ' The river map is built inside the handler, so it
                                                                     ' reflects the geometry when the command is clicked
                                                                     ' rather than when the menu was built.
                                                                     Dim rmap = geom.CreateRiverMap(False)
                                                                     Dim jcount As Integer = 0

                                                                     For Each r As RasMapperLib.Mapping.RiverMap.River In rmap.Rivers
                                                                         For Each rch As RasMapperLib.Mapping.RiverMap.Reach In r.Reaches
                                                                             ' A reach with no cross sections has no upstream or
                                                                             ' downstream section to measure between, so it is
                                                                             ' skipped and not counted.
                                                                             If rch.CrossSections.Count = 0 Then
                                                                                 Continue For
                                                                             End If
                                                                             Dim us = rch.UpstreamCrossSection()
                                                                             Dim ds = rch.DownstreamCrossSection()

                                                                             geom.ComputeJunctionDistanceOnReach(us.ID, ds.ID)
                                                                             ' jcount counts reaches processed, not junctions: 5
                                                                             ' reaches where one has no cross sections gives
                                                                             ' "Updated junction lengths on 4 reaches."
                                                                             jcount += 1
                                                                         Next
                                                                     Next

                                                                     SharedData.ReportMessage("Updated junction lengths on " & jcount.ToString & " reaches.", False, False)

                                                                 End Sub)

        End Sub

    End Class

End Namespace
