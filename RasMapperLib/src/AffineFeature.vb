Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports Utility.Math

Public MustInherit Class AffineFeature
Inherits Feature
Implements IAreaGeometry

#Region "Base Class Method Overrides"
    Public MustOverride Overloads Function PlotFeatureWithTransform(raster As RasterM, g As IGraphics, symbology As Symbology, transform As Transform) As Boolean

    Public MustOverride Function DiscretizeToPolygon() As Polygon

    Public MustOverride Sub ScaleFeature(transformer As Transform, index As ModificationBoundingBoxIndices)
    Public MustOverride Sub RotateFeature(transformer As Transform)
    ''' <summary>The shape's extent before its rotation is applied.</summary>
    Public MustOverride Function GetUnrotatedBoundingBox() As Extent
    Public MustOverride Function Contains(pline As Polyline) As Boolean Implements IAreaGeometry.Contains
    Public MustOverride Function GetContainedSubsegments(polyline As Polyline) As List(Of Tuple(Of Double, Double)) Implements IAreaGeometry.GetContainedSubsegments
    Public MustOverride Function Contains(ptm As PointM) As Boolean Implements IAreaGeometry.Contains

    ''' <summary>Selection by a point uses each shape's own Intersects test.</summary>
    Public Overrides Function SpatialSelect(PointM As PointM, nearDistance As Double) As Boolean
        Return Intersects(PointM, nearDistance)
    End Function

    Public Overrides Function PlotGraphic(raster As RasterM, g As Graphics, symbology As Symbology) As Boolean
        Return PlotFeature(raster, CType(g, IGraphics), symbology, Nothing)
    End Function
#End Region

#Region "Fields"
    ''' <summary>
    ''' Angle by which the area is rotated. 
    ''' </summary>
    Protected _angleRotation As Double

    ''' <summary>
    ''' The modification bounding box defines the path to dragging and rotating objects.
    ''' </summary>
    Protected _modificationBoundingBox As Polygon
    Protected _useModificationBoundingBox As Boolean = True
    Protected _canDrawModificationBoundingBox As Boolean = True

    ''' <summary>
    ''' After dragging any point on mmbb, all other points on mmbb must be drawn relative to new shape.
    ''' </summary>
    Protected _mmbbRotationPoint As PointM

    ''' <summary>
    ''' The center of rotation for the ellipse. 
    ''' </summary>
    Protected _center As PointM
#End Region

