' Keeps a point layer of named initial-condition points and turns them into starting elevations
' for each cell of every 2D flow area mesh. Loading and saving go through the IGeometryLayer
' wrappers into HDF5Storage, with point geometry and names kept as separate datasets under one
' group. EnsureInitialConditions decides through NeedToRecompute whether to run
' ComputeInitialConditions. That method reads the named elevations from the source file and writes
' one elevation array per flow area back into the same file. GetSAD2Name and GetCellIndex share
' FindMeshCell to locate the flow area and mesh cell under a given point.
Option Explicit On
Option Strict Off
Imports System.Windows.Forms
Imports RasMapperLib.Utility

Public Class RASInitialConditionPoints
    Inherits PointFeatureLayer
    Implements RasMapperLib.IGeometryLayer

    ''' <summary>
    ''' Public so other code can reach these datasets; "/Points" and "/Names" are appended to it for
    ''' the two datasets this layer stores.
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/Initial Condition Points"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Private _SimpleFeatureTypeName As String

    Private _Geometry As RASGeometry

    Public Overrides Property SimpleFeatureTypeName() As String
        Get
            Return _SimpleFeatureTypeName
        End Get
        Set(ByVal Value As String)
            _SimpleFeatureTypeName = Value
        End Set
    End Property

    Public ReadOnly Property Geometry() As RasMapperLib.RASGeometry Implements RasMapperLib.IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    ''' <summary>
    ''' geometry must not be Nothing, because its SourceFilename is read before the base constructor
    ''' runs; that file is also the one ComputeInitialConditions writes into.
    ''' </summary>
    Public Sub New(ByVal geometry As RasMapperLib.RASGeometry)
        MyBase.New("Initial Condition Points", geometry.SourceFilename)
        SimpleFeatureTypeName = "IC Points"
        _Geometry = geometry
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' ComputeInitialConditions matches the values in this column against the Names dataset, so
        ' each name here selects the elevation used for its point.
        AddAttributeColumn("Name", GetType(String), Nothing, DataColumnViewState.FreeRange)
    End Sub

    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Assist.H5Reader)
        ' Points and names are separate datasets, so a point's name comes from the same row of the
        ' Names dataset; the same two paths are written in HDFSaveFeatureTable.
        HDF5Storage.ReadPointFeatures(Me, hr, HDFGroupName + "/Points")
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName + "/Names", "Name", Nothing)
    End Sub

    Private Sub IGeometryLayer_HDFLoadFeatureTable(ByVal hr As H5Assist.H5Reader) Implements RasMapperLib.IGeometryLayer.HDFLoadFeatureTable
        HDFLoadFeatureTable(hr)
    End Sub

    Protected Sub HDFSaveFeatureTable(ByVal hw As H5Assist.H5Writer)
        ' The group is created first so the Points and Names datasets below have a parent to be
        ' written into.
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePointFeatures(Me, hw, HDFGroupName + "/Points")
        HDF5Storage.WriteStringColumn(Me, hw, HDFGroupName + "/Names", "Name")
    End Sub

    Private Sub IGeometryLayer_HDFSaveFeatureTable(ByVal hw As H5Assist.H5Writer) Implements RasMapperLib.IGeometryLayer.HDFSaveFeatureTable
        HDFSaveFeatureTable(hw)
    End Sub

    ''' <summary>
    ''' Returns True when no recompute is needed. Otherwise it returns the result of
    ''' ComputeInitialConditions, which is False only when that method caught an exception.
    ''' </summary>
    Public Function EnsureInitialConditions() As Boolean
        Dim fileChanged As Boolean
        If NeedToRecompute() Then
            fileChanged = ComputeInitialConditions()
        Else
            fileChanged = True
        End If
        Return fileChanged
    End Function

    Private Function NeedToRecompute() As Boolean
        With Geometry
            ' Result files, geometries with no 2D flow areas, and layers with no IC points all
            ' skip the computation.
            If .IsResultFile Then Return False
            If .D2FlowArea.FeatureCount = 0 Then Return False
            Return FeatureCount() > 0
        End With
    End Function

    ''' <summary>
    ''' Has the event-handler signature so it can be attached to a UI event. It shows a wait cursor
    ''' only while computing and replots after the cursor is restored.
    ''' </summary>
    Private Sub ComputeInitialConditions(ByVal sender As Object, ByVal e As System.EventArgs)

        Using New WaitCursor(SharedData.RasMapper)
            ComputeInitialConditions()
        End Using
        SharedData.RASMapperReplot(Nothing)

    End Sub

    Public Function ComputeInitialConditions() As Boolean
        Try
            Console.WriteLine("LAYER=" & Name)

            ' The suppressor covers ResetFeatureTable and the whole computation below.
            Using New FeatureTableReloadSuppressor(Me)
                ResetFeatureTable()
                ' Opens the layer's own source file for writing; the Using block disposes the
                ' writer even when an exception jumps to the Catch.
                Using hw As New H5Assist.H5Writer(SourceFilename, True, False)
                    Dim p As String = "Event Conditions\Unsteady\Initial Conditions\"
                    ' With no Initial Conditions group, nothing is written and the method still
                    ' returns True.
                    If hw.ExistsAsGroup(p) Then
                        Dim ICNames() As String = Nothing
                        Dim ICElevations() As Single = Nothing
                        ' Names and Elevations are parallel arrays: the position of a name in
                        ' Names selects its value in Elevations.
                        hw.ReadDataset(p + "Names", ICNames)
                        hw.ReadDataset(p + "Elevations", ICElevations)

                        ' loop through flow areas, find all the IC points in the flow area
                        For i As Integer = 0 To Geometry.D2FlowArea.FeatureCount - 1

                            ' get mesh for this flow area
                            Dim mesh As MeshFV2D = Geometry.D2FlowArea.Mesh(i)
                            Dim faName As String = Geometry.D2FlowArea.GetFeatureName(i)
                            Dim meshExtent As Extent = mesh.GetExtent()
                            ' Holds one value per mesh cell; Single.MinValue marks cells that no
                            ' IC point sets.
                            Dim elevArray(mesh.CellCount - 1) As Single
                            Utility.Math.ArraySetAll(elevArray, Single.MinValue)

                            ' set all points contained in extent as IC Point elevations
                            For j As Integer = 0 To Me.FeatureCount - 1
                                Dim pnt As Point = Me.Point(j)
                                Dim icName As String = Me.GetFeatureName(j)
                                ' Skips points with no geometry, and uses the cheap extent test
                                ' before the cell search in GetCell.
                                If pnt IsNot Nothing AndAlso meshExtent.Contains(pnt) Then
                                    Dim icIdx As Integer = mesh.GetCell(pnt.PointM)
                                    If icIdx <> -1 Then
                                        ' Example: Names {"A","B"} with Elevations {10.5, 12.0},
                                        ' and a point named "B" lying in cell 7, sets elevArray(7)
                                        ' to 12.0. A point whose name is not in Names leaves its
                                        ' cell at Single.MinValue. If two points fall in the same
                                        ' cell, the later feature index wins.
                                        Dim nameIdx As Integer = ICNames.IndexOf(icName)
                                        If nameIdx <> -1 Then
                                            elevArray(icIdx) = ICElevations(nameIdx)
                                        End If
                                    End If
                                End If
                                ' write ICs for this flow area
                                hw.WriteArray(p + "\2D Flow Areas\" + faName, elevArray)
                            Next
                        Next
                    End If
                End Using
                ' Reached after the writer is closed, whether or not the Initial Conditions group
                ' existed.
                Return True

            End Using
        Catch ex As Exception
            ' Any failure reading, searching or writing is reported without rethrowing, and the
            ' caller sees False.
            SharedData.ReportMessage("Error computing BC Lines connectivity", False, False)
            Return False
        End Try

    End Function

    Private Sub SetElevations()
    End Sub

    ''' <summary>
    ''' Name of the 2D flow area with a mesh cell containing point fid, or "" when there is none.
    ''' </summary>
    Public Function GetSAD2Name(fid As Integer) As String
        Dim cellIdx As Integer
        Dim areaIdx As Integer = FindMeshCell(fid, cellIdx)
        Return If(areaIdx = -1, "", Geometry.D2FlowArea.GetFeatureName(areaIdx))
    End Function

    ''' <summary>
    ''' Index of the mesh cell containing point fid in that 2D flow area, or -1 when there is none.
    ''' </summary>
    Public Function GetCellIndex(fid As Integer) As Integer
        Dim cellIdx As Integer
        FindMeshCell(fid, cellIdx)
        Return cellIdx
    End Function

    ''' <summary>
    ''' Returns the first 2D flow area whose mesh has a cell containing point fid (the same test as
    ''' ComputeInitialConditions), with that cell in cellIdx; -1 and -1 when there is none.
    ''' </summary>
    Private Function FindMeshCell(fid As Integer, ByRef cellIdx As Integer) As Integer
        ' Set before any early return, so callers get -1 both for a missing point and when no mesh
        ' contains it.
        cellIdx = -1
        Dim pnt As Point = Me.Point(fid)
        If pnt Is Nothing Then Return -1
        For i As Integer = 0 To Geometry.D2FlowArea.FeatureCount - 1
            Dim mesh As MeshFV2D = Geometry.D2FlowArea.Mesh(i)
            ' Flow areas without a mesh are skipped. The extent test filters out a mesh before
            ' GetCell searches it.
            If mesh Is Nothing OrElse Not mesh.GetExtent().Contains(pnt) Then Continue For
            cellIdx = mesh.GetCell(pnt.PointM)
            ' When flow areas overlap, the first one in feature order with a matching cell wins,
            ' and later areas are never checked.
            If cellIdx <> -1 Then Return i
        Next
        Return -1
    End Function

End Class
