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
        ''' <summary>
        ''' The values of the shape an affine editor adds at the start point, in the order that
        ''' editor passes them (see NewShape). Nothing for the other editors.
        ''' </summary>
        Private ReadOnly _shapeParams As Double()

        Public Sub New(editLayer As FeatureEditor, featureToAdd As SelectedFeature, startPoint As PointM)
            MyBase.New(editLayer, featureToAdd)
            _startPoint = startPoint
            _featureToAdd = featureToAdd
        End Sub

        Public Sub New(editLayer As FeatureEditor, featureToAdd As SelectedFeature, startPoint As PointM, shapeParams As Double())
            Me.New(editLayer, featureToAdd, startPoint)
            _shapeParams = shapeParams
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
            ElseIf _shapeParams IsNot Nothing Then
                _ftEditor.ActiveLayer.InsertFeature(_featureToAdd.FID, NewShape())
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

        ''' <summary>
        ''' The editable shape centred on the start point: ellipse {radius X, radius Y, rotation},
        ''' rectangle and triangle {width, height, rotation}, pier {rotation, width, body height,
        ''' top cap radius Y, top cap type, bottom cap radius Y, bottom cap type}, where a cap type
        ''' is a Pier.PierCapType value or -1 for no cap.
        ''' </summary>
        Private Function NewShape() As Feature
            Dim p As Double() = _shapeParams
            Dim t As Type = _ftEditor.Type
            If t Is GetType(Ellipse) Then
                Return New EllipseEditable(New Ellipse(_startPoint, p(0), p(1), p(2)))
            ElseIf t Is GetType(RectangleFeature) Then
                Return New RectangleEditable(New RectangleFeature(_startPoint, p(0), p(1), p(2)))
            ElseIf t Is GetType(Triangle) Then
                Return New TriangleEditable(New Triangle(_startPoint, p(0), p(1), p(2)))
            ElseIf t Is GetType(Pier) Then
                Dim capType As Func(Of Double, Type) = Function(v) If(CInt(v) = -1, Nothing, Pier.IntToCapType(CInt(v)))
                Return New PierEditable(New Pier(_startPoint, p(0), p(1), p(2), p(3), capType(p(4)), p(5), capType(p(6))))
            End If
            Throw New NotImplementedException
        End Function

        Public Overrides Sub Undo()
            Dim dbgTools As Boolean = SharedData.DebugEditingTools
            _ftEditor.ActiveLayer.DeleteFeature(_featureToAdd.FID)
        End Sub

        Public Overrides Function ToString() As String
            Return "Add FID=" & Me._featureToAdd.FID.ToString & ", Point=" & _startPoint.ToString
        End Function
    End Class
End Namespace