#Region "Properties"
    Public Property ModificationBoundingBox As Polygon
        Get
            Return _modificationBoundingBox
        End Get
        Private Set(value As Polygon)
            _modificationBoundingBox = value
        End Set
    End Property
    Public Property MMBBRotationPoint As PointM
        Get
            Return _mmbbRotationPoint
        End Get
        Private Set(value As PointM)
            _mmbbRotationPoint = value
        End Set
    End Property

    Public ReadOnly Property AngleRotation As Double
        Get
            Return _angleRotation
        End Get
    End Property

    Public ReadOnly Property Center As PointM
        Get
            Return _center
        End Get
    End Property

    Public Property CanDrawModificationBoundingBox As Boolean
        Get
            ' Drawing is off whenever the box is not in use, whatever value was stored.
            If UseModificationBoundingBox Then Return _canDrawModificationBoundingBox
            Return False
        End Get
        Set(value As Boolean)
            _canDrawModificationBoundingBox = value
        End Set
    End Property

    Public Property UseModificationBoundingBox As Boolean
        Get
            Return _useModificationBoundingBox
        End Get
        Set(value As Boolean)
            _useModificationBoundingBox = value
            ' Turning use on also turns drawing back on, and turning it off turns drawing off.
            CanDrawModificationBoundingBox = value
        End Set
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Builds the handle box from the unrotated extent, then rotates it by AngleRotation about the
    ''' given centre. Points 0 to 8 run clockwise from the upper-left corner and back to it, so
    ''' index 2 is always the upper-right corner.
    ''' </summary>
    Sub MakeModificationBoundingBox(center As PointM) 
        Dim env = GetUnrotatedBoundingBox()
        Dim plist As New PointMs()                                                                              'hence the list of points are to create the unrotated bounding box of the feature...
        plist.Add(New PointM(env.UpperLeft.X, env.UpperLeft.Y))                                                 'Start collecting the unrotated corners...
        plist.Add(New PointM(env.UpperMidside.X, env.UpperMidside.Y))
        plist.Add(New PointM(env.UpperRight.X, env.UpperRight.Y))
        plist.Add(New PointM(env.RightMidside.X, env.RightMidside.Y))
        plist.Add(New PointM(env.LowerRight.X, env.LowerRight.Y))
        plist.Add(New PointM(env.LowerMidside.X, env.LowerMidside.Y))
        plist.Add(New PointM(env.LowerLeft.X, env.LowerLeft.Y))
        plist.Add(New PointM(env.LeftMidside.X, env.LeftMidside.Y))
        plist.Add(New PointM(env.UpperLeft.X, env.UpperLeft.Y))
        ' Quarter of the half-width, so one eighth of the full width. For a box 100 wide this is
        ' 50 / 4 = 12.5.
        Dim cellSize As Double = env.UpperMidside.DistanceTo(env.UpperRight)/4.0                                'Compute the "0.25" needed for the scale mmbb...
        ' The rotation handle sits diagonally off the upper-right corner. It is added before
        ' rotating so it turns with the box.
        plist.Add(New PointM(env.UpperRight.X + cellSize, env.UpperRight.Y + cellSize))                         'this is the 0.25 which is a fourth of the bounded box
        plist = RotatePointsAroundCenterPoint(plist, center, AngleRotation)                                     'rotate the points creating the modification area...
        ' The rotation handle must be taken off after rotating and before building the polygon, so
        ' that it is never a vertex of the box.
        MMBBRotationPoint = plist(plist.Count - 1)
        plist.RemoveAt(plist.Count - 1)                                                                         'the last point was the 0.25 used to designate the amount of mmbb to use as the scale mmbb
        ModificationBoundingBox = New Polygon(plist)
    End Sub
    ''' <summary>
    ''' Assuming y increases from south to north, and x increases west to east, then we rotate clockwise, for a cartesian coordinate system, so that y increases from north to south,
    ''' so we need to multiply our angle by -1 to counter the system and get the proper rotate. 
    ''' </summary>
    ''' <param name="pointList"></param>
    ''' <param name="center"></param>
    ''' <param name="angleRotationDegrees">Degrees to rotate the shape
    '''            Clockwise is negative angle, counterclockwise is positive.</param>
    ''' <returns></returns>
    Friend Shared Function RotatePointsAroundCenterPoint(pointList As PointMs, center As PointM, angleRotationDegrees As Double) As PointMs
        ' The matrix rotates about the origin, so points are shifted to be relative to the centre
        ' first. This also keeps the values small before they are narrowed to Single.
        For i = 0 To pointList.Count - 1
            pointList(i) = New PointM(pointList(i).X - center.X, pointList(i).Y - center.Y)
        Next

        Using matrix As Drawing2D.Matrix = New Drawing2D.Matrix()
            ' Negated so that a positive angle turns counterclockwise on screen, where y grows
            ' downward.
            matrix.Rotate(CSng(-angleRotationDegrees), MatrixOrder.Append)

            Dim arrayPoints(pointList.Count - 1) As PointF
            For i = 0 To pointList.Count - 1
                arrayPoints(i) = New PointF(CSng(pointList(i).X), CSng(pointList(i).Y))
            Next
            matrix.TransformPoints(arrayPoints)

            ' Shifts back by the centre. Results carry Single precision from the matrix step.
            For i = 0 To pointList.Count - 1
                pointList(i) = New PointM(arrayPoints(i).X + center.X, arrayPoints(i).Y + center.Y)
            Next
        End Using

        Return pointList
    End Function

   ''' <summary>
   ''' Plots the bounding box used to manipulate the feature during editing. 
   ''' </summary> 
    Public Function PlotModificationBoundingBox(raster As RasterM, g As IGraphics) As Boolean
        ' Returns False when nothing is drawn and True when the box is drawn.
        If Not CanDrawModificationBoundingBox Then
            Return False
        End If

        _modificationBoundingBox.PlotFeature(raster, g, DefaultSettings.Symbologies.ModificationBoundingBox, Nothing)

        Dim multiPoint = ModificationBoundingBox
        If multiPoint Is Nothing Then
            Return True
        End If

        ' The closing point repeats the upper-left corner, so that handle is drawn twice.
        For j = 0 To multiPoint.Count - 1
            Dim point = multiPoint.PointM(j)
            Dim pointSymbology = New Symbology(SharedData.EditSymbology.Pen, SharedData.EditSymbology.PolygonBrush, New PointSymbol(PointSymbolType.Square, SharedData.EditSymbology.PointSymbol.Size, Color.Black, Color.White))
            point.PlotGraphic(raster, g, pointSymbology)
        Next

        'Plot mmbb rotational vector
        Dim pointsList As New PointMs()
        ' Draws a stalk from the upper-right corner (index 2) to the rotation handle.
        pointsList.Add(_modificationBoundingBox(2))
        pointsList.Add(_mmbbRotationPoint)
        Dim line = New Polyline(pointsList)
        line.PlotFeature(raster, g, DefaultSettings.Symbologies.ModificationBoundingBox, Nothing)

        ' The rotation handle is green, unlike the black and white resize handles.
        Dim rotationPointSymbology = New Symbology(SharedData.EditSymbology.Pen, SharedData.EditSymbology.PolygonBrush, New PointSymbol(PointSymbolType.Square, SharedData.EditSymbology.PointSymbol.Size, Color.LawnGreen, Color.LawnGreen))
        _mmbbRotationPoint.PlotGraphic(raster, g, rotationPointSymbology)

        Return True
    End Function
    ''' <summary>
    ''' Tests against the rotated handle box, not the shape itself. Edges that only touch count as
    ''' overlapping.
    ''' </summary>
    Public Overrides Function MBROverlaps(Feature As Feature) As Boolean
        If Feature Is Nothing Then Return False
        ' A feature with a NaN minimum never overlaps.
        If Double.IsNaN(Feature.MinX) OrElse Double.IsNaN(Feature.MinY) Then Return False
        If ModificationBoundingBox.MaxX < Feature.MinX Then Return False
        If ModificationBoundingBox.MinX > Feature.MaxX Then Return False
        If ModificationBoundingBox.MinY > Feature.MaxY Then Return False
        If ModificationBoundingBox.MaxY < Feature.MinY Then Return False
        Return True
    End Function
    Public Overrides Function MBROverlaps(PointM As PointM) As Boolean
        If ModificationBoundingBox.MaxX < PointM.X Then Return False
        If ModificationBoundingBox.MinX > PointM.X Then Return False
        If ModificationBoundingBox.MinY > PointM.Y Then Return False
        If ModificationBoundingBox.MaxY < PointM.Y Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Fetches the line segment from the center of rotation to the rotation point of the mmbb
    ''' </summary>
    ''' <returns></returns>
    Public Overridable Function GetSegmentCenterRotation() As SegmentM
        Return New SegmentM(Center, MMBBRotationPoint)
    End Function
    ''' <summary>
    ''' The centre stays fixed and only the handle end moves by delta.
    ''' </summary>
    Public Overridable Function GetSegmentCenterRotationTranslated(delta As PointM) As SegmentM
        Return New SegmentM(Center, New PointM(MMBBRotationPoint.X + delta.X, MMBBRotationPoint.Y + delta.Y))
    End Function
