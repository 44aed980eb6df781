Imports ZeroFormatter
Namespace Render
    ''' <summary>
    ''' ZeroFormatter lays fields out by their Index values. Renumbering or reusing an index breaks
    ''' previously serialized data, so new fields take the next free index.
    ''' </summary>
    <ZeroFormattable, System.Runtime.InteropServices.ComVisible(False)>
    Public Structure WaterSurfaceRendererValues

        ''' <summary>
        ''' A structure always keeps its parameterless constructor, so Dim or New without arguments
        ''' gives a value whose every array field is Nothing.
        ''' </summary>
        <Index(0)> Public XSWaterSurfaces() As Single
        ''' <summary>
        ''' Each element is a two-Single tuple, which is a reference type, so any element of the
        ''' array may itself be Nothing.
        ''' </summary>
        <Index(1)> Public XSEncroachments() As Tuple(Of Single, Single)
        <Index(2)> Public StorageAreaWS() As Single
        ''' <summary>
        ''' MeshCellWaterSurfaces is jagged, so each inner array may have its own length and may be
        ''' Nothing on its own.
        ''' </summary>
        <Index(3)> Public MeshCellWaterSurfaces()() As Single
        <Index(4)> Public MeshCellFPLocalVels()()() As Single 'Cell/FP/Velstep'

        ''' <summary>
        ''' This overload leaves MeshCellFPLocalVels as Nothing.
        ''' </summary>
        Public Sub New(xsWatSurf() As Single, xsEncroach() As Tuple(Of Single, Single), saWS() As Single, meshCellWS()() As Single)
            ' The arrays are stored by reference, not copied, so later changes the caller makes to
            ' them show through this value.
            Me.XSWaterSurfaces = xsWatSurf
            Me.XSEncroachments = xsEncroach
            Me.StorageAreaWS = saWS
            Me.MeshCellWaterSurfaces = meshCellWS
        End Sub

        ''' <summary>
        ''' Every field is set here, so only this overload fills all five indexes at once.
        ''' </summary>
        Public Sub New(xsWatSurf() As Single, xsEncroach() As Tuple(Of Single, Single), saWS() As Single, meshCellWS()() As Single, meshcellFPLocalVels()()() As Single)
            Me.XSWaterSurfaces = xsWatSurf
            Me.XSEncroachments = xsEncroach
            Me.StorageAreaWS = saWS
            Me.MeshCellWaterSurfaces = meshCellWS
            Me.MeshCellFPLocalVels = meshcellFPLocalVels
        End Sub


    End Structure

    ''' <summary>
    ''' Same serialization rule: Index values fix the stored layout.
    ''' </summary>
    <ZeroFormattable, System.Runtime.InteropServices.ComVisible(False)>
    Public Structure VelocityRendererValues

        ''' <summary>
        ''' As with the other structure, a parameterless New leaves all eight fields Nothing.
        ''' </summary>
        <Index(0)> Public XSSubsectionVels()() As Single
        <Index(1)> Public FlowXS() As Single
        <Index(2)> Public WaterSurfaceXS() As Single
        ''' <summary>
        ''' MeshFaceVelocities and MeshCellWaterSurface are jagged, so their inner arrays may differ
        ''' in length from one another.
        ''' </summary>
        <Index(3)> Public MeshFaceVelocities()() As Single
        <Index(4)> Public MeshCellWaterSurface()() As Single
        ''' <summary>
        ''' Holds one tuple of two vectors per face.
        ''' </summary>
        <Index(5)> Public MeshFaceTrueVelocities()() As Tuple(Of ParticleTracking.Vector2D, ParticleTracking.Vector2D)
        <Index(6)> Public MeshFaceWSValues()() As RasMapperLib.Mesh.FaceValues
        <Index(7)> Public MeshFPVels()() As RasMapperLib.Mesh.FacePointVels

        ''' <summary>
        ''' This overload leaves MeshFaceWSValues and MeshFPVels as Nothing.
        ''' </summary>
        Public Sub New(xsSubVels()() As Single, flowCrossSection() As Single, wsXS() As Single, meshFaceVels()() As Single, meshCellWS()() As Single, meshFaceTrueVels()() As Tuple(Of ParticleTracking.Vector2D, ParticleTracking.Vector2D))
            ' Fields are assigned straight from the arguments with no checks, so a Nothing
            ' argument is stored as Nothing and arrays are shared with the caller.
            Me.XSSubsectionVels = xsSubVels
            Me.FlowXS = flowCrossSection
            Me.WaterSurfaceXS = wsXS
            Me.MeshFaceVelocities = meshFaceVels
            Me.MeshCellWaterSurface = meshCellWS
            Me.MeshFaceTrueVelocities = meshFaceTrueVels
        End Sub

        ''' <summary>
        ''' This overload sets all eight fields, so it is the only one that carries face values and
        ''' face-point velocities.
        ''' </summary>
        Public Sub New(xsSubVels()() As Single, flowCrossSection() As Single, wsXS() As Single, meshFaceVels()() As Single, meshCellWS()() As Single, meshFaceTrueVels()() As Tuple(Of ParticleTracking.Vector2D, ParticleTracking.Vector2D), meshFaceWSVals()() As RasMapperLib.Mesh.FaceValues, meshFPVels()() As RasMapperLib.Mesh.FacePointVels)
            Me.XSSubsectionVels = xsSubVels
            Me.FlowXS = flowCrossSection
            Me.WaterSurfaceXS = wsXS
            Me.MeshFaceVelocities = meshFaceVels
            Me.MeshCellWaterSurface = meshCellWS
            Me.MeshFaceTrueVelocities = meshFaceTrueVels
            Me.MeshFaceWSValues = meshFaceWSVals
            Me.MeshFPVels = meshFPVels
        End Sub

    End Structure

End Namespace
