' Holds fixed defaults for drawing and editing: numeric tolerances, decimal places and point-count
' limits as constants, plus shared pens, brushes and a Symbology for each kind of layer.
' GetForType picks a layer's Symbology by its exact type and falls back to Base. All styles are
' shared objects built once by the nested class's shared initialization, so every caller gets the
' same instances. ReadOnly fixes only the reference, so a change to a returned pen or brush shows
' up everywhere that style is used.
Imports System.Drawing

Public Class DefaultSettings
    ''' <summary>
    ''' Const values are copied into the compiled code of every caller, so changing one means
    ''' rebuilding the code that reads it.
    ''' </summary>
    Public Const OutputDecimalPlaces As Integer = 2

    Public Const NearPointTolerance As Integer = 5

    Public Const NearSegmentTolerance As Integer = 15

    Public Const RiverStationDecimalPlaces As Integer = 0

    ''' <summary>
    ''' Unlike the other tolerances it is a Single, so it can hold a fractional value.
    ''' </summary>
    Public Const JunctionTolerance As Single = 30

    Public Const HorizontalDecimalPlaces As Integer = 1

    Public Const VerticalDecimalPlaces As Integer = 2

    Public Const MaxNumberOfPointsOnXS As Integer = 450

    Public Const MaxNumberOfPointsOnLS As Integer = 1000

    ''' <summary>
    ''' Shared fields are initialized in textual order before the body of the shared constructor
    ''' runs.
    ''' </summary>
    Public Class Symbologies
        Public Shared ReadOnly SelectedColor As System.Drawing.Color = System.Drawing.Color.Magenta
        Public Shared ReadOnly ActionColor As System.Drawing.Color = System.Drawing.Color.Chartreuse
        ''' <summary>
        ''' SelectedColor must be declared above this line. If it were moved below, this initializer
        ''' would read the still-default empty Color. Alpha 64 of 255 draws it at about one quarter
        ''' opacity.
        ''' </summary>
        Public Shared ReadOnly HighlightLineColor As System.Drawing.Color = Color.FromArgb(64, SelectedColor)
        Public Shared ReadOnly HighlightLineWidthModifier As Single = 1.5
        ''' <summary>
        ''' Color is a structure, so this stores a copy of the highlight line color.
        ''' </summary>
        Public Shared ReadOnly HighlightPointColor As System.Drawing.Color = HighlightLineColor
        ''' <summary>
        ''' Alpha 32 of 255, about one eighth opacity, so highlighted polygons stay see-through.
        ''' </summary>
        Public Shared ReadOnly HighlightPolygonBrush As New SolidBrush(Color.FromArgb(32, SelectedColor))
        Public Shared ReadOnly ZoomPen As New System.Drawing.Pen(Color.Blue, 2)
        Public Shared ReadOnly ZoomFill As New SolidBrush(Color.FromArgb(50, 0, 0, 128))
        Public Shared ReadOnly MeasurePen As New System.Drawing.Pen(SelectedColor, 1)
        Public Shared ReadOnly BasicPen As New System.Drawing.Pen(Color.Black, 2)
        ''' <summary>
        ''' The brush from Brushes is a system-wide object cast to SolidBrush; its color cannot be
        ''' changed, and it is shared well beyond this class.
        ''' </summary>
        Public Shared ReadOnly PointFillBrush As SolidBrush = CType(Brushes.Black, SolidBrush)
        Public Shared ReadOnly PolyFillBrush As New SolidBrush(Color.FromArgb(50, Color.Black))
        Public Shared ReadOnly XSIneffectivePen As New Pen(Color.DarkGreen, 3)
        Public Shared ReadOnly XSBlockedObstructionPen As New Pen(Color.Black, 3)

        ''' <summary>
        ''' The fallback for GetForType; it reuses the same BasicPen and PolyFillBrush objects as
        ''' LandCover and ContourBands.
        ''' </summary>
        Public Shared ReadOnly [Base] As New Symbology(BasicPen, PolyFillBrush, PointSymbol.DefaultCircle)
        ''' <summary>
        ''' Each layer style below creates its own pen and brush, so changing one does not alter the
        ''' others; fill alpha 255 is fully opaque.
        ''' </summary>
        Public Shared ReadOnly Rivers As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Blue, 3),
                                    New SolidBrush(Color.FromArgb(255, Color.Blue)),
                                    PointSymbol.DefaultCircle)
        ''' <summary>
        ''' This pen is given a dash pattern in the shared constructor, so junction lines are dashed
        ''' even though nothing here says so.
        ''' </summary>
        Public Shared ReadOnly Junctions As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Red, 2),
                                              New SolidBrush(Color.FromArgb(255, Color.Red)),
                                              New PointSymbol(PointSymbolType.Circle, 12, Color.Red, Color.Red))
        Public Shared ReadOnly RiverStations As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Black, 2),
                                              New SolidBrush(Color.FromArgb(255, Color.Red)),
                                              New PointSymbol(PointSymbolType.Diamond, 9, Color.Black, Color.Yellow))
        Public Shared ReadOnly CrossSections As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Chartreuse, 2),
                                              New SolidBrush(Color.FromArgb(255, Color.Chartreuse)),
                                              PointSymbol.DefaultCircle)
        Public Shared ReadOnly Banklines As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Red, 2),
                                              New SolidBrush(Color.FromArgb(255, Color.Red)),
                                              New PointSymbol(PointSymbolType.Circle, 8, Color.White, Color.Red))
        Public Shared ReadOnly Flowpathlines As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Cyan, 2),
                                              New SolidBrush(Color.FromArgb(255, Color.Cyan)),
                                              PointSymbol.DefaultCircle)
        ''' <summary>
        ''' The longer form adds a surface fill colored over the range 0 to 1, with hillshade and
        ''' contours set to their off defaults.
        ''' </summary>
        Public Shared ReadOnly InterpolationSurfaceZ As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Black, 1),
                                              New SolidBrush(Color.FromArgb(50, Color.LightGray)),
                                              New PointSymbol(PointSymbolType.Circle, 5, Color.Black, Color.Black),
                                              New SurfaceFill(ColorScales.Interpolation, New Double() {0, 1}, True, False),
                                              HillshadeProperties.DefaultHillshadeOff, ContourProperties.DefaultContourOff)
        ''' <summary>
        ''' Same as the Z surface except for its color scale and a range of -2 to 2, centered on
        ''' zero.
        ''' </summary>
        Public Shared ReadOnly InterpolationSurfaceM As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Black, 1),
                                              New SolidBrush(Color.FromArgb(50, Color.LightGray)),
                                              New PointSymbol(PointSymbolType.Circle, 5, Color.Black, Color.Black),
                                              New SurfaceFill(ColorScales.InterpolationM, New Double() {-2, 2}, True, False),
                                              HillshadeProperties.DefaultHillshadeOff, ContourProperties.DefaultContourOff)
        Public Shared ReadOnly Levees As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Maroon, 3),
                                              New SolidBrush(Color.FromArgb(255, Color.Maroon)),
                                              PointSymbol.DefaultCircle)
        Public Shared ReadOnly Structures As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Gray, 4),
                                              New SolidBrush(Color.FromArgb(100, Color.Gray)),
                                              PointSymbol.DefaultCircle)
        Public Shared ReadOnly CulvertGroups As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Black, 1),
                                              New SolidBrush(Color.FromArgb(255, Color.WhiteSmoke)),
                                              PointSymbol.DefaultCircle)
        Public Shared ReadOnly CulvertBarrels As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Maroon, 2),
                                              New SolidBrush(Color.FromArgb(45, Color.Maroon)),
                                              PointSymbol.DefaultCircle)
        Public Shared ReadOnly StorageAreas As New Symbology(New System.Drawing.Pen(System.Drawing.Color.CornflowerBlue, 2),
                                              New SolidBrush(Color.FromArgb(50, Color.CornflowerBlue)),
                                              PointSymbol.DefaultCircle)
        ''' <summary>
        ''' A fill alpha of 0 makes the fill invisible, so only outlines and points show; MeshPoints
        ''' below does the same.
        ''' </summary>
        Public Shared ReadOnly D2Areas As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Black, 1),
                                              New SolidBrush(Color.FromArgb(0, Color.LightGray)),
                                              PointSymbol.DefaultCircle)
        Public Shared ReadOnly MeshPoints As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Black, 1),
                                              New SolidBrush(Color.FromArgb(0, Color.LightGray)),
                                              New PointSymbol(PointSymbolType.Circle, 4, Color.Black, Color.Black))
        Public Shared ReadOnly Breaklines As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Maroon, 2),
                                              New SolidBrush(Color.FromArgb(255, Color.Maroon)),
                                              New PointSymbol(PointSymbolType.Circle, 5, Color.Maroon, Color.Maroon))
        Public Shared ReadOnly MeshRegions As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Maroon, 2),
                                              New SolidBrush(Color.FromArgb(45, Color.Maroon)),
                                              PointSymbol.DefaultCircle)
        ''' <summary>
        ''' Spans 0.01 to 0.2 on its color scale, and uses DefaultHillshade and DefaultContour
        ''' rather than the off variants of the interpolation surfaces.
        ''' </summary>
        Public Shared ReadOnly LandCover As New Symbology(BasicPen, PolyFillBrush, PointSymbol.DefaultCircle,
                                              New SurfaceFill(ColorScales.ManningsN, New Double() {0.01, 0.2}, True, False),
                                              HillshadeProperties.DefaultHillshade, ContourProperties.DefaultContour)
        Public Shared ReadOnly Errors As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Red, 3),
                                              New SolidBrush(Color.FromArgb(30, Color.Red)),
                                              New PointSymbol(PointSymbolType.Circle, 5, Color.Red, Color.Red))
        ''' <summary>
        ''' Same settings as Base but a separate object, so changing one leaves the other alone.
        ''' </summary>
        Public Shared ReadOnly ContourBands As New Symbology(BasicPen, PolyFillBrush, PointSymbol.DefaultCircle)
        Public Shared ReadOnly Edit As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Gray, 2),
                                              New SolidBrush(Color.FromArgb(50, Color.Gray)),
                                              PointSymbol.DefaultCircle)
        ''' <summary>
        ''' Outline of an affine feature's handle box while it is edited (AffineFeature.PlotModificationBoundingBox):
        ''' a thin dashed line with no fill.
        ''' </summary>
        Public Shared ReadOnly ModificationBoundingBox As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Black, 1) With {.DashStyle = Drawing2D.DashStyle.Dash},
                                              New SolidBrush(Color.FromArgb(0, Color.White)),
                                              PointSymbol.DefaultCircle)
        ''' <summary>
        ''' Cross drawn where an elevation control point meets the lines or perimeters it sets.
        ''' </summary>
        Public Shared ReadOnly ElevationControlPointsCross As New Symbology(New System.Drawing.Pen(System.Drawing.Color.Black, 1),
                                              New SolidBrush(Color.FromArgb(0, Color.White)),
                                              New PointSymbol(PointSymbolType.Cross, 8, Color.Black, Color.Black))

        ''' <summary>
        ''' Runs after all field initializers, so Junctions already exists; the pattern is 4 units
        ''' drawn and 2 skipped, measured in multiples of the pen width. Because the pen is shared,
        ''' every use of Junctions draws dashed.
        ''' </summary>
        Shared Sub New()
            Junctions.Pen.DashPattern = New Single() {4, 2}
        End Sub

        ''' <summary>
        ''' Compares exact types with Is, so a subclass of a listed type does not match and gets
        ''' Base. Both RASBankLines and BankStationLayer map to Banklines. The shared instance
        ''' itself is returned, not a copy, so callers that modify it restyle every layer of that
        ''' type.
        ''' </summary>
        Public Shared Function [GetForType](layerType As Type) As Symbology
            If layerType Is GetType(RasMapperLib.RASRiver) Then
                Return Rivers
            ElseIf layerType Is GetType(RasMapperLib.RASJunction) Then
                Return Junctions
            ElseIf layerType Is GetType(RasMapperLib.RiverStations) Then
                Return RiverStations
            ElseIf layerType Is GetType(RasMapperLib.RASXS) Then
                Return CrossSections
            ElseIf layerType Is GetType(RasMapperLib.RASBankLines) Then
                Return Banklines
            ElseIf layerType Is GetType(RasMapperLib.BankStationLayer) Then
                Return Banklines
            ElseIf layerType Is GetType(RasMapperLib.StructureLayer) Then
                Return Structures
            ElseIf layerType Is GetType(RasMapperLib.CulvertGroupLayer) Then
                Return CulvertGroups
            ElseIf layerType Is GetType(RasMapperLib.CulvertBarrelLayer) Then
                Return CulvertBarrels
            ElseIf layerType Is GetType(RasMapperLib.FlowPaths) Then
                Return Flowpathlines
            ElseIf layerType Is GetType(RasMapperLib.RASStorageArea) Then
                Return StorageAreas
            ElseIf layerType Is GetType(RasMapperLib.RASD2FlowArea) Then
                Return D2Areas
            ElseIf layerType Is GetType(RasMapperLib.RASBreakLines) Then
                Return Breaklines
            ElseIf layerType Is GetType(RasMapperLib.MeshRegionLayer) Then
                Return MeshRegions
            ElseIf layerType Is GetType(RasMapperLib.MeshPointLayer) Then
                Return MeshPoints
            ElseIf layerType Is GetType(RasMapperLib.RASXSInterpolationSurface) Then
                Return InterpolationSurfaceZ
            ElseIf layerType Is GetType(RasMapperLib.RASLandCoverManningsN) Then
                Return LandCover
            ElseIf layerType Is GetType(RasMapperLib.RASErrors) Then
                Return Errors
            Else
                Return [Base]
            End If
        End Function
    End Class

End Class
