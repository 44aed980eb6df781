' Handles gate-opening features on a virtual layer, whose source layer must be a GateOpeningLayer.
' When the points for a new opening are finished, it opens the group-and-opening form for the
' newly appended feature. If finishing fails, it shows the base class's error message instead.
' Assigning properties also records the group of the layer's last feature for the structure type
' being edited, which becomes the default group for the next opening. Right-clicking adds an Edit
' Opening item under the clicked feature's title.
Imports System.Windows.Forms
Imports RasMapperLib.EditLayers.EditPropertiesForms

Namespace EditLayers
    Public Class GateOpeningFeatureEditor
        Inherits StructureElementFeatureEditor(Of GateOpeningLayer)

        Private _gateOpeningLayer As GateOpeningLayer

        Public Sub New(virtualLayer As VirtualFeatureLayer)
            MyBase.New(virtualLayer)
            ' Fails at construction, so every later cast to the source layer's type is valid.
            If Not TypeOf virtualLayer.SourceLayer Is GateOpeningLayer Then
                Throw New ArgumentException("Source layer must be a GateOpeningLayer")
            End If
            _gateOpeningLayer = DirectCast(virtualLayer.SourceLayer, GateOpeningLayer)
        End Sub

        Protected Overrides Function FinishAddingPoints() As Boolean
            Dim success = MyBase.FinishAddingPoints()
            If success Then
                ' The finished opening is the layer's last feature, so its FID is FeatureCount -
                ' 1.
                AssignProperties({_gateOpeningLayer.FeatureCount - 1}.ToList(), True)
                Return True
            Else
                MessageBox.Show(_errorMessage, "Error Adding Opening", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

        End Function

        Protected Overrides Function AssignProperties(groupedFids As List(Of Integer), showForm As Boolean) As Boolean

            ' The form is built even when showForm is False, and its Result is still returned.
            Dim gpe = New GroupAndOpeningEditor(Of GateOpeningLayer, GateGroupLayer)(_gateOpeningLayer.Geometry, _gateOpeningLayer, _gateOpeningLayer.Geometry.GateGroups, Me, groupedFids, _intersectionFID, _lastGroupIDPerStructureType(StructureTypeWeAreEditing), True)
            If showForm Then
                gpe.ShowDialog()
            End If

            Me.ActiveLayer.ValidateSelectedFeatures()
            ' Remembers the last feature's group for this structure type. A -1 from
            ' TryGetGroupIndex becomes 0, so the stored default is never negative.
            If _gateOpeningLayer.FeatureCount > 0 Then
                _lastGroupIDPerStructureType(StructureTypeWeAreEditing) = _gateOpeningLayer.TryGetGroupIndex(_gateOpeningLayer.FeatureCount - 1)
            End If
            If _lastGroupIDPerStructureType(StructureTypeWeAreEditing) = -1 Then
                _lastGroupIDPerStructureType(StructureTypeWeAreEditing) = 0
            End If
            Dim result = gpe.Result
            ' The form is disposed only after its Result has been read.
            gpe.Dispose()
            Return result
        End Function

        Public Overrides Sub OnFeatureRightClicked(fid As Integer,
                                                   hitPt As PointM,
                                                   cms As System.Windows.Forms.ContextMenuStrip)

            MyBase.OnFeatureRightClicked(fid, hitPt, cms)

            ' Nothing is added when no features are selected.
            If ActiveLayer().SelectedFeatures.Count = 0 Then
                Exit Sub
            End If


            Dim layerName = _gateOpeningLayer.SimpleFeatureTypeName
            Dim titleForToolStripItems = String.Concat(layerName, ":")

            Dim i As Integer = 0
            ' New items go just below the entry whose text contains the clicked feature's title,
            ' or from index 1 if none matches.
            For a = 0 To cms.Items.Count - 1
                If cms.Items(a).Text.Contains(ActiveLayer().GetCMSTitle(fid)) Then
                    i = a
                    Exit For
                End If
            Next

            i += 1
            Dim rename As New ToolStripMenuItem("  Edit Opening", My.Resources.Edit_table_16,
                                            Sub(ob, ev)
                                                ' Edits only the clicked opening, passing its own
                                                ' structure and group indexes, and revalidates the
                                                ' selection after the form closes.
                                                Dim gopEditor As New GroupAndOpeningEditor(Of GateOpeningLayer, GateGroupLayer)(_gateOpeningLayer.Geometry, _gateOpeningLayer, _gateOpeningLayer.Geometry.GateGroups, Me, {fid}.ToList(), _gateOpeningLayer.TryGetStructureIndex(fid), _gateOpeningLayer.TryGetGroupIndex(fid), False)
                                                gopEditor.ShowDialog()
                                                gopEditor.Dispose()
                                                Me.ActiveLayer().ValidateSelectedFeatures()
                                            End Sub)
            cms.Items().Insert(i, rename)

            i += 1
            Dim sep As New ToolStripSeparator
            cms.Items().Insert(i, sep)

        End Sub
    End Class
End Namespace
