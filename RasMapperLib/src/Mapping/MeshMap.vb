Imports System.Collections.Generic

Namespace Mapping
''' <summary>
''' Holds the mapping values from the incoming computational mesh to the output results for a depth/wsel/velocity surface
''' </summary>
Public MustInherit Class MeshMap

    ''' <summary>
    ''' Index of the mesh this map was built from, fixed at construction.
    ''' </summary>
    Public ReadOnly Property MeshIndex As Integer
    Public ReadOnly Property UniqueFaces As List(Of Integer)
    Public ReadOnly Property UniqueFacePoints As List(Of Integer)

    ''' <summary>
    ''' Both lists are stored by reference, not copied.
    ''' </summary>
    Public Sub New(meshIdx As Integer, uniqueFaces As List(Of Integer), uniqueFacepoints As List(Of Integer))
        _MeshIndex = meshIdx
        _UniqueFaces = uniqueFaces
        _UniqueFacePoints = uniqueFacepoints
    End Sub

    ''' <summary>
    ''' Each derived class defines which cells the map covers; FlatMeshMap takes them from its Cells
    ''' list.
    ''' </summary>
    Public MustOverride Function UniqueCells() As List(Of Integer)

End Class
End Namespace
