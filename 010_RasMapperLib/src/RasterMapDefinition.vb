Public Class RasterMapDefinition

    'Give the map a name
    Public RasterName As String = ""

    ' Which results
    Public Result As RasMapperLib.RASResults

    ' Which Map
    Public MapType As Mapping.MapTypes

    ' Which profile
    Public ProfileIndex As Integer

    ' What about static stuff
    Public DynamicBehavoir As RasterMapBehavior


    ''' <summary>
    ''' This builds "name = plan | layer | profile | behavior", using the same separator as the
    ''' dialog label.
    ''' </summary>
    Public Function RasterInfo() As String

        Dim sAndJoin As String = " | "
        Dim rasterInfoText As String = ""

        rasterInfoText = RasterName & " = "
        rasterInfoText &= Result.PlanShortID & sAndJoin
        rasterInfoText &= MapType.DefaultLayerName & sAndJoin
        ' ProfileIndex may be Int32.MaxValue or MinValue for Max and Min, and it is passed on
        ' unchanged.
        rasterInfoText &= Result.ProfileName(ProfileIndex) & sAndJoin
        rasterInfoText &= BehavoirType()

        Return rasterInfoText

    End Function

    'Used to create names of layers
    Private Function BehavoirType() As String

        If DynamicBehavoir = RasterMapBehavior.Dynamic Then
            Return RasterCalculatorLayerBuilder.sDYNAMIC
        ElseIf DynamicBehavoir = RasterMapBehavior.Fixed Then
            Return RasterCalculatorLayerBuilder.sSTATIC
        ElseIf DynamicBehavoir = RasterMapBehavior.DynamicLag Then
            Return RasterCalculatorLayerBuilder.sDYNAMICLAG
        End If

        ' This is returned when DynamicBehavoir matches none of the three behaviors.
        Return "NONE"

    End Function


End Class