#End Region
    ''' <summary>
    ''' The box starts and ends at the upper-left corner, so both of its indices count as corners.
    ''' </summary>
    Protected Shared Function IsCornerIndex(index As ModificationBoundingBoxIndices) As Boolean
        Select Case index
            Case ModificationBoundingBoxIndices.UpperLeftOne, ModificationBoundingBoxIndices.UpperLeftTwo : Return True
            Case ModificationBoundingBoxIndices.UpperRight : Return True
            Case ModificationBoundingBoxIndices.LowerRight : Return True
            Case ModificationBoundingBoxIndices.LowerLeft : Return True
        End Select
        Return False
    End Function
    Protected Shared Function IsTopIndex(index As ModificationBoundingBoxIndices) As Boolean
        Select Case index
            Case ModificationBoundingBoxIndices.UpperLeftOne : Return True
            Case ModificationBoundingBoxIndices.UpperLeftTwo : Return True
            Case ModificationBoundingBoxIndices.UpperMidside : Return True
            Case ModificationBoundingBoxIndices.UpperRight : Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Upper-left appears twice in IsTopIndex but the bottom has a single index for each position.
    ''' </summary>
    Protected Shared Function IsBottomIndex(index As ModificationBoundingBoxIndices) As Boolean
        Select Case index
            Case ModificationBoundingBoxIndices.LowerLeft : Return True
            Case ModificationBoundingBoxIndices.LowerMidside : Return True
            Case ModificationBoundingBoxIndices.LowerRight : Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Midside handles only; corners are excluded.
    ''' </summary>
    Protected Shared Function IsSideIndex(index As ModificationBoundingBoxIndices) As Boolean
        Select Case index
            Case ModificationBoundingBoxIndices.LeftMidside : Return True
            Case ModificationBoundingBoxIndices.UpperMidside : Return True
            Case ModificationBoundingBoxIndices.RightMidside : Return True
            Case ModificationBoundingBoxIndices.LowerMidside : Return True
        End Select
        Return False
    End Function
End Class
