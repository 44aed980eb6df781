' Holds the 2D flow area break lines as a polyline layer, stores them in an HDF group, and keeps
' the flow area's mesh informed of edits. New features get a unique default name, a hidden flag
' marking that name as default, and a one-cell protection radius. Loading reads either a layout
' with an Attributes dataset or an older layout with separate name and cell-spacing datasets.
' Saving always writes the newer layout. Every feature add, change or delete is passed to the
' owning geometry's 2D flow area, but only when a geometry is attached.
Imports RasMapperLib.EditLayers

Public Class RASBreakLines
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, IEnforceBreaklineLayer

    ''' <summary>
    ''' Every HDF path this layer reads or writes is built under this group.
    ''' </summary>
    Private _HDFGroupName As String = "Geometry/2D Flow Area Break Lines"
    Private _Geometry As RASGeometry

    Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return _HDFGroupName
        End Get
    End Property

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides Property SimpleFeatureTypeName() As String = "Breakline"

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Break Lines"
        End Get
    End Property

    Public Sub New(geometry As RASGeometry)
        MyBase.New("Break Lines", geometry.SourceFilename)
        _Geometry = geometry
    End Sub
    ''' <summary>
    ''' No geometry is attached here, so Geometry stays Nothing and the null-conditional mesh
    ''' notifications in OnFeatureChanged do nothing for layers built this way, including clones.
    ''' </summary>
    Public Sub New(overrideDT As DataTable)
        MyBase.New("Break Lines")
        Me.OverrideFeatureTable(overrideDT.Copy())
    End Sub

#Region "Attributes and Attribute Table"
    Public ReadOnly Property NearSpacingColumnName As String = "Near Spacing" Implements IEnforceBreaklineLayer.NearSpacingColumnName
    Public ReadOnly Property NearSpacingDiskName As String = "Cell Spacing Near" Implements IEnforceBreaklineLayer.NearSpacingDiskName
    Public ReadOnly Property FarSpacingColumnName As String = "Far Spacing" Implements IEnforceBreaklineLayer.FarSpacingColumnName
    Public ReadOnly Property FarSpacingDiskName As String = "Cell Spacing Far" Implements IEnforceBreaklineLayer.FarSpacingDiskName
    Public ReadOnly Property NearRepeatsColumnName As String = "Near Repeats" Implements IEnforceBreaklineLayer.NearRepeatsColumnName
    Public ReadOnly Property NearRepeatsDiskName As String = "Near Repeats" Implements IEnforceBreaklineLayer.NearRepeatsDiskName
    ''' <summary>
    ''' The base columns come first, then Name, then the hidden default-name flag, then the
    ''' breakline spacing columns.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        Dim gMain As New DataColumnGroup("Node Information", True)
        AddManagedAttributeColumn("Name", "Name", GetType(String), gMain, DataColumnViewState.FreeRange)

        AddAttributeColumn(sIsDefaultName, GetType(Boolean), Nothing, DataColumnViewState.Invisible)

        Me.InitializeBreaklineColumns()
    End Sub
#End Region

#Region "HDF Storage and Loading Methods"
    Protected Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        If hr.ExistsAsGroup(HDFGroupName) Then
            Dim attributesPath As String = HDFGroupName & "/Attributes"

            ' RAS 5.0 and later!
            If Not hr.ExistsAsDataset(attributesPath) Then
                HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polylines", True, False)
                HDFLoadFeatureTable_503(hr)
                Exit Sub
            End If

            HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polyline", True, False)
            ReadManagedColumns(hr, attributesPath)
        End If
    End Sub

    Private Sub HDFLoadFeatureTable_503(hr As H5Assist.H5Reader)
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName & "/Names", "Name", Nothing)
        ' The two columns of the Cell Spacing dataset fill Near Spacing and Far Spacing, in that
        ' order.
        HDF5Storage.ReadColumns(Me, hr, HDFGroupName & "/Cell Spacing", New String() {"Near Spacing", "Far Spacing"})
    End Sub

    Protected Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer removes its group, so a later load finds nothing instead of stale break
        ' lines.
        If Me.FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
            Exit Sub
        End If

        ' Saving always uses the Polyline-plus-Attributes layout, so files in the older layout are
        ' upgraded on their next save.
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePolylineFeatures(Me, hw, HDFGroupName & "/Polyline")
        WriteManagedColumns(hw, HDFGroupName & "/Attributes")
    End Sub
#End Region

#Region "Copy methods"
    Public Overrides Function Clone() As Object
        ' The new layer starts from a copy of this attribute table and has no geometry attached.
        Dim nl As New RASBreakLines(Me.FeatureTable)
        For i As Integer = 0 To Me.FeatureCount - 1
            Dim f As Feature = Me.Feature(i)
            ' Only editable features get their saved shape copied into the clone at the same
            ' index.
            If TypeOf f Is IEditableFeature Then
                nl.SetFeature(i, (TryCast(f, IEditableFeature))?.Save)
            End If
        Next
        Return nl
    End Function
#End Region

#Region "Editing-Related Members and Methods"
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            For Each fid As Integer In args.FeatureIndicesChanged
                SetupNewBreakline(fid)
                ' Geometry?.D2FlowArea stops at a null geometry, but it does not guard against a
                ' null D2FlowArea.
                Geometry?.D2FlowArea.NotifyMeshInputsChanged(Me.GetPolyline(fid))
            Next
        ElseIf args.ChangeType = FeatureChangedType.FeatureModified Then
            For Each fid As Integer In args.FeatureIndicesChanged
                Geometry?.D2FlowArea.NotifyMeshInputsChanged(Me.GetPolyline(fid))
            Next
        ElseIf args.ChangeType = FeatureChangedType.FeatureDeleted Then
            For Each f As Feature In args.FeaturesDeleted
                ' Deleted features are read from FeaturesDeleted because their indices are no
                ' longer valid; a feature that is not a Polyline is passed on as Nothing.
                Geometry?.D2FlowArea.NotifyMeshInputsChanged(TryCast(f, Polyline))
            Next
        End If
    End Sub

    Private Sub SetupNewBreakline(blIdx As Integer)
        'Give new break line a default unique name 
        SetUniqueFeatureName(blIdx)
        ' The flag is set after naming, so it ends up True even if naming goes through
        ' SetFeatureName, which clears it.
        SetIsDefaultName(blIdx, True)

        'Set the  break line protection radius for all new break lines
        Me.SetEnforceOneCellProtectionRadius(blIdx, True)
    End Sub

    ''' <summary>
    ''' A name set through this method counts as user-chosen, so the default-name flag is cleared.
    ''' </summary>
    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        Me.FeatureRow(fid).Item("Name") = newName
        SetIsDefaultName(fid, False)
    End Sub

    Public Function GetIsDefaultName(fid As Integer) As Boolean
        Return Me.FeatureTable.GetBoolean(fid, sIsDefaultName)
    End Function

    Public Sub SetIsDefaultName(fid As Integer, value As Boolean)
        Me.FeatureRow(fid).Item(sIsDefaultName) = value
    End Sub

    Public Overrides Function GetFeatureEditor() As FeatureEditor
        Return New BreaklineEditor(Me)
    End Function
#End Region

End Class
