''' <summary>
''' Holds a fixed catalog of culvert entrance configurations, each a shared CulvertScaleNumber that
''' pairs a description with a small integer. Entries are laid out in runs of related
''' configurations, and the integer restarts at 1 in each run. The same number (1 to 4) therefore
''' appears many times across the class and only identifies an entry together with its run. Some
''' descriptions also recur with different numbers, so several field names carry that number as a
''' suffix to tell them apart. Each field is created once, when the class is first used, and every
''' caller shares that instance.
''' </summary>
Public Class CulvertScaleNumbers
 ''' <summary>
 ''' Run numbered 1 to 3 covers square-edge and groove-end entrances, either at a headwall or with
 ''' the pipe projecting from the fill.
 ''' </summary>
 Public Shared SquareEdgeEntranceWHW As New CulvertScaleNumber("Square edge entrance with headwall", 1)
 Public Shared GrooveEndEntranceWHW As New CulvertScaleNumber("Groove end entrance with headwall", 2)
 Public Shared GrooveEndEntrancePPFF As New CulvertScaleNumber("Groove end entrance; pipe projecting from fill", 3)
 ''' <summary>
 ''' These three restart at 1, so Headwall shares the number 1 with SquareEdgeEntranceWHW even
 ''' though the two describe different entries.
 ''' </summary>
 Public Shared Headwall As New CulvertScaleNumber("Headwall", 1)
 Public Shared MiteredToConformToSlope As New CulvertScaleNumber("Mitered to conform to slope", 2)
 Public Shared PipeProjectingFromFill As New CulvertScaleNumber("Pipe projecting from fill", 3)

 ''' <summary>
 ''' The bevel dimensions, as ratios to D, are kept only as text inside the description; the
 ''' constructor receives them as part of the string.
 ''' </summary>
 Public Shared ASmallBevel As New CulvertScaleNumber("A Small bevel; b/D=0.042;a/D=0.063;c/D=0.042;d/D=0.083", 1)
 Public Shared BLargeBevel As New CulvertScaleNumber("B Large bevel' b/D=0.083; a/D=0.125;c/D=0.042;d/D=0.125", 2)
 ''' <summary>
 ''' This two-entry run restarts at 1 right after the bevel pair.
 ''' </summary>
 Public Shared SmoothTaperedInletThroat As New CulvertScaleNumber("Smooth tapered inlet throat", 1)
 Public Shared RoughTaperedInletThroat As New CulvertScaleNumber("Rough tapered inlet throat", 2)

 Public Shared TaperedInletBeveledEdges As New CulvertScaleNumber("Tapered inlet; Beveled edges", 1)
 Public Shared TaperedInletSquareEdges As New CulvertScaleNumber("Tapered inlet; Square edges", 2)
 Public Shared TaperedInletThinEdgeProjecting As New CulvertScaleNumber("Tapered inlet; Thin edge projecting", 3)
 ''' <summary>
 ''' The wingwall flare angles form their own run numbered 1 to 3, following the tapered-inlet edge
 ''' run.
 ''' </summary>
 Public Shared WingwallFlared30To75Deg As New CulvertScaleNumber("Wingwall flared 30 to 75 deg.", 1)
 Public Shared WingwallFlared90Or15Deg As New CulvertScaleNumber("Wingwall flared 90 or 15 deg.", 2)
 Public Shared WingwallFlared0Deg As New CulvertScaleNumber("Wingwall flared 0 deg. (sides extended straight)", 3)

 Public Shared FortyfiveDegWingwallFlare As New CulvertScaleNumber("45 deg Wingwall flare; inlet top edge bevel=0.043D", 1)
 Public Shared WingwallFlared18To33Deg As New CulvertScaleNumber("Wingwall flared 18 to 33.7 deg.; inlet top edge bevel=0.083D", 2)

 Public Shared InletEdgesChamfered As New CulvertScaleNumber("Inlet edges chamfered 3/4 inch", 1)
 Public Shared InletEdgesBeveledHalfInch As New CulvertScaleNumber("Inlet edges beveled 1/2 inch at 45 degrees (1:1)", 2)
 Public Shared InletEdgesBeveled1Inch As New CulvertScaleNumber("Inlet edges beveled 1 in/ft at 33.7 degrees (1:1.5)", 3)

 ''' <summary>
 ''' This is the only run that reaches 4: three chamfered skew angles followed by a beveled range of
 ''' 10 to 45 degrees.
 ''' </summary>
 Public Shared HeadwallSkewed45DegInletChamfered As New CulvertScaleNumber("Headwall skewed 45 deg.; inlet edges chamfered 3/4 inch", 1)
 Public Shared HeadwallSkewed30Deg As New CulvertScaleNumber("Headwall skewed 30 deg.; inlet edges chamfered 3/4 inch", 2)
 Public Shared HeadwallSkewed15Deg As New CulvertScaleNumber("Headwall skewed 15 deg.; inlet edges chamfered 3/4 inch", 3)
 Public Shared HeawallSkewed10To45Deg As New CulvertScaleNumber("Headwall skewed 10 to 45 deg.; inlet edges beveled", 4)

 Public Shared WingwallsFlared45Deg As New CulvertScaleNumber("Wingwalls flared 45 deg. (1:1); inlet not skewed", 1)
 Public Shared WingwallsFlared18Deg3To1 As New CulvertScaleNumber("Wingwalls flared 18.4 deg. (3:1); inlet not skewed", 2)
 Public Shared WingwallsFlared18Deg1To1 As New CulvertScaleNumber("Wingwalls flared 18.4 deg. (1:1); inlet skewed 30 degrees", 3)

 Public Shared WingwallsFlared45TopEdgeBezel As New CulvertScaleNumber("Wingwalls flared 45 deg. (1:1); inlet top edge bevel=0.042D", 1)
 Public Shared WingwallsFlared33Deg As New CulvertScaleNumber("Wingwalls flared 33.7 deg. (1.5:1); inlet top edge bevel=0.083D", 2)
 Public Shared WingwallsFlared18DegInletTopEdgeBez As New CulvertScaleNumber("Wingwalls flared 18.4 deg. (3:1); inlet top edge bevel=0.083D", 3)
 ''' <summary>
 ''' From here, runs follow one another without blank separators, and a return to 1 marks where each
 ''' new run begins.
 ''' </summary>
 Public Shared NinetyDegreeHeadwall As New CulvertScaleNumber("90 degree headwall", 1)
 Public Shared ThickWallProjecting As New CulvertScaleNumber("Thick wall projecting", 2)
 Public Shared ThinWallProjecting3 As New CulvertScaleNumber("Thin wall projecting", 3)
 ''' <summary>
 ''' This entry is a run on its own, with only the number 1.
 ''' </summary>
 Public Shared TaperedInletThroat As New CulvertScaleNumber("Tapered inlet throat", 1)
 Public Shared SideTaperedLessFavorable As New CulvertScaleNumber("Side tapered; Less favorable edges", 1)
 Public Shared SideTaperedMoreFavorable As New CulvertScaleNumber("Side tapered; More favorable edges", 2)
 Public Shared SlopeTaperedLessFavorable As New CulvertScaleNumber("Slope tapered; Less favorable edges", 1)
 Public Shared SlopeTaperedMoreFavorable As New CulvertScaleNumber("Slope tapered; More favorable edges", 2)
 ''' <summary>
 ''' This run starts at 2. MiteredToSlope2 and Projecting3 reuse descriptions that appear elsewhere
 ''' with the number 1, as MiteredToSlope1 and Projecting1.
 ''' </summary>
 Public Shared MiteredToSlope2 As New CulvertScaleNumber("Mitered to slope", 2)
 Public Shared Projecting3 As New CulvertScaleNumber("Projecting", 3)

 ''' <summary>
 ''' Projecting1 has the same text as Projecting3 but the number 1, and it opens the bevel run.
 ''' </summary>
 Public Shared Projecting1 As New CulvertScaleNumber("Projecting", 1)
 Public Shared NoBeveles As New CulvertScaleNumber("No bevels", 2)
 Public Shared ThirtyThreeDegBevels As New CulvertScaleNumber("33.7 degree bevels", 3)

 Public Shared SquareEdgeWithHeadwall As New CulvertScaleNumber("Square edge with headwall", 1)
 Public Shared GroovedEndWithHeadwall As New CulvertScaleNumber("Grooved end with headwall", 2)
 Public Shared GroovedEndProjecting As New CulvertScaleNumber("Grooved end projecting", 3)
 ''' <summary>
 ''' This run has four entries. ThinWallProjecting2 repeats the text of ThinWallProjecting3 but with
 ''' the number 2.
 ''' </summary>
 Public Shared MiteredToSlope1 As New CulvertScaleNumber("Mitered to slope", 1)
 Public Shared ThinWallProjecting2 As New CulvertScaleNumber("Thin wall projecting", 2)
 Public Shared SquareEdges90DegreesHW As New CulvertScaleNumber("Square edges; 90 Degree headwall", 3)
 Public Shared BeveledEdges90DegreesHW As New CulvertScaleNumber("Beveled edges; 90 Degree headwall", 4)
 ''' <summary>
 ''' The last run lists wing wall angles of 0, 45 and 90 degrees, numbered 1 to 3 in that order.
 ''' </summary>
 Public Shared ZeroDegreeWingWallAngle As New CulvertScaleNumber("0 degree wing wall angle", 1)
 Public Shared FortyFiveDegreeWingWallAngle As New CulvertScaleNumber("45 degree wing wall angle", 2)
 Public Shared NinetyDegreeWingWallAngle As New CulvertScaleNumber("90 degree wing wall angle", 3)

End Class
