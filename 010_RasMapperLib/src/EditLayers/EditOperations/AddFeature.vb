Namespace EditLayers.EditOperations
    ''' <summary>
    ''' Adds a new feature to a layer
    ''' </summary>
    Public Class AddFeature
        Inherits EditOperation

        ''' <summary>
        ''' The Feature constructor passes a dummy start point through the chain and then overwrites
        ''' it here. Constructors may assign ReadOnly fields more than once.
        ''' </summary>
        Private ReadOnly _startPoint As PointM  'When undoing the operation, we will need this.. null if we added in a label point
        Private ReadOnly _startPoints As PointMs 'actual points for a line... null if we added in a label point
        Private ReadOnly _featureToAdd As SelectedFeature

        Public Sub New(editLayer As FeatureEditor, featureToAdd As SelectedFeature, startPoint As PointM)
            MyBase.New(editLayer, featureToAdd)
            _startPoint = startPoint
            _featureToAdd = featureToAdd
        End Sub

        Public Sub New(editLayer As FeatureEditor, featureToAddIdx As Integer, startPoint As PointM)
            Me.New(editLayer, New SelectedFeature(featureToAddIdx), startPoint)
        End Sub

        Public Sub New(editLayer As FeatureEditor, featureToAddIdx As Integer, startPoints As List(Of PointM))
            ' FirstOrDefault gives Nothing for an empty list, while _startPoints still gets the
            ' empty collection.
            Me.New(editLayer, New SelectedFeature(featureToAddIdx), startPoints.FirstOrDefault)
            _startPoints = New PointMs(startPoints)
        End Sub

        Public Sub New(editLayer As FeatureEditor, featureToAddIdx As Integer, ft As Feature)
            Me.New(editLayer, New SelectedFeature(featureToAddIdx), New PointM(0.0#, 0.0#))  'pass a dummy startPoint
            If TypeOf (ft) Is Point Then
                _startPoint = CType(ft, Point).PointM
            Else
                _startPoints = CType(ft, Points).CopyPoints  'The Points constructor is protected
            End If
        End Sub

        Public Overrides Sub Apply()
            Dim dbgTools As Boolean = SharedData.DebugEditingTools
            ' Point features are appended rather than inserted at the FID. Undo deleting
            ' _featureToAdd.FID then matches only when that FID was the layer's feature count at
            ' the time of the add.
            If _ftEditor.Type Is GetType(Point) Then
                _ftEditor.ActiveLayer.AddFeature(New PointEditable(_startPoint))
            Else
                Dim pms As PointMs
                ' Without a point list, the line or polygon starts with its single start point.
                If Me._startPoints Is Nothing Then
                    pms = New PointMs
                    pms.Add(_startPoint)
                Else
                    pms = _startPoints
                End If
                If _ftEditor.Type Is GetType(Points) Then
                    _ftEditor.ActiveLayer.InsertFeature(_featureToAdd.FID, New PointsEditable(pms))
                ElseIf _ftEditor.Type Is GetType(Polyline) Then
                    _ftEditor.ActiveLayer.InsertFeature(_featureToAdd.FID, New PolylineEditable(pms))
                ElseIf _ftEditor.Type Is GetType(Polygon) Then
                    _ftEditor.ActiveLayer.InsertFeature(_featureToAdd.FID, New PolygonEditable(pms))
                Else
                    ' Only Point, Points, Polyline and Polygon editors are handled here. Any other
                    ' type throws.
                    Throw New NotImplementedException
                End If
            End If
        End Sub

        Public Overrides Sub Undo()
            Dim dbgTools As Boolean = SharedData.DebugEditingTools
            _ftEditor.ActiveLayer.DeleteFeature(_featureToAdd.FID)
        End Sub

        Public Overrides Function ToString() As String
            Return "Add FID=" & Me._featureToAdd.FID.ToString & ", Point=" & _startPoint.ToString
        End Function
    End Class
End Namespace
