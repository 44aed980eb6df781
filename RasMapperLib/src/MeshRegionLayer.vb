' Holds refinement-region polygons for 2D flow areas, adding breakline-style spacing columns to
' the mesh polygon layer and exposing their table names and disk names separately. Adding,
' modifying or deleting a region passes the affected polygon to the geometry's 2D flow area. A new
' region gets a unique name that stays flagged as default until SetFeatureName replaces it. A
' layer built from a DataTable, as Clone builds one, has no geometry and sends no notifications.
' Migrate copies the region group between HDF files without loading it.
Imports System.Data

Public Class MeshRegionLayer
    Inherits MeshPolygonLayer
    Implements IEnforceBreaklineLayer

    Public Const sPerimeterSpacing As String = "Perimeter Spacing"
    Public Const sNearRepeats As String = "Near Repeats"
    Public Const sFarSpacing As String = "Far Spacing"

    ''' <summary>
    ''' This is also the starting value of _HDFGroupName and the group that Migrate copies.
    ''' </summary>
    Public Const DefaultHDFGroupName As String = "Geometry/2D Flow Area Refinement Regions"

    Private _HDFGroupName As String = DefaultHDFGroupName
    Public Overrides Property SimpleFeatureTypeName As String = "Region"
    ''' <summary>
    ''' Near spacing is stored under the "Perimeter Spacing" key, and near repeats are "Near
    ''' Repeats" in the table but "Near Spacing Repeats" on disk, so column names and disk names
    ''' cannot be swapped for each other.
    ''' </summary>
    Private _NearSpacingColumnName As String = sPerimeterSpacing
    Private _NearSpacingDiskName As String = sPerimeterSpacing
    Private _FarSpacingColumnName As String = sFarSpacing
    Private _FarSpacingDiskName As String = sFarSpacing
    Private _NearRepeatsColumnName As String = sNearRepeats
    Private _NearRepeatsDiskName As String = "Near Spacing Repeats"

    Public Overrides ReadOnly Property HDFGroupName As String
        Get
            Return _HDFGroupName
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Refinement Regions"
        End Get
    End Property

    Public ReadOnly Property NearSpacingColumnName As String Implements IEnforceBreaklineLayer.NearSpacingColumnName
        Get
            Return _NearSpacingColumnName
        End Get
    End Property

    Public ReadOnly Property NearSpacingDiskName As String Implements IEnforceBreaklineLayer.NearSpacingDiskName
        Get
            Return _NearSpacingDiskName
        End Get
    End Property

    Public ReadOnly Property FarSpacingColumnName As String Implements IEnforceBreaklineLayer.FarSpacingColumnName
        Get
            Return _FarSpacingColumnName
        End Get
    End Property

    Public ReadOnly Property FarSpacingDiskName As String Implements IEnforceBreaklineLayer.FarSpacingDiskName
        Get
            Return _FarSpacingDiskName
        End Get
    End Property

    Public ReadOnly Property NearRepeatsColumnName As String Implements IEnforceBreaklineLayer.NearRepeatsColumnName
        Get
            Return _NearRepeatsColumnName
        End Get
    End Property

    Public ReadOnly Property NearRepeatsDiskName As String Implements IEnforceBreaklineLayer.NearRepeatsDiskName
        Get
            Return _NearRepeatsDiskName
        End Get
    End Property

#Region " ctors & Clone "

    Public Sub New(ByVal geometry As RASGeometry)
        MyBase.New("Refinement Regions", geometry)
    End Sub

    Public Sub New(ByVal overrideDT As DataTable)
        MyBase.New("Refinement Regions")
        ' Because the table is copied, edits to the new layer's attributes do not reach the source
        ' table.
        OverrideFeatureTable(overrideDT.Copy)
    End Sub

    Public Overrides Function Clone() As Object
        Dim c As New MeshRegionLayer(Me.FeatureTable)
        ' Each feature's geometry is rebuilt from its Save result, and features that are not
        ' IEditableFeature are skipped here.
        For i = 0 To Me.FeatureCount - 1
            Dim f = Me.Feature(i)
            If TypeOf f Is EditLayers.IEditableFeature Then
                c.SetFeature(i, DirectCast(f, EditLayers.IEditableFeature)?.Save)
            End If
        Next
        Return c
    End Function
#End Region

    Public Shared Sub Migrate(h5r As H5Assist.H5Reader, h5w As H5Assist.H5Writer)
        If h5r.ExistsAsGroup(DefaultHDFGroupName) Then
            ' Deleting first leaves the writer with only the reader's copy of the group, not a mix
            ' with an older one.
            If h5w.ExistsAsGroup(DefaultHDFGroupName) Then h5w.Delete(DefaultHDFGroupName)
            h5r.CopyTo(h5w, DefaultHDFGroupName, DefaultHDFGroupName)
        End If
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' InitializeBreaklineColumns runs after the base columns, so the spacing columns from
        ' MeshPolygonLayer already exist.
        Me.InitializeBreaklineColumns()
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            'default naming and such
            For Each idx In args.FeatureIndicesChanged
                SetupNewRegion(idx)
                ' Geometry?. handles layers built from a DataTable, which never set the geometry.
                Me.Geometry?.D2FlowArea.NotifyMeshInputsChanged(Me.Polygon(idx))
            Next
        ElseIf args.ChangeType = FeatureChangedType.FeatureModified Then
            For Each idx In args.FeatureIndicesChanged
                Me.Geometry?.D2FlowArea.NotifyMeshInputsChanged(Me.Polygon(idx))
            Next
        ElseIf args.ChangeType = FeatureChangedType.FeatureDeleted Then
            ' Deleted regions no longer have indices, so the removed polygon objects are passed
            ' instead; TryCast gives Nothing for anything that is not a Polygon.
            For Each f In args.FeaturesDeleted
                Me.Geometry?.D2FlowArea.NotifyMeshInputsChanged(TryCast(f, RasMapperLib.Polygon))
            Next
        End If
    End Sub

    Private Sub SetupNewRegion(idx As Integer)
        ' The flag is set after naming, so it ends True even if naming clears it through
        ' SetFeatureName.
        Me.SetUniqueFeatureName(idx)
        Me.SetIsDefaultName(idx, True)
    End Sub

    Public Overrides Sub SetFeatureName(ByVal fid As Integer, newName As String)
        ' Any explicit rename marks the name as chosen rather than default.
        Me.FeatureRow(fid).Item("Name") = newName
        Me.SetIsDefaultName(fid, False)
    End Sub

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EditLayers.MeshRegionEditor(Me)
    End Function
End Class
