' Lets a user edit one multipart polygon by splitting it into two temporary editable layers, one
' of outer parts and one of holes. Both sit inside a group layer placed beside the source layer in
' the tree. The source is either a polygon feature layer or an inundation boundary results map,
' and for the results map the sub-layers are named Dry and Wet. ExplodePolygonForEditing must run
' first, since it creates the layers and registers PartsHolesLayerStopEditing as the group's save
' action. That action either merges the layers back into one polygon or just discards them.
Imports Utility.Geospatial
Imports Utility.Extensions
Imports RasMapperLib.Mapping

Namespace EditLayers
Public Class ComplexPolygonEditor
    ''' <summary>
    ''' Held weakly, so when the row has been collected by the time of saving, the merge into the
    ''' polygon layer is skipped, though the temporary layers are still removed.
    ''' </summary>
    Private _openPolygonDataRowReference As WeakReference(Of DataRow)
    Private _inundationBoundaryLayer As RASResultsMap
    ''' <summary>
    ''' Exactly one constructor sets its field, so this returns the results map when one was given
    ''' and the polygon layer otherwise.
    ''' </summary>
    Private ReadOnly Property _layer As FeatureLayer
        Get
            If (_inundationBoundaryLayer IsNot Nothing) Then
                Return _inundationBoundaryLayer
            End If
            Return _polygonLayer
        End Get
    End Property
    Private ReadOnly Property _layerName As String
        Get
            If (_inundationBoundaryLayer IsNot Nothing) Then
                Return _inundationBoundaryLayer.LayerNameWithParameters
            End If
            Return _polygonLayer.Name
        End Get
    End Property
    Private _polygonLayer As PolygonFeatureLayer
    Private _holesLayer As PolygonFeatureLayer
    Private _partsLayer As PolygonFeatureLayer
    Private _groupLayer As GroupedEditingLayer
    Private _holesName As String = "Holes"
    Private _partsName As String = "Parts"

    Public ReadOnly Property ActivelyEditing As Boolean
        Get
            ' True from ExplodePolygonForEditing until NoLongerEditing clears the three layers.
            Return _holesLayer IsNot Nothing OrElse _partsLayer IsNot Nothing OrElse _groupLayer IsNot Nothing
        End Get
    End Property

    Public Sub New(polygonLayer As PolygonFeatureLayer)
        _polygonLayer = polygonLayer
    End Sub
    Public Sub New(inundationBoundaryLayer As RASResultsMap)
        _inundationBoundaryLayer = inundationBoundaryLayer
        _holesName = "Dry"
        _partsName = "Wet"
    End Sub
    Public Sub ExplodePolygonForEditing(fid As Integer)
        ' The DirectCast throws if the feature is not a Polygon.
        Dim parts As List(Of Polygon) = DirectCast(_layer.Feature(fid), Polygon).ExplodeMultipartPolygon(False)

        Dim groupName As String = _layerName & "- Editing " & _layer.GetFeatureName(fid)
        ' For a results map, the group name leaves out the feature name.
        If (_inundationBoundaryLayer IsNot Nothing) Then
            groupName = _layerName & "- Editing"
        End If

        _groupLayer = New GroupedEditingLayer(groupName)
        _holesLayer = New PolygonFeatureLayer(_holesName, True)
        _partsLayer = New PolygonFeatureLayer(_partsName, True)

        For Each part As Polygon In parts
            ' The sign of the area splits the rings. Zero or positive areas go to the parts layer,
            ' and negative ones are reversed into the holes layer. Example: a ring of area -12 is
            ' stored as a reversed ring in the holes layer.
            If (part.Area >= 0) Then
                _partsLayer.AddFeature(part)
            Else
                '... Do we want or need to reverse these holes?
                Dim ring As Polygon = part.Reverse()
                _holesLayer.AddFeature(ring)
            End If
        Next

        _groupLayer.Nodes.Add(_holesLayer)
        _groupLayer.Nodes.Add(_partsLayer)
        _groupLayer.StartEditing()
        _partsLayer.Checked = True
        _holesLayer.Checked = True
        _groupLayer.Checked = True
        Me.SelectGroupLayer()

        ' The group is placed under the source layer's parent, so it appears as a sibling in the
        ' tree.
        _layer.Parent.Nodes.Add(_groupLayer)
        _groupLayer.AddEditSaveAction(AddressOf PartsHolesLayerStopEditing)
        ' Assumes fid is also the row index in the feature table.
        _openPolygonDataRowReference = New WeakReference(Of DataRow)(_layer.FeatureTable.Rows(fid))
    End Sub
    Public Sub SelectGroupLayer()
        SharedData.RasMapper.tvw.SelectedNode = _groupLayer
    End Sub
    Public Sub PartsHolesLayerStopEditing(save As Boolean)
        If (save) Then
            MergeExplodedPolygon()
        Else
            NoLongerEditing()
        End If
    End Sub
    Public Sub MergeExplodedPolygon()
        Dim parts As New List(Of Polygon)
        For ptyIndex As Integer = 0 To _partsLayer.FeatureCount - 1
            '... Make sure parts are all wound counterclockwise, per Hec-RAS geometry. 
            '    And we may want to gently close all components that are not closed.
            Dim part As Polygon = _partsLayer.Polygon(ptyIndex)
            ' Winding is fixed per layer on merge, so a ring drawn in the Parts layer stays a part
            ' even if it was drawn the other way; it is reversed, not moved to the other layer.
            If part.Area < 0 Then
                part = part.Reverse()
            End If
            parts.Add(part)
        Next
        For hls As Integer = 0 To _holesLayer.FeatureCount - 1
            '... Make sure holes are all wound clockwise, per Hec-RAS geometry. 
            '    And we may want to gently close all components that are not closed.
            Dim holeRing As Polygon = _holesLayer.Polygon(hls)
            If holeRing.Area > 0 Then
                holeRing = holeRing.Reverse()
            End If
            parts.Add(holeRing)
        Next

        Dim newComplexPolygon As Polygon = Polygon.MergeToMultipartPolygon(parts)

        If (_inundationBoundaryLayer IsNot Nothing) Then
            Dim name As String = _inundationBoundaryLayer.LayerNameWithParameters & "- Modified"
            Dim inUse As Boolean
            ' Repeats until no sibling has the name, applying AssignNameADuplicateNumber each time
            ' a clash is found, so a renamed value is checked again against every node.
            Do
                inUse = False
                For Each nd As Layer In _inundationBoundaryLayer.Parent.Nodes
                    If (nd.Name = name) Then
                        inUse = True
                        name = name.AssignNameADuplicateNumber()
                        Exit For
                    End If
                Next
            Loop While inUse

            ' For a results map, the result goes to a new polygon layer in the results output
            ' folder, holding just the merged polygon, instead of overwriting the map.
            Dim newFtr As FeatureLayer = SharedData.RasMapper.AddNewFeatureLayer(Of Polygon)(name, False, _inundationBoundaryLayer.Results.OutputFolder)
            newFtr.AddFeature(newComplexPolygon)
            _inundationBoundaryLayer.Parent.Nodes.Add(newFtr)
            newFtr.Checked = True
            SharedData.RasMapper.tvw.SelectedNode = newFtr
            newFtr.StopEditing(True)
            newFtr.AfterStoppedEditing()
        Else
            Dim dr As DataRow = Nothing
            If _openPolygonDataRowReference.TryGetTarget(dr) Then
                ' The merged polygon is written into the row's Feature column. The row's current
                ' index is then found by scanning rather than reusing the original fid, so the
                ' change notification names the row actually modified.
                dr("Feature") = newComplexPolygon
                For i As Integer = 0 To _polygonLayer.FeatureCount - 1
                    If (_polygonLayer.FeatureTable.Rows(i).Equals(dr)) Then
                        _polygonLayer.NotifyFeatureChanged(New FeatureChangedEventArgs(i, FeatureChangedType.FeatureModified, Nothing))
                    End If
                Next
                SharedData.RasMapper.tvw.SelectedNode = _polygonLayer
            End If
        End If
        NoLongerEditing()
    End Sub
    Private Sub NoLongerEditing()
        ' Removes the group from the tree and clears all three layer fields, which turns
        ' ActivelyEditing False.
        _layer.Parent.Nodes.Remove(_groupLayer)
        _groupLayer = Nothing
        _partsLayer = Nothing
        _holesLayer = Nothing
    End Sub

End Class
End Namespace
