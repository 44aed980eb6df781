''' <summary>
''' A chart number holds a name, an ID and its own list of scale numbers, copied from the ParamArray
''' in order. This mirrors CulvertShapeType one level down. CulvertChartNumbers defines shared
''' instances whose IDs are not consecutive: 1–3, 8–13, 16–19, 29, 30, 34–36, 41–43, 52 and 55–61.
''' Several charts share a name, such as the corrugated metal box culverts 16 to 19 and the arches
''' 41 to 43, so only the ID tells them apart. One scale-number object can also appear in many
''' charts; NinetyDegreeHeadwall, for example, is listed for charts 16–19, 34, 41–43, 60 and 61.
''' CulvertScaleNumber itself holds only a name and an ID.
''' </summary>
Public Class CulvertChartNumber
    Public Name As String
    Public ID As Integer
    Public AvailableScaleNumbers As List(Of CulvertScaleNumber)
    Public Sub New(name As String, id As Integer, ParamArray scaleNums As CulvertScaleNumber())
        Me.Name = name
        Me.ID = id
        AvailableScaleNumbers = New List(Of CulvertScaleNumber)
        For Each chart In scaleNums
            AvailableScaleNumbers.Add(chart)
        Next
    End Sub
End Class

Public Class CulvertChartNumbers

    Public Shared ConcretePipeCulvert As New CulvertChartNumber("Concrete pipe culvert", 1, CulvertScaleNumbers.SquareEdgeWithHeadwall, CulvertScaleNumbers.GrooveEndEntranceWHW, CulvertScaleNumbers.GrooveEndEntrancePPFF)
    Public Shared CorrMetalPipeCulvert As New CulvertChartNumber("Corrugated metal pipe culvert", 2, CulvertScaleNumbers.Headwall, CulvertScaleNumbers.MiteredToConformToSlope, CulvertScaleNumbers.PipeProjectingFromFill)
    Public Shared ConcPipeBevRingEntrance As New CulvertChartNumber("Concrete pipe; Beveled ring entrance", 3, CulvertScaleNumbers.ASmallBevel, CulvertScaleNumbers.BLargeBevel)
    Public Shared FlaredWingwalls As New CulvertChartNumber("Flared wingwalls", 8, CulvertScaleNumbers.WingwallFlared30To75Deg, CulvertScaleNumbers.WingwallFlared90Or15Deg, CulvertScaleNumbers.WingwallFlared0Deg)
    Public Shared FlaredWingwallsAndITEB As New CulvertChartNumber("Flared wingwalls and inlet top edge bevel", 9, CulvertScaleNumbers.FortyfiveDegWingwallFlare, CulvertScaleNumbers.WingwallFlared18To33Deg)
    Public Shared NinetyDegreeHeadwall As New CulvertChartNumber("90 Degree headwall; Chamfered or beveled inlet", 10, CulvertScaleNumbers.InletEdgesChamfered, CulvertScaleNumbers.InletEdgesBeveledHalfInch, CulvertScaleNumbers.InletEdgesBeveled1Inch)
    Public Shared SkewedHeadWall As New CulvertChartNumber("Skewed Headwall; Chamfered or beveled nlet", 11, CulvertScaleNumbers.HeadwallSkewed45DegInletChamfered, CulvertScaleNumbers.HeadwallSkewed30Deg, CulvertScaleNumbers.HeadwallSkewed15Deg, CulvertScaleNumbers.HeawallSkewed10To45Deg)
    Public Shared NonOffsetFlaredWingwalls As New CulvertChartNumber("Non-offset flared wingwalls; 3/4-inch chamfered inlet", 12, CulvertScaleNumbers.WingwallsFlared45Deg, CulvertScaleNumbers.WingwallsFlared18Deg3To1, CulvertScaleNumbers.WingwallsFlared18Deg1To1)
    Public Shared OffsetFlaredWingwalls As New CulvertChartNumber("Offset flared wingalls; Beveled edge at top of inlet", 13, CulvertScaleNumbers.WingwallsFlared45TopEdgeBezel, CulvertScaleNumbers.WingwallsFlared33Deg, CulvertScaleNumbers.WingwallsFlared18DegInletTopEdgeBez)
    Public Shared CorrugatedMetalBoxCulvert16 As New CulvertChartNumber("Corrugated metal box culvert", 16, CulvertScaleNumbers.NinetyDegreeHeadwall, CulvertScaleNumbers.ThickWallProjecting, CulvertScaleNumbers.ThinWallProjecting3)
    Public Shared CorrugatedMetalBoxCulvert17 As New CulvertChartNumber("Corrugated metal box culvert", 17, CulvertScaleNumbers.NinetyDegreeHeadwall, CulvertScaleNumbers.ThickWallProjecting, CulvertScaleNumbers.ThinWallProjecting3)
    Public Shared CorrugatedMetalBoxCulvert18 As New CulvertChartNumber("Corrugated metal box culvert", 18, CulvertScaleNumbers.NinetyDegreeHeadwall, CulvertScaleNumbers.ThickWallProjecting, CulvertScaleNumbers.ThinWallProjecting3)
    Public Shared CorrugatedMetalBoxCulvert19 As New CulvertChartNumber("Corrugated metal box culvert", 19, CulvertScaleNumbers.NinetyDegreeHeadwall, CulvertScaleNumbers.ThickWallProjecting, CulvertScaleNumbers.ThinWallProjecting3)
    Public Shared HorizontalEllipseConcrete As New CulvertChartNumber("Horizontal ellipse; Concrete", 29, CulvertScaleNumbers.SquareEdgeWithHeadwall, CulvertScaleNumbers.GroovedEndWithHeadwall, CulvertScaleNumbers.GroovedEndProjecting)
    Public Shared VerticalEllipseConcrete As New CulvertChartNumber("Vertical ellipse; Concrete", 30, CulvertScaleNumbers.SquareEdgeWithHeadwall, CulvertScaleNumbers.GroovedEndWithHeadwall, CulvertScaleNumbers.GroovedEndProjecting)

    Public Shared EighteenInchCornerRadius34 As New CulvertChartNumber("18 Inch corner radius; Corrugated metal", 34, CulvertScaleNumbers.NinetyDegreeHeadwall, CulvertScaleNumbers.MiteredToConformToSlope, CulvertScaleNumbers.Projecting3)
    Public Shared EighteenInchCornerRadius35 As New CulvertChartNumber("18 Inch corner radius; Corrugated metal", 35, CulvertScaleNumbers.Projecting1, CulvertScaleNumbers.NoBeveles, CulvertScaleNumbers.ThirtyThreeDegBevels)
    Public Shared ThirtyoneInchCornerRadius As New CulvertChartNumber("31 Inch corner radius; Corrugated metal", 36, CulvertScaleNumbers.Projecting1, CulvertScaleNumbers.NoBeveles, CulvertScaleNumbers.ThirtyThreeDegBevels)

    Public Shared ArchCorrugatedMetal41 As New CulvertChartNumber("Arch; Corrugated metal", 41, CulvertScaleNumbers.NinetyDegreeHeadwall, CulvertScaleNumbers.MiteredToSlope2, CulvertScaleNumbers.ThinWallProjecting3)
    Public Shared ArchCorrugatedMetal42 As New CulvertChartNumber("Arch; Corrugated metal", 42, CulvertScaleNumbers.NinetyDegreeHeadwall, CulvertScaleNumbers.MiteredToSlope2, CulvertScaleNumbers.ThinWallProjecting3)
    Public Shared ArchCorrugatedMetal43 As New CulvertChartNumber("Arch; Corrugated metal", 43, CulvertScaleNumbers.NinetyDegreeHeadwall, CulvertScaleNumbers.MiteredToSlope2, CulvertScaleNumbers.ThinWallProjecting3)

    Public Shared LowAndHighCorrugatedMetalArch As New CulvertChartNumber("Low and high corrugated metal arch", 52, CulvertScaleNumbers.MiteredToSlope1, CulvertScaleNumbers.ThinWallProjecting2, CulvertScaleNumbers.SquareEdges90DegreesHW, CulvertScaleNumbers.BeveledEdges90DegreesHW)
    Public Shared CircularCulvert As New CulvertChartNumber("Circular culvert", 55, CulvertScaleNumbers.SmoothTaperedInletThroat, CulvertScaleNumbers.RoughTaperedInletThroat)
    Public Shared EllipticalInletFace As New CulvertChartNumber("Elliptical inlet face", 56, CulvertScaleNumbers.TaperedInletBeveledEdges, CulvertScaleNumbers.TaperedInletSquareEdges, CulvertScaleNumbers.TaperedInletThinEdgeProjecting)
    Public Shared Rectangular As New CulvertChartNumber("Rectangular", 57, CulvertScaleNumbers.TaperedInletThroat)
    Public Shared RectangularConcrete58 As New CulvertChartNumber("Rectangular concerte", 58, CulvertScaleNumbers.SideTaperedLessFavorable, CulvertScaleNumbers.SideTaperedMoreFavorable)
    Public Shared RectangularConcrete59 As New CulvertChartNumber("Rectangular concrete", 59, CulvertScaleNumbers.SlopeTaperedLessFavorable, CulvertScaleNumbers.SlopeTaperedMoreFavorable)
    Public Shared SpanRiseRatioApproximate21 As New CulvertChartNumber("Span/Rise ratio approximate 2:1", 60, CulvertScaleNumbers.ZeroDegreeWingWallAngle, CulvertScaleNumbers.FortyFiveDegreeWingWallAngle, CulvertScaleNumbers.NinetyDegreeHeadwall)
    Public Shared SpanRiseRatioApproximate41 As New CulvertChartNumber("Span/Rise ratio approximate 4:1", 61, CulvertScaleNumbers.ZeroDegreeWingWallAngle, CulvertScaleNumbers.FortyFiveDegreeWingWallAngle, CulvertScaleNumbers.NinetyDegreeHeadwall)

End Class
    Public Class CulvertScaleNumber
    Public Name As String
    Public ID As Integer
    Public Sub New(name As String, id As Integer)
        Me.Name = name
        Me.ID = id
    End Sub
    End Class
