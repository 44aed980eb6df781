''' <summary>
''' The named colour ramps the map types and layers start from, and the class colours of the
''' land-cover classifications (with their class codes, in the same order as the colours).
''' </summary>
Public NotInheritable Class ColorScales
    Private Sub New()
    End Sub

    Private Shared Function Scale(name As String, ParamArray colors() As Color) As ColorScale
        Return New ColorScale(colors, name)
    End Function

#Region "Result and terrain ramps"
    Public Shared ReadOnly Depth As ColorScale = Scale("Depth", Color.Cyan, Color.DarkBlue)
    Public Shared ReadOnly WaterSurfaceElevation As ColorScale = Scale("Water Surface Elevation", Color.Blue, Color.Cyan, Color.Green, Color.Yellow, Color.Red)
    Public Shared ReadOnly Velocity As ColorScale = Scale("Velocity", Color.LightGray, Color.Red)
    Public Shared ReadOnly Shear As ColorScale = Scale("Shear", Color.Tan, Color.Red)
    Public Shared ReadOnly StreamPower As ColorScale = Scale("Stream Power", Color.Yellow, Color.Red)
    Public Shared ReadOnly Courant As ColorScale = Scale("Courant", Color.Green, Color.Yellow, Color.Orange, Color.Red)
    Public Shared ReadOnly ArrivalTime As ColorScale = Scale("Arrival Time", Color.Red, Color.Orange, Color.Yellow, Color.LightGreen, Color.Blue)
    Public Shared ReadOnly Duration As ColorScale = Scale("Duration", Color.LightYellow, Color.Orange, Color.DarkRed)
    Public Shared ReadOnly Hazard As ColorScale = Scale("Hazard", Color.LightGreen, Color.Yellow, Color.Orange, Color.Red, Color.DarkRed)
    Public Shared ReadOnly GreenRed As ColorScale = Scale("Green-Red", Color.Green, Color.Red)
    Public Shared ReadOnly Terrain As ColorScale = Scale("Terrain", Color.Cyan, Color.Yellow, Color.Green, Color.Orange, Color.DarkRed, Color.Brown, Color.Gray, Color.White)
    Public Shared ReadOnly Interpolation As ColorScale = Scale("Interpolation", Color.Blue, Color.Cyan, Color.Green, Color.Yellow, Color.Red)
    ''' <summary>Diverging ramp for values on both sides of zero.</summary>
    Public Shared ReadOnly InterpolationM As ColorScale = Scale("Interpolation M", Color.Blue, Color.White, Color.Red)
    Public Shared ReadOnly ManningsN As ColorScale = Scale("Manning's n", Color.LightYellow, Color.YellowGreen, Color.DarkGreen)
#End Region

#Region "Precipitation"
    Public Shared ReadOnly PrecipitationIncremental As ColorScale = Scale("Precipitation (incremental)", Color.LightGreen, Color.Green, Color.Yellow, Color.Orange, Color.Red, Color.Magenta)
    ''' <summary>Depth per interval, one break per colour of PrecipitationIncremental.</summary>
    Public Shared ReadOnly PrecipitationIncrDefaultValues As Double() = {0.01, 0.1, 0.25, 0.5, 1.0, 2.0}
    Public Shared ReadOnly PrecipitationCumulative As ColorScale = Scale("Precipitation (cumulative)", Color.LightCyan, Color.LightGreen, Color.Green, Color.Yellow, Color.Orange, Color.Red, Color.Magenta)
    ''' <summary>Accumulated depth, one break per colour of PrecipitationCumulative.</summary>
    Public Shared ReadOnly PrecipitationCumDefaultValues As Double() = {0.01, 0.5, 1.0, 2.0, 4.0, 8.0, 16.0}
#End Region

#Region "Land cover classifications"
    ''' <summary>National Land Cover Database class codes.</summary>
    Public Shared ReadOnly NLCDValues As Double() = {11, 12, 21, 22, 23, 24, 31, 41, 42, 43, 51, 52, 71, 72, 73, 74, 81, 82, 90, 95}
    ''' <summary>The published NLCD legend colours, in the order of NLCDValues.</summary>
    Public Shared ReadOnly NLCD As ColorScale = Scale("NLCD",
        Color.FromArgb(70, 107, 159), Color.FromArgb(209, 222, 248),
        Color.FromArgb(222, 197, 197), Color.FromArgb(217, 146, 130), Color.FromArgb(235, 0, 0), Color.FromArgb(171, 0, 0),
        Color.FromArgb(179, 172, 159),
        Color.FromArgb(104, 171, 95), Color.FromArgb(28, 95, 44), Color.FromArgb(181, 197, 143),
        Color.FromArgb(175, 150, 60), Color.FromArgb(204, 184, 121),
        Color.FromArgb(223, 223, 194), Color.FromArgb(209, 209, 130), Color.FromArgb(163, 204, 81), Color.FromArgb(130, 186, 158),
        Color.FromArgb(220, 217, 57), Color.FromArgb(171, 108, 40),
        Color.FromArgb(184, 217, 235), Color.FromArgb(108, 159, 184))

    ''' <summary>Coastal Change Analysis Program class codes (1 unclassified to 25 ice and snow).</summary>
    Public Shared ReadOnly CCAPValues As Double() = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24, 25}
    ''' <summary>
    ''' C-CAP classes coloured like their NLCD counterparts: developed in reds, agriculture in
    ''' yellows and browns, forests in greens, wetlands and water in blues.
    ''' </summary>
    Public Shared ReadOnly CCAP As ColorScale = Scale("C-CAP",
        Color.FromArgb(0, 0, 0),
        Color.FromArgb(171, 0, 0), Color.FromArgb(235, 0, 0), Color.FromArgb(217, 146, 130), Color.FromArgb(222, 197, 197),
        Color.FromArgb(171, 108, 40), Color.FromArgb(220, 217, 57), Color.FromArgb(223, 223, 194),
        Color.FromArgb(104, 171, 95), Color.FromArgb(28, 95, 44), Color.FromArgb(181, 197, 143), Color.FromArgb(204, 184, 121),
        Color.FromArgb(184, 217, 235), Color.FromArgb(150, 190, 210), Color.FromArgb(108, 159, 184),
        Color.FromArgb(60, 130, 150), Color.FromArgb(90, 150, 170), Color.FromArgb(80, 120, 160),
        Color.FromArgb(230, 220, 170), Color.FromArgb(179, 172, 159), Color.FromArgb(70, 107, 159),
        Color.FromArgb(100, 150, 200), Color.FromArgb(40, 80, 140), Color.FromArgb(163, 204, 81), Color.FromArgb(209, 222, 248))

    ''' <summary>Anderson Level II land use and land cover class codes.</summary>
    Public Shared ReadOnly AndersonIIValues As Double() = {11, 12, 13, 14, 15, 16, 17, 21, 22, 23, 24, 31, 32, 33, 41, 42, 43,
                                                            51, 52, 53, 54, 61, 62, 71, 72, 73, 74, 75, 76, 77, 81, 82, 83, 84, 85, 91, 92}
    ''' <summary>Anderson Level II classes coloured by their level I group, in the order of AndersonIIValues.</summary>
    Public Shared ReadOnly AndersonII As ColorScale = Scale("Anderson II",
        Color.FromArgb(222, 197, 197), Color.FromArgb(235, 0, 0), Color.FromArgb(171, 0, 0), Color.FromArgb(128, 128, 128),
        Color.FromArgb(200, 60, 60), Color.FromArgb(217, 146, 130), Color.FromArgb(240, 170, 170),
        Color.FromArgb(220, 217, 57), Color.FromArgb(171, 108, 40), Color.FromArgb(150, 90, 30), Color.FromArgb(200, 180, 90),
        Color.FromArgb(223, 223, 194), Color.FromArgb(204, 184, 121), Color.FromArgb(209, 209, 130),
        Color.FromArgb(104, 171, 95), Color.FromArgb(28, 95, 44), Color.FromArgb(181, 197, 143),
        Color.FromArgb(70, 107, 159), Color.FromArgb(60, 100, 170), Color.FromArgb(50, 90, 150), Color.FromArgb(40, 80, 140),
        Color.FromArgb(184, 217, 235), Color.FromArgb(108, 159, 184),
        Color.FromArgb(240, 235, 220), Color.FromArgb(230, 220, 170), Color.FromArgb(220, 205, 160), Color.FromArgb(179, 172, 159),
        Color.FromArgb(150, 140, 130), Color.FromArgb(200, 190, 180), Color.FromArgb(190, 180, 160),
        Color.FromArgb(175, 150, 60), Color.FromArgb(163, 204, 81), Color.FromArgb(190, 190, 170), Color.FromArgb(130, 186, 158), Color.FromArgb(160, 190, 150),
        Color.FromArgb(209, 222, 248), Color.FromArgb(230, 240, 255))
#End Region

    ''' <summary>Every ramp a user can pick, in the order the colour list shows them.</summary>
    Public Shared ReadOnly All As ColorScale() = {Depth, Terrain, Velocity, Shear, StreamPower, WaterSurfaceElevation,
                                                  ArrivalTime, Duration, Hazard, Courant, GreenRed, Interpolation,
                                                  InterpolationM, ManningsN, PrecipitationIncremental, PrecipitationCumulative}
End Class
