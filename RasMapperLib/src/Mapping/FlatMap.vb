Imports System.Collections.Generic
Imports System.Linq

Namespace Mapping
''' <summary>
''' Represents a mesh map comprised of max velocity, depth, etc. over the specific dimensions of a rectangle defined by the minimum and maximum
''' values of a single cell's faces in a mesh
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class FlatMeshMap
    Inherits MeshMap
    ''' <summary>
    ''' Each entry pairs a cell index with the map points that cell covers. The list is held by
    ''' reference, so changes made through the caller's list also show up here.
    ''' </summary>
    Public Cells As List(Of FlatCellMap)

    Public Sub New(meshIdx As Integer, cellList As List(Of FlatCellMap), uniqueFaces As List(Of Integer), uniqueFacepoints As List(Of Integer))
        MyBase.New(meshIdx, uniqueFaces, uniqueFacepoints)
        Me.Cells = cellList
    End Sub

    ''' <summary>
    ''' Returns list of cells in the Flat Map
    ''' </summary>
    Public Overrides Function UniqueCells() As List(Of Integer)
        ' Returns one index per entry in Cells, in list order. No Distinct is applied, so a cell
        ' listed twice appears twice.
        Return (From cell In Cells
                Select cell.Index).ToList()
    End Function
End Class

''' <summary>
''' Represents the data points over a rectangle defined by the minimum and maximum values of a single cell's faces
''' </summary>
<System.Diagnostics.DebuggerDisplay("Cell {Index}: {MapPoints.Count} points")> _
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class FlatCellMap
    Public Index As Integer
    Public MapPoints As New List(Of Integer)

    ''' <summary>
    ''' The points argument replaces the empty list created by the field initializer, so passing
    ''' Nothing leaves MapPoints as Nothing.
    ''' </summary>
    Public Sub New(c As Integer, points As List(Of Integer))
        Index = c
        MapPoints = points
    End Sub
End Class

End Namespace
