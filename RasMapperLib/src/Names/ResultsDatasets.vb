' Maps result kinds and element names to slash-separated path strings for datasets and groups in a
' results file, and holds the attribute key names used with them. The nested classes follow the
' path tree. Each level has a BASE or Path prefix, plus either constants or shared functions that
' append a mesh, structure, connection or variable name. Dispatch functions on Unsteady and Steady
' choose a path from a MapTypes value and throw NotImplementedException for unsupported values;
' their Max and Min forms also set a ByRef row index. The row constants give which row of a
' summary dataset holds each quantity. Apart from the two shared fields of Uncertainty, every
' member is a constant or a shared function that only builds strings.
Imports RasMapperLib.Mapping

Namespace Names
''' <summary>
''' Groups the path builders by result family: geometry, plan data, unsteady, steady, sediment and
''' uncertainty. The classes hold no instance fields, so they serve as name scopes.
''' </summary>
Public Class ResultsDatasets
    Public Class Geometry
        ''' <summary>
        ''' Ends in "/", so a child name can be appended directly. PlanInfo.Path and BreachData.Path
        ''' have no trailing slash and need a separator added before a child name.
        ''' </summary>
        Public Const Path As String = "Geometry/"

        Class Attributes
        End Class
    End Class

    Public Class PlanData
        ''' <summary>
        ''' The child Path constants below repeat "Plan Data/" as literal text instead of building
        ''' on this constant, so renaming the group means editing each of them.
        ''' </summary>
        Public Const Path As String = "Plan Data/"

        Class BreachData
            ''' <summary>
            ''' Names the group itself with no trailing slash; appending a dataset name needs "/"
            ''' first.
            ''' </summary>
            Public Const Path As String = "Plan Data/Breach Data"
        End Class
        Class PlanInfo
            Public Const Path As String = "Plan Data/Plan Information"

            ''' <summary>
            ''' Bare key names with no slash or prefix; no code in this file joins them to
            ''' PlanInfo.Path.
            ''' </summary>
            Class Attributes
                Public Const ComputationTimeStep As String = "Computation Time Step"
                Public Const GeometryName As String = "Geometry Name"
                Public Const GeometryTitle As String = "Geometry Title"
                Public Const OutputInterval As String = "Output Interval"
                Public Const PlanFile As String = "Plan File"
                Public Const PlanName As String = "Plan Name"
                Public Const PlanShortID As String = "Plan ShortID"
                Public Const TimeWindow As String = "Time Window"
            End Class
        End Class
        Class PlanParameters
            Public Const Path As String = "Plan Data/Plan Parameters"
        End Class
    End Class

    Public Class Unsteady
        ''' <summary>
        ''' Root of the unsteady results. The longer constants and functions below spell out the
        ''' full prefix instead of building on this one, so a change to it must be repeated in each
        ''' of them.
        ''' </summary>
        Public Const Path As String = "Results/Unsteady/"

        ''' <summary>
        ''' The prefix that SummaryOutput.BASE and TimeSeriesOutput.BASE extend with "Summary
        ''' Output/" and "Unsteady Time Series/".
        ''' </summary>
        Public Const OutputBase As String = "Results/Unsteady/Output/Output Blocks/Base Output/"
        ''' <summary>
        ''' Points into Plan Data, not under Unsteady.Path, even though it is declared in this
        ''' class.
        ''' </summary>
        Public Const Encroachments As String = "Plan Data/Fixed Encroachments"

        ''' <summary>
        ''' Picks the 1D cross-section time series: Elevation gives the Water Surface dataset and
        ''' Flow gives the Flow dataset. Any other value, such as Velocity, passes both branches and
        ''' throws. The strings equal TimeSeriesOutput.CrossSections.WaterSurface and .Flow but are
        ''' written out separately, so the two must be kept in step.
        ''' </summary>
        Public Shared Function GetDatasetName1D(mt As MapTypes) As String
            If mt = MapTypes.Elevation Then
                Return "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"
            ElseIf mt = MapTypes.Flow Then
                Return "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"
            End If
            Throw New NotImplementedException
        End Function
        ''' <summary>
        ''' Summary counterpart of GetDatasetName1D. Each returning branch sets readRow to 0, which
        ''' matches WSELRow and MaxFlowRow in SummaryOutput.CrossSections: the row with the extreme
        ''' value itself, not the rows with the corresponding flow, stage or time. For an
        ''' unsupported type the exception is thrown before readRow is assigned, so the caller's
        ''' earlier value is left as it was.
        ''' </summary>
        Public Shared Function GetMaxDatasetName1D(mt As MapTypes, ByRef readRow As Integer) As String
            If mt = MapTypes.Elevation Then
                readRow = 0
                Return "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Water Surface"
            ElseIf mt = MapTypes.Flow Then
                readRow = 0
                Return "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Flow"
            End If
            Throw New NotImplementedException
        End Function
        ''' <summary>
        ''' Mirrors GetMaxDatasetName1D for minimum datasets. It uses the same readRow 0 rule and
        ''' throws for any type other than Elevation and Flow.
        ''' </summary>
        Public Shared Function GetMinDatasetName1D(mt As MapTypes, ByRef readRow As Integer) As String
            If mt = MapTypes.Elevation Then
                readRow = 0
                Return "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Minimum Water Surface"
            ElseIf mt = MapTypes.Flow Then
                readRow = 0
                Return "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Minimum Flow"
            End If
            Throw New NotImplementedException
        End Function
        ''' <summary>
        ''' Storage areas map only Elevation. Flow throws here, even though
        ''' TimeSeriesOutput.StorageAreas defines a Flow path.
        ''' </summary>
        Public Shared Function GetDatasetNameSA(mt As MapTypes) As String
            If mt = MapTypes.Elevation Then
                Return "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Water Surface"
            End If
            Throw New NotImplementedException
        End Function
        ''' <summary>
        ''' readRow 0 is WSELRow of SummaryOutput.StorageAreas.MaxWaterSurface; row 1 of that
        ''' dataset is the time of the maximum.
        ''' </summary>
        Public Shared Function GetMaxDatasetNameSA(mt As MapTypes, ByRef readRow As Integer) As String
            If mt = MapTypes.Elevation Then
                readRow = 0
                Return "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Storage Areas/Maximum Water Surface"
            End If
            Throw New NotImplementedException
        End Function
        ''' <summary>
        ''' Same rule as GetMaxDatasetNameSA: only Elevation maps, with readRow 0; anything else
        ''' throws and leaves readRow unchanged.
        ''' </summary>
        Public Shared Function GetMinDatasetNameSA(mt As MapTypes, ByRef readRow As Integer) As String
            If mt = MapTypes.Elevation Then
                readRow = 0
                Return "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Storage Areas/Minimum Water Surface"
            End If
            Throw New NotImplementedException
        End Function
        ''' <summary>
        ''' 2D paths contain the mesh name, so they are built by TimeSeriesOutput.FlowAreas instead
        ''' of returned as literals. For meshName "MeshA", Elevation gives ".../2D Flow
        ''' Areas/MeshA/Water Surface" and Velocity gives ".../2D Flow Areas/MeshA/Face Velocity".
        ''' Flow, which the 1D version accepts, throws here.
        ''' </summary>
        Public Shared Function GetDatasetName2D(mt As MapTypes, meshName As String) As String
            If mt = MapTypes.Elevation Then
                Return TimeSeriesOutput.FlowAreas.WaterSurface(meshName)
            ElseIf mt = MapTypes.Velocity Then
                Return TimeSeriesOutput.FlowAreas.FaceVelocity(meshName)
            Else
                Throw New NotImplementedException
            End If
        End Function
        ''' <summary>
        ''' Goes through the Name functions of SummaryOutput.FlowAreas, so the summary path uses the
        ''' same mesh-name layout. readRow 0 matches WSELRow and VelocityRow of those classes; row 1
        ''' is time.
        ''' </summary>
        Public Shared Function GetMaxDatasetName2D(mt As MapTypes, meshName As String, ByRef readRow As Integer) As String
            If mt = MapTypes.Elevation Then
                readRow = 0
                Return SummaryOutput.FlowAreas.MaxWaterSurface.Name(meshName)
            ElseIf mt = MapTypes.Velocity Then
                readRow = 0
                Return SummaryOutput.FlowAreas.MaxFaceVelocity.Name(meshName)
            Else
                Throw New NotImplementedException
            End If
        End Function
        ''' <summary>
        ''' Minimum counterpart of GetMaxDatasetName2D: Elevation and Velocity set readRow to 0, and
        ''' any other type throws.
        ''' </summary>
        Public Shared Function GetMinDatasetName2D(mt As MapTypes, meshName As String, ByRef readRow As Integer) As String
            If mt = MapTypes.Elevation Then
                readRow = 0
                Return SummaryOutput.FlowAreas.MinWaterSurface.Name(meshName)
            ElseIf mt = MapTypes.Velocity Then
                readRow = 0
                Return SummaryOutput.FlowAreas.MinFaceVelocity.Name(meshName)
            Else
                Throw New NotImplementedException
            End If
        End Function

        ''' <summary>
        ''' Prefix for summary output. The private variable names below can be reached from every
        ''' nested class and are joined to whichever BASE is nearest in scope.
        ''' </summary>
        Class SummaryOutput
            Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/"

            ''' <summary>
            ''' Each name is the last path segment. The same text is used for cross sections, 2D
            ''' flow areas and storage areas, so editing one constant changes the paths of every
            ''' family that uses it.
            ''' </summary>
            Private Const MaxWS As String = "Maximum Water Surface"
            Private Const MinWS As String = "Minimum Water Surface"
            Private Const MaxFaceVel As String = "Maximum Face Velocity"
            Private Const MinFaceVel As String = "Minimum Face Velocity"
            Private Const MaxChannelVel As String = "Maximum Channel Velocity"
            Private Const MinChannelVel As String = "Minimum Channel Velocity"
            Private Const MaxFlowVar As String = "Maximum Flow"
            Private Const MinFlowVar As String = "Minimum Flow"
            Private Const MaxShearVar As String = "Maximum Face Shear Stress"
            Private Const MaxDVVar As String = "Maximum Face Depth Velocity"
            Private Const MaxDVSqVar As String = "Maximum Face Depth Velocity^2"
            Private Const MaxVelFlowDistrVar As String = "Maximum Velocity Flow Distribution"
            Private Const MinVelFlowDistrVar As String = "Minimum Velocity Flow Distribution"

            ''' <summary>
            ''' Inside this class, CrossSections.BASE hides SummaryOutput.BASE, so the nested Name
            ''' constants resolve BASE to this Cross Sections prefix. It is written out in full and
            ''' must stay equal to SummaryOutput.BASE &amp; "Cross Sections/".
            ''' </summary>
            Class CrossSections
                Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/"

                Class MaxWaterSurface
                    ''' <summary>
                    ''' Evaluated at compile time as the Cross Sections prefix &amp; "Maximum Water
                    ''' Surface". The rows are: 0 the water surface, 1 the flow at that moment, 2
                    ''' the time.
                    ''' </summary>
                    Public Const Name As String = BASE & MaxWS
                    Public Const WSELRow As Integer = 0
                    Public Const CorrespondingFlowRow As Integer = 1
                    Public Const CorrespondingTimeRow As Integer = 2
                End Class
                Class MinWaterSurface
                    Public Const Name As String = BASE & MinWS
                    Public Const WSELRow As Integer = 0
                    Public Const CorrespondingFlowRow As Integer = 1
                    Public Const CorrespondingTimeRow As Integer = 2
                End Class
                Class MaxFlow
                    ''' <summary>
                    ''' The extreme flow is row 0, and row 1 holds the corresponding stage, not flow
                    ''' as in the water-surface classes.
                    ''' </summary>
                    Public Const Name As String = BASE & MaxFlowVar
                    Public Const MaxFlowRow As Integer = 0
                    Public Const CorrespondingStageRow As Integer = 1
                    Public Const CorrespondingTimeRow As Integer = 2
                End Class
                Class MinFlow
                    Public Const Name As String = BASE & MinFlowVar
                    Public Const MinFlowRow As Integer = 0
                    Public Const CorrespondingStageRow As Integer = 1
                    Public Const CorrespondingTimeRow As Integer = 2
                End Class
                Class MaxChannelVelocity
                    ''' <summary>
                    ''' Channel velocity datasets have four rows: velocity, stage, flow, and then
                    ''' time at index 3. The water-surface and flow datasets have three.
                    ''' </summary>
                    Public Const Name As String = BASE & MaxChannelVel
                    Public Const VelocityRow As Integer = 0
                    Public Const CorrespondingStageRow As Integer = 1
                    Public Const CorrespondingFlowRow As Integer = 2
                    Public Const CorrespondingTimeRow As Integer = 3
                End Class
                Class MinChannelVelocity
                    Public Const Name As String = BASE & MinChannelVel
                    Public Const VelocityRow As Integer = 0
                    Public Const CorrespondingStageRow As Integer = 1
                    Public Const CorrespondingFlowRow As Integer = 2
                    Public Const CorrespondingTimeRow As Integer = 3
                End Class
                Class MaxChannelSubsectionVelocity
                    ''' <summary>
                    ''' Only the path is defined for the subsection velocity datasets; no row layout
                    ''' is given here.
                    ''' </summary>
                    Public Const Name As String = BASE & MaxVelFlowDistrVar
                End Class
                Class MinChannelSubsectionVelocity
                    Public Const Name As String = BASE & MinVelFlowDistrVar
                End Class
            End Class

            ''' <summary>
            ''' Unlike cross sections, 2D summary paths put the mesh name in as a group level. Each
            ''' class therefore offers Name functions instead of a Name constant, and has two rows:
            ''' 0 the value and 1 the time.
            ''' </summary>
            Class FlowAreas
                Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/2D Flow Areas/"

                Class MaxWaterSurface
                    Public Const WSELRow As Integer = 0
                    Public Const TimeRow As Integer = 1

                    ''' <summary>
                    ''' Example: Name("MeshA") returns BASE &amp; "MeshA/Maximum Water Surface",
                    ''' which is ".../Summary Output/2D Flow Areas/MeshA/Maximum Water Surface".
                    ''' </summary>
                    Public Shared Function Name(meshName As String) As String
                        Return BASE & meshName & "/" & MaxWS
                    End Function
                    ''' <summary>
                    ''' Passes each mesh name through the single-name overload and keeps the input
                    ''' order and any duplicates. A Nothing list returns Nothing instead of
                    ''' throwing, and an empty list gives an empty list. Every Name pair below
                    ''' follows this pattern.
                    ''' </summary>
                    Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(n) Name(n)).ToList
                    End Function
                End Class
                Class MinWaterSurface
                    Public Const WSELRow As Integer = 0
                    Public Const TimeRow As Integer = 1
                    Public Shared Function Name(meshName As String) As String
                        Return BASE & meshName & "/" & MinWS
                    End Function
                    Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(n) Name(n)).ToList
                    End Function
                End Class
                Class MaxShear
                    ''' <summary>
                    ''' Row 0 holds the maximum shear value and row 1 the time it occurred.
                    ''' </summary>
                    Public Const ShearRow As Integer = 0
                    Public Const TimeRow As Integer = 1
                    Public Shared Function Name(meshName As String) As String
                        Return BASE & meshName & "/" & MaxShearVar
                    End Function
                    Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(n) Name(n)).ToList
                    End Function
                End Class
                Class MaxFaceVelocity
                    Public Const VelocityRow As Integer = 0
                    Public Const TimeRow As Integer = 1
                    Public Shared Function Name(meshName As String) As String
                        Return BASE & meshName & "/" & MaxFaceVel
                    End Function
                    Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(n) Name(n)).ToList
                    End Function
                End Class
                Class MinFaceVelocity
                    Public Const VelocityRow As Integer = 0
                    Public Const TimeRow As Integer = 1
                    Public Shared Function Name(meshName As String) As String
                        Return BASE & meshName & "/" & MinFaceVel
                    End Function
                    Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(n) Name(n)).ToList
                    End Function
                End Class
                Class MaxFaceDV
                    ''' <summary>
                    ''' Row 0 holds the value and row 1 the time, the same layout as the other 2D
                    ''' summary classes.
                    ''' </summary>
                    Public Const DVRow As Integer = 0
                    Public Const TimeRow As Integer = 1
                    Public Shared Function Name(meshName As String) As String
                        Return BASE & meshName & "/" & MaxDVVar
                    End Function
                    Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(n) Name(n)).ToList
                    End Function
                End Class
                Class MaxFaceDVSq
                    ''' <summary>
                    ''' The variable name ends in "^2", and that character is part of the final path
                    ''' segment.
                    ''' </summary>
                    Public Const DVSqRow As Integer = 0
                    Public Const TimeRow As Integer = 1
                    Public Shared Function Name(meshName As String) As String
                        Return BASE & meshName & "/" & MaxDVSqVar
                    End Function
                    Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(n) Name(n)).ToList
                    End Function
                End Class
            End Class

            ''' <summary>
            ''' Storage-area summary paths have no per-element level: Name is a constant here, not a
            ''' mesh-keyed function as for 2D flow areas.
            ''' </summary>
            Class StorageAreas
                Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Storage Areas/"

                Class MaxWaterSurface
                    ''' <summary>
                    ''' Rows are 0 the water surface and 1 the time; there is no corresponding flow
                    ''' row, unlike cross sections.
                    ''' </summary>
                    Public Const Name As String = BASE & MaxWS
                    Public Const WSELRow As Integer = 0
                    Public Const CorrespondingTimeRow As Integer = 1
                End Class
                Class MinWaterSurface
                    Public Const Name As String = BASE & MinWS
                    Public Const WSELRow As Integer = 0
                    Public Const CorrespondingTimeRow As Integer = 1
                End Class
            End Class
        End Class

        Class TimeSeriesOutput
            ''' <summary>
            ''' Prefix for time series output. Each nested class repeats it literally and adds its
            ''' own subfolder, so the two must stay in step.
            ''' </summary>
            Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/"

            Class CrossSections
                ''' <summary>
                ''' Constants cover the common variables, and ArbitraryVar appends any other
                ''' variable name directly under this folder.
                ''' </summary>
                Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/"
                Public Const WaterSurface As String = BASE & "Water Surface"
                Public Const Flow As String = BASE & "Flow"
                Public Const VelocityTotal As String = BASE & "Velocity Total"
                Public Const VelocityChannel As String = BASE & "Velocity Channel"

                ''' <summary>
                ''' The name is appended without checks, so a varname that contains "/" yields a
                ''' deeper path.
                ''' </summary>
                Public Shared Function ArbitraryVar(varname As String) As String
                    Return BASE & varname
                End Function
            End Class

            Class FlowAreas
                ''' <summary>
                ''' Every function here inserts meshName as a group between BASE and the variable
                ''' segment. The list overloads map each name in order and return Nothing for a
                ''' Nothing list.
                ''' </summary>
                Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/2D Flow Areas/"

                ''' <summary>
                ''' Example: WaterSurface("MeshA") gives ".../Unsteady Time Series/2D Flow
                ''' Areas/MeshA/Water Surface"; GetDatasetName2D returns this for Elevation.
                ''' </summary>
                Public Shared Function WaterSurface(meshName As String) As String
                    Return BASE & meshName & "/Water Surface"
                End Function
                Public Shared Function WaterSurface(meshNames As IList(Of String)) As List(Of String)
                    If meshNames Is Nothing Then Return Nothing
                    Return meshNames.Select(Function(name) WaterSurface(name)).ToList
                End Function
                ''' <summary>
                ''' The dataset segment is "Time Step", which differs from the function name.
                ''' </summary>
                Public Shared Function ComputeTimeStep(meshName As String) As String
                    Return BASE & meshName & "/Time Step"
                End Function
                Public Shared Function ComputeTimeStep(meshNames As IList(Of String)) As List(Of String)
                    If meshNames Is Nothing Then Return Nothing
                    Return meshNames.Select(Function(name) ComputeTimeStep(name)).ToList
                End Function
                ''' <summary>
                ''' U and V are separate datasets, so a caller that needs both must build both
                ''' paths.
                ''' </summary>
                Public Shared Function FaceLaplacianU(meshName As String) As String
                    Return BASE & meshName & "/Laplacian Scalar U"
                End Function
                Public Shared Function FaceLaplacianV(meshName As String) As String
                    Return BASE & meshName & "/Laplacian Scalar V"
                End Function
                Public Shared Function FaceLaplacianU(meshNames As IList(Of String)) As List(Of String)
                    If meshNames Is Nothing Then Return Nothing
                    Return meshNames.Select(Function(name) FaceLaplacianU(name)).ToList
                End Function
                Public Shared Function FaceLaplacianV(meshNames As IList(Of String)) As List(Of String)
                    If meshNames Is Nothing Then Return Nothing
                    Return meshNames.Select(Function(name) FaceLaplacianV(name)).ToList
                End Function
                Public Shared Function Depth(meshName As String) As String
                    Return BASE & meshName & "/Depth"
                End Function
                Public Shared Function Depth(meshNames As IList(Of String)) As List(Of String)
                    If meshNames Is Nothing Then Return Nothing
                    Return meshNames.Select(Function(name) Depth(name)).ToList
                End Function
                ''' <summary>
                ''' GetDatasetName2D returns this path for Velocity.
                ''' </summary>
                Public Shared Function FaceVelocity(meshName As String) As String
                    Return BASE & meshName & "/Face Velocity"
                End Function
                Public Shared Function FaceVelocity(meshNames As IList(Of String)) As List(Of String)
                    If meshNames Is Nothing Then Return Nothing
                    Return meshNames.Select(Function(name) FaceVelocity(name)).ToList
                End Function
                ''' <summary>
                ''' The segment is "Face Q". Only a single-mesh form exists, so callers with several
                ''' meshes must map it themselves.
                ''' </summary>
                Public Shared Function FaceFlow(meshName As String) As String
                    Return BASE & meshName & "/Face Q"
                End Function
                ''' <summary>
                ''' The path segment is "Node X Vel"; the segment text, not the function name, is
                ''' what has to match the stored dataset.
                ''' </summary>
                Public Shared Function FacePointVelocityX(meshName As String) As String
                    Return BASE & meshName & "/Node X Vel"
                End Function
                Public Shared Function FacePointVelocityX(meshNames As IList(Of String)) As List(Of String)
                    If meshNames Is Nothing Then Return Nothing
                    Return meshNames.Select(Function(name) FacePointVelocityX(name)).ToList
                End Function
                Public Shared Function FacePointVelocityY(meshName As String) As String
                    Return BASE & meshName & "/Node Y Vel"
                End Function
                Public Shared Function FacePointVelocityY(meshNames As IList(Of String)) As List(Of String)
                    If meshNames Is Nothing Then Return Nothing
                    Return meshNames.Select(Function(name) FacePointVelocityY(name)).ToList
                End Function
                Public Shared Function ShearStress(meshName As String) As String
                    Return BASE & meshName & "/Face Shear Stress"
                End Function
                Public Shared Function ShearStress(meshNames As IList(Of String)) As List(Of String)
                    If meshNames Is Nothing Then Return Nothing
                    Return meshNames.Select(Function(name) ShearStress(name)).ToList
                End Function
                ''' <summary>
                ''' Ends in plain "Flow" under the mesh group, which is distinct from FaceFlow's
                ''' "Face Q".
                ''' </summary>
                Public Shared Function Flow(meshName As String) As String
                    Return BASE & meshName & "/Flow"
                End Function
                Public Shared Function Flow(meshNames As IList(Of String)) As List(Of String)
                    If meshNames Is Nothing Then Return Nothing
                    Return meshNames.Select(Function(name) Flow(name)).ToList
                End Function

                ''' <summary>
                ''' Covers variables that have no named function here, using the same mesh-group
                ''' layout as the functions above.
                ''' </summary>
                Public Shared Function ArbitraryVar(meshname As String, varname As String) As String
                    Return BASE & meshname & "/" & varname
                End Function
                ''' <summary>
                ''' Written with If(), but it handles Nothing the same way as the other list
                ''' overloads: a Nothing list gives Nothing and each name maps in order.
                ''' </summary>
                Public Shared Function ArbitraryVar(meshNames As IList(Of String), varName As String) As List(Of String)
                    Return If(meshNames Is Nothing, Nothing, meshNames.Select(Function(name) ArbitraryVar(name, varName)).ToList)
                End Function

                ''' <summary>
                ''' Private. The line name is the final segment, and the public functions below add
                ''' a suffix to that segment instead of a child group.
                ''' </summary>
                Private Shared Function BoundaryConditionBase(meshName As String, bcLineName As String) As String
                    Return BASE & meshName & "/Boundary Conditions/" & bcLineName
                End Function
                ''' <summary>
                ''' Example: FlowBoundaryCondition("MeshA", "Upstream") gives ".../2D Flow
                ''' Areas/MeshA/Boundary Conditions/Upstream - Flow".
                ''' </summary>
                Public Shared Function FlowBoundaryCondition(meshName As String, bcLineName As String) As String
                    Return BoundaryConditionBase(meshName, bcLineName) & " - Flow"
                End Function
                ''' <summary>
                ''' The same segment with " - Stage" appended, so flow and stage for one line are
                ''' sibling datasets.
                ''' </summary>
                Public Shared Function StageBoundaryCondition(meshName As String, bcLineName As String) As String
                    Return BoundaryConditionBase(meshName, bcLineName) & " - Stage"
                End Function
            End Class

            Class LateralStructures
                ''' <summary>
                ''' There is one group per lateral structure name. GroupName is the common root of
                ''' the three variable functions, while FlowSegments writes the same prefix itself.
                ''' </summary>
                Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Lateral Structures/"
                ''' <summary>
                ''' The dataset sits two levels below the structure group, under "HW TW Segments".
                ''' </summary>
                Public Shared Function FlowSegments(lsName As String) As String
                    Return BASE & lsName & "/HW TW Segments/Flow"
                End Function
                Public Shared Function GroupName(lsName As String) As String
                    Return BASE & lsName
                End Function
                Public Shared Function StructureVariables(lsName As String) As String
                    Return GroupName(lsName) & "/Structure Variables"
                End Function
                Public Shared Function BreachingVariables(lsName As String) As String
                    Return GroupName(lsName) & "/Breaching Variables"
                End Function
                Public Shared Function WeirVariables(lsName As String) As String
                    Return GroupName(lsName) & "/Weir Variables"
                End Function
            End Class

            Class SA2DConnections
                ''' <summary>
                ''' Connections can be named with or without a mesh. The two-argument overloads join
                ''' meshName and connName with a space, not a slash, so together they form one group
                ''' segment.
                ''' </summary>
                Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/SA 2D Area Conn/"
                ''' <summary>
                ''' Example: ("MeshA", "Conn1") gives ".../SA 2D Area Conn/MeshA Conn1/HW TW
                ''' Segments/Flow"; the one-argument form with "Conn1" gives ".../SA 2D Area
                ''' Conn/Conn1/HW TW Segments/Flow".
                ''' </summary>
                Public Shared Function FlowSegments(meshName As String, connName As String) As String
                    Return BASE & meshName & " " & connName & "/HW TW Segments/Flow"
                End Function
                Public Shared Function FlowSegments(connName As String) As String
                    Return BASE & connName & "/HW TW Segments/Flow"
                End Function
                ''' <summary>
                ''' Builds the same space-joined segment as FlowSegments. The variable functions
                ''' below are built on GroupName, so a change here reaches all of them.
                ''' </summary>
                Public Shared Function GroupName(meshName As String, connName As String) As String
                    Return BASE & meshName & " " & connName
                End Function
                Public Shared Function GroupName(connName As String) As String
                    Return BASE & connName
                End Function

                Public Shared Function StructureVariables(meshName As String, connName As String) As String
                    Return GroupName(meshName, connName) & "/Structure Variables"
                End Function
                Public Shared Function StructureVariables(connName As String) As String
                    Return GroupName(connName) & "/Structure Variables"
                End Function
                Public Shared Function BreachingVariables(meshName As String, connName As String) As String
                    Return GroupName(meshName, connName) & "/Breaching Variables"
                End Function
                Public Shared Function BreachingVariables(connName As String) As String
                    Return GroupName(connName) & "/Breaching Variables"
                End Function
                Public Shared Function WeirVariables(meshName As String, connName As String) As String
                    Return GroupName(meshName, connName) & "/Weir Variables"
                End Function
                Public Shared Function WeirVariables(connName As String) As String
                    Return GroupName(connName) & "/Weir Variables"
                End Function
            End Class

            Class PumpStations
                ''' <summary>
                ''' Each pump station name is a group; only its structure-variable dataset path is
                ''' built here.
                ''' </summary>
                Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Pump Stations/"
                Public Shared Function GroupName(psName As String) As String
                    Return BASE & psName
                End Function
                Public Shared Function StructureVariables(psName As String) As String
                    Return GroupName(psName) & "/Structure Variables"
                End Function
            End Class

            ''' <summary>
            ''' One group per pipe network; its node datasets hold one column per node.
            ''' </summary>
            Class PipeNodes
                Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Pipe Networks/"
                ''' <summary>
                ''' The network name is the group, and its node datasets sit in a "Nodes" subgroup.
                ''' </summary>
                Public Shared Function Depth(networkName As String) As String
                    Return BASE & networkName & "/Nodes/Depth"
                End Function
                Public Shared Function SurfaceInflow(networkName As String) As String
                    Return BASE & networkName & "/Nodes/Surface Inflow"
                End Function
            End Class

            Class ReferencePoints
                ''' <summary>
                ''' Variables for reference points sit directly under BASE with no per-point group,
                ''' so VariableName only appends the variable name.
                ''' </summary>
                Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Reference Points/"
                Public Shared Function VariableName(varName As String) As String
                    Return BASE & varName
                End Function
            End Class

            Class ReferenceLines
                ''' <summary>
                ''' Same flat layout as ReferencePoints: variable name appended directly, with no
                ''' per-line group.
                ''' </summary>
                Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Reference Lines/"
                Public Shared Function VariableName(varName As String) As String
                    Return BASE & varName
                End Function
            End Class

            Class StorageAreas
                ''' <summary>
                ''' Constants cover the common variables and ArbitraryVar covers the rest, all
                ''' directly under the folder with no per-storage-area level.
                ''' </summary>
                Public Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/"
                Public Const WaterSurface As String = BASE & "Water Surface"
                Public Const Flow As String = BASE & "Flow"
                Public Shared Function ArbitraryVar(varname As String) As String
                    Return BASE & varname
                End Function
            End Class
        End Class

        ''' <summary>
        ''' Attribute keys, not paths: they contain no slash, and nothing in this file joins a
        ''' prefix to them.
        ''' </summary>
        Class Attributes
            Public Const PlanTitle As String = "Plan Title"
            Public Const ProgramName As String = "Program Name"
            Public Const ProgramVersion As String = "Program Version"
            Public Const ProjectFileName As String = "Project File Name"
            Public Const ProjectTitle As String = "Project Title"
            Public Const ShortID As String = "Short ID"
            Public Const SimTimeWindow As String = "Simulation Time Window"
            Public Const TypeOfRun As String = "Type of Run"
        End Class

        Class Summary
            ''' <summary>
            ''' Group root for the run summary. The key names in its Attributes class are never
            ''' combined with Path in this code.
            ''' </summary>
            Public Const Path As String = "Results/Unsteady/Summary/"

            Class Attributes
                ''' <summary>
                ''' "FP32" appears only in the constant's identifier; the key text itself is
                ''' "Maximum WSEL Error".
                ''' </summary>
                Public Const MaxWSELErrorFP32 As String = "Maximum WSEL Error"
                Public Const RunTimeWindow As String = "Run Time Window"
                Public Const Solution As String = "Solution"
                Public Const TimeSlnWentUnstable As String = "Time Solution Went Unstable"
                Public Const TimeStampSolnWentUnstable As String = "Time Stamp Solution Went Unstable"
                Public Const VolAccounting As String = "Vol Accounting"
                Public Const VolAccounting2DBDry As String = "Vol Accounting 2D Bdry"
                Public Const VolAccountingCellEnd As String = "Vol Accounting Cell End"
                Public Const VolAccountingCellStart As String = "Vol Accounting Cell Start"
                Public Const VolAccountingDSOutflow As String = "Vol Accounting DS Outflow"
                Public Const VolAccountingErr As String = "Vol Accounting Error"
                Public Const VolAccountingErrPct As String = "Vol Accounting Error Percentage"
                Public Const VolAccountingGroundwater As String = "Vol Accounting Groundwater"
                Public Const VolAccountingLSPumpDiv As String = "Vol Accounting LS, Pump Div"
                Public Const VolAccountingLatHydro As String = "Vol Accounting Lat Hydro"
                Public Const VolAccountingUSInflow As String = "Vol Accounting US Inflow"
            End Class
        End Class
    End Class

    Public Class Steady
        ''' <summary>
        ''' Steady results follow the unsteady layout, with "Steady Profiles" in place of "Unsteady
        ''' Time Series". Only 1D cross-section and storage-area paths are defined in this class.
        ''' </summary>
        Public Const Path As String = "Results/Steady/"

        ''' <summary>
        ''' Prefix equal to CrossSections.BASE without its "Cross Sections/" tail; each is written
        ''' out separately.
        ''' </summary>
        Public Const BaseOutput As String = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/"

        ''' <summary>
        ''' Same dispatch rule as the unsteady 1D version: Elevation and Flow map, and anything else
        ''' throws. The strings repeat CrossSections.WaterSurface and .Flow literally.
        ''' </summary>
        Public Shared Function GetDatasetName1D(mt As MapTypes) As String
            If mt = MapTypes.Elevation Then
                Return "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Water Surface"
            ElseIf mt = MapTypes.Flow Then
                Return "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Flow"
            End If
            Throw New NotImplementedException
        End Function
        ''' <summary>
        ''' Maps only Elevation, to the value of StorageAreas.WaterSurface; any other type throws.
        ''' </summary>
        Public Shared Function GetDatasetNameSA(mt As MapTypes) As String
            If mt = MapTypes.Elevation Then
                Return "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Storage Areas/Water Surface"
            End If
            Throw New NotImplementedException
        End Function

        Class CrossSections
            Public Const BASE As String = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/"
            ''' <summary>
            ''' Private, so callers reach this folder only through the encroachment constants. It
            ''' sits under the cross-section group with a trailing slash.
            ''' </summary>
            Private Const AdditionalVarFolder As String = BASE & "Additional Variables/"

            ''' <summary>
            ''' Left and right encroachment stations are separate datasets in the Additional
            ''' Variables folder.
            ''' </summary>
            Public Const LeftEncroachmentStations As String = AdditionalVarFolder & "Encroachment Station Left"
            Public Const RightEncroachmentStations As String = AdditionalVarFolder & "Encroachment Station Right"

            Public Const WaterSurface As String = BASE & "Water Surface"
            Public Const Flow As String = BASE & "Flow"
        End Class

        Class StorageAreas
            Public Const BASE As String = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Storage Areas/"
            Public Const WaterSurface As String = BASE & "Water Surface"
        End Class

        Class Summary
            ''' <summary>
            ''' Group root with a trailing slash; no child names are defined for it here.
            ''' </summary>
            Public Const Path As String = "Results/Steady/Summary/"
        End Class

        Class Output
            Public Const Path As String = "Results/Steady/Output/"
        End Class

    End Class

    Public Class Sediment
        ''' <summary>
        ''' Sediment paths use "Output Blocks/Sediment" directly below the root, with no "Output/"
        ''' level as in the unsteady and steady layouts.
        ''' </summary>
        Public Const Path As String = "Results/Sediment/"

        Public Const BaseOutput As String = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/"

        Class CrossSections
            Public Const BASE As String = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/Cross Sections/"

            ''' <summary>
            ''' Every cross-section sediment dataset is BASE plus a name. The three wrappers below
            ''' fix the name, so GetFlowDataset returns BASE &amp; "Flow".
            ''' </summary>
            Public Shared Function GetDataset(dsetName As String) As String
                Return BASE & dsetName
            End Function
            Public Shared Function GetFlowDataset() As String
                Return GetDataset("Flow")
            End Function
            Public Shared Function GetWSELDataset() As String
                Return GetDataset("Water Surface")
            End Function
            Public Shared Function GetVelocityDataset() As String
                Return GetDataset("Velocity")
            End Function
        End Class
    End Class

    Public Class Uncertainty
        ''' <summary>
        ''' These are shared fields, not constants, and they are initialized in declaration order
        ''' when the class is first used. CrossSections reads BASE, so BASE must stay declared
        ''' first; otherwise CrossSections would be built from Nothing as "/Cross Sections". BASE
        ''' has no trailing slash, which is why the suffix starts with "/".
        ''' </summary>
        Private Shared BASE As String = "Results/Uncertainty Analysis"
        ''' <summary>
        ''' As a shared field it can be reassigned at runtime, and every later reader sees the new
        ''' value. Changing BASE afterwards does not update this value, because it was computed once
        ''' at initialization.
        ''' </summary>
        Public Shared CrossSections As String = BASE & "/Cross Sections"
    End Class

End Class
End Namespace
