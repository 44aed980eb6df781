Namespace Mesh

    ''' <summary>
    ''' Pairs a location with a segment index. The index only has meaning against the segment
    ''' collection it was taken from, so reordering that collection invalidates it.
    ''' </summary>
    Public Structure FaceMidside
        Public Point As Point2Double
        Public SegmentIndex As Integer
    End Structure

    ''' <summary>
    ''' Overall Mesh Status. Mesh status can be completely unknown, good, good but not up to date, unknown but probably good, etc
    ''' </summary>
    ''' <remarks>
    ''' This does not contain information on the table status, that is on the table itself.
    ''' </remarks>
    Public Enum MeshStatus
        ''' <summary>
        ''' The mesh doesn't have enough points to generate cells
        ''' </summary>
        ''' <remarks></remarks>
        FewerThanMinPerimeterPoints = 0

        ''' <summary>
        ''' The perimeter lines intersect with each other and generate at unclosed polygon
        ''' </summary>
        ''' <remarks></remarks>
        PerimeterPolygonError

        ''' <summary>
        ''' The mesh can't be generated with desired number of minimum cells
        ''' </summary>
        ''' <remarks></remarks>
        FewerThanMinNumCells

        ''' <summary>
        ''' There are duplicate points, or overlapping triangulation edges
        ''' </summary>
        ''' <remarks></remarks>
        DuplicatePoints

        ''' <summary>
        ''' Mesh points outside perimeter
        ''' </summary>
        ''' <remarks></remarks>
        PointsOutsidePerimeter

        ''' <summary>
        ''' More than one group of connected triangles
        ''' </summary>
        ''' <remarks></remarks>
        DisconnectedGraphs

        ''' <summary>
        ''' Not able to connect face perimeters to points
        ''' </summary>
        ''' <remarks></remarks>
        FacePerimeterConnectionError

        ''' <summary>
        ''' Cell areas add eventually to a different area number than the total mesh area
        ''' </summary>
        ''' <remarks></remarks>
        CellAreaTotalError

        ''' <summary>
        ''' We've set a maximum number of faces that we will currently allow
        ''' </summary>
        ''' <remarks></remarks>
        MaxFacesExceeded

        ''' <summary>
        ''' Something is wrong with the breaklines and it cannot be solved because only some faces will break.
        ''' </summary>
        ''' <remarks></remarks>
        BreaklineError

        ''' <summary>
        ''' Values count up from 0 with no explicit numbers, so UnknownError is 10 and Complete is
        ''' 13. Inserting a member earlier shifts every later value, which matters wherever a status
        ''' is stored as an integer.
        ''' </summary>
        UnknownError

        ''' <summary>
        ''' This member has no summary. By position it is 11, just before OldVersion at 12.
        ''' </summary>
        MinFaceLenError

        ''' <summary>
        ''' This is illegal
        ''' </summary>
        ''' <remarks></remarks>
        OldVersion

        ''' <summary>
        ''' it's all good man
        ''' </summary>
        ''' <remarks></remarks>
        Complete

        ''' <summary>
        ''' The mesh is being computed and can't be read yet
        ''' </summary>
        MeshingInProgress
    End Enum

    ''' <summary>
    ''' How are the cells currently hydraulically connected
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum HydraulicConnection As Byte
        ''' <summary>
        ''' Byte-backed, with implicit values: None 0, Backfill 1, DownhillDeep 2,
        ''' DownhillIntermediate 3, DownhillShallow 4, Levee 5.
        ''' </summary>
        None = 0

        ''' <summary>
        ''' The user has changed the connection, so what we're seeing comes directly from the hdf
        ''' </summary>
        ''' <remarks></remarks>
        Backfill
        ''' <summary>
        ''' The three Downhill levels sit between Backfill and Levee, so adding a member here
        ''' renumbers Levee.
        ''' </summary>
        DownhillDeep
        DownhillIntermediate
        DownhillShallow

        ''' <summary>
        ''' There are one or more levees in the face, and the HDF connection actually represents the crest value between the 
        ''' MinElevations. I'm not sure I like how this is working.
        ''' </summary>
        ''' <remarks></remarks>
        Levee
    End Enum

End Namespace
