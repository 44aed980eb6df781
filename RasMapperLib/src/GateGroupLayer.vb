' Gate groups as a polygon feature layer whose rows hold each group's gate data (size, invert,
' method and coefficients), stored under "Geometry/Structures/Gate Groups" in the geometry HDF
' file. On load, one null polygon is added per attribute row and the managed columns are filled
' from the file. The shapes come from RecomputePolygon, which builds each group's polygon from the
' gate openings layer; that layer and the Width column are reported as the layer's dependencies.
' In result files, right-clicking a group offers plots of its time series, read from the
' structure's result group. Links to structures go through the shared structure-element helpers.
Imports System.Windows.Forms
Imports System.Drawing

Imports RasMapperLib.EditLayers
Imports H5Assist
Imports Utility.Progress

Public Class GateGroupLayer
    Inherits DependentPolygonFeatureLayer
    Implements IGeometryLayer
    Implements IGroupStructureElementLayer
    Implements Structures.IGroupLayer


    ''' <summary>
    ''' Passed to the base constructor as the layer name.
    ''' </summary>
    Public Const sGateGroups As String = "Gate Groups"

    ''' <summary>
    ''' This is both the group holding this layer's table and the parent of the openings layer's
    ''' group, so the two layers share one HDF subtree.
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/Structures/Gate Groups"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property
    ''' <summary>
    ''' Each column constant is both the column key and its caption, since
    ''' LoadDefaultAttributeColumns passes it twice.
    ''' </summary>
    Public Const sWidth As String = "Width"
    Public Const sHeight As String = "Height"
    Public Const sInvert As String = "Invert"
    Public Const sMethod As String = "Method"

    Public Const sSluiceCoef As String = "Sluice Coef"
    Public Const sRadialCoef As String = "Radial Coef"
    Public Const sExpTrunion As String = "Exp Trunion"
    Public Const sExpOpen As String = "Exp Open"
    Public Const sExpHead As String = "Exp Head"
    Public Const sTrunionHeight As String = "Trunion Height"

    Public Const sOrificeCoef As String = "Orifice Coef"
    Public Const sHeadRef As String = "Head Ref"
    Public Const sUseOgee As String = "Use Ogee"
    Public Const sUseSharp As String = "Use Sharp"
    Public Const sWeirCoef As String = "Weir Coef"
    Public Const sDesignHead As String = "Design Head"
    Public Const sDesignHeight As String = "Design Height"
    Public Const sUseRehbok As String = "Use Rehbok"
    Public Const sUseKVC As String = "Use KVC"
    Public Const sKVCMethod As String = "KVC Method"
    Public Const sUserCurveSet As String = "User Curve Set"


    Public Overrides Property SimpleFeatureTypeName As String = "Gate Group"

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property


    ''' <summary>
    ''' Nothing in this class assigns the field, so editing stays off for this layer.
    ''' </summary>
    Private _AllowEditing As Boolean = False
    Public Overrides ReadOnly Property AllowEditing As Boolean
        Get
            Return _AllowEditing
        End Get
    End Property


    ''' <summary>
    ''' The geometry's source file becomes the layer's source, so its reads and writes target that
    ''' file.
    ''' </summary>
    Public Sub New(ByVal geom As RASGeometry)
        MyBase.New(sGateGroups, geom.SourceFilename)
        _Geometry = geom
    End Sub

    ''' <summary>
    ''' Base and common columns are created first. Every column added here is managed, which lets
    ''' ReadManagedColumns and WriteManagedColumns move it to and from the Attributes dataset, and
    ''' each is shown grayed out.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        InitializeCommonColumns()

        Dim culvParamGroup As DataColumnGroup = New DataColumnGroup("Culvert Information", True)
        AddManagedAttributeColumn(sWidth, sWidth, GetType(Single), culvParamGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sHeight, sHeight, GetType(Single), culvParamGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sInvert, sInvert, GetType(Single), culvParamGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sMethod, sMethod, GetType(String), culvParamGroup, DataColumnViewState.GrayedOut)

        Dim coeffParamsGroup As DataColumnGroup = New DataColumnGroup("Coefficients", True)
        AddManagedAttributeColumn(sSluiceCoef, sSluiceCoef, GetType(Single), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sRadialCoef, sRadialCoef, GetType(Single), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sExpTrunion, sExpTrunion, GetType(Single), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sExpOpen, sExpOpen, GetType(Single), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sExpHead, sExpHead, GetType(Single), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sTrunionHeight, sTrunionHeight, GetType(Single), coeffParamsGroup, DataColumnViewState.GrayedOut)

        AddManagedAttributeColumn(sOrificeCoef, sOrificeCoef, GetType(Single), coeffParamsGroup, DataColumnViewState.GrayedOut)
        ' Head Ref and KVC Method are stored as integer codes, unlike the Single coefficients
        ' around them.
        AddManagedAttributeColumn(sHeadRef, sHeadRef, GetType(Integer), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sUseOgee, sUseOgee, GetType(Boolean), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sUseSharp, sUseSharp, GetType(Boolean), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sWeirCoef, sWeirCoef, GetType(Single), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sDesignHead, sDesignHead, GetType(Single), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sDesignHeight, sDesignHeight, GetType(Single), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sUseRehbok, sUseRehbok, GetType(Boolean), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sUseKVC, sUseKVC, GetType(Boolean), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sKVCMethod, sKVCMethod, GetType(Integer), coeffParamsGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sUserCurveSet, sUserCurveSet, GetType(String), coeffParamsGroup, DataColumnViewState.GrayedOut)


    End Sub

    ''' <summary>
    ''' Handling for reading and writing of the feature table.
    ''' </summary>
    Public Sub HDFLoadFeatureTable(ByVal hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' If the group or the Attributes dataset is missing, the layer is left with no features
        ' and no error is raised.
        If Not hr.ExistsAsGroup(HDFGroupName) Then Return
        Dim attTable = "Geometry/Structures/Gate Groups/Attributes"

        If Not hr.ExistsAsDataset(attTable) Then
            Return
        End If

        ' The dataset's first dimension is its row count. One placeholder polygon is added per row
        ' so that feature IDs exist before ReadManagedColumns fills the matching rows; a 3-row
        ' table, for example, yields features 0, 1 and 2.
        Dim numLines As Integer = CInt(hr.GetDatasetDimensions(attTable)(0))
        For i = 0 To numLines - 1
            Me.AddFeature(RasMapperLib.Polygon.NullPolygon)
        Next
        ReadManagedColumns(hr, attTable)
    End Sub

    Public Sub HDFSaveFeatureTable(ByVal hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

        ' With no groups, the whole HDF group is deleted instead of an empty table being written.
        ' Because the openings group sits beneath it, this also removes whatever the openings
        ' layer stored there.
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
            Return
        End If

        hw.CreateGroup(HDFGroupName)
        WriteManagedColumns(hw, "Geometry/Structures/Gate Groups/Attributes")
    End Sub

    ''' <summary>
    ''' The stored placeholder is replaced by a polygon the shared helper builds from this group's
    ''' openings in Geometry.GateOpenings, which is why that layer appears in GetLayerDependencies.
    ''' </summary>
    Protected Overrides Function RecomputePolygon(fid As Integer) As Polygon
        Return StructureElementLayerExtensions.RecomputePolygon(Of GateGroupLayer, GateOpeningLayer)(Me, Geometry.GateOpenings, fid)
    End Function

    Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        ' The plot menu is added only for result files with results loaded and at least one
        ' readable variable; otherwise only the base items appear.
        If Geometry.IsResultFile AndAlso Geometry.Results IsNot Nothing Then
            Dim varList As List(Of TimeSeriesVariable) = Me.ReadResultVariables(fid)
            If varList IsNot Nothing AndAlso varList.Count > 0 Then

                Dim plotMenuItem As New ToolStripMenuItem("  Plot Gate Group Variables", Nothing)
                cms.Items.Add(plotMenuItem)
                For i = 0 To varList.Count - 1

                    ' tsv is declared inside the loop, so each handler plots its own variable. The
                    ' profile times are taken from Geometry.Results when the item is clicked, not
                    ' when the menu is built.
                    Dim tsv = varList(i)
                    plotMenuItem.DropDownItems.Add("  " + tsv.VariableName,
                                           Nothing, Sub(ob As Object, ev As EventArgs) PlotTimeSeriesVariable(fid, Geometry.Results.ProfileDateTimes, tsv))
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' The path is the structure's result group, then "Gate Groups", then the feature name, so a
    ''' group's name decides which dataset is read. Returns Nothing for a non-result geometry or a
    ''' group with no structure (negative index).
    ''' </summary>
    Public Function ReadResultVariables(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then Return Nothing
        Dim structInd = GetStructureIndex(fid)
        If structInd < 0 Then Return Nothing

        Dim fullGrpName = Geometry.Structures.GetResultGroupName(structInd) + "/" + "Gate Groups" + "/" + GetFeatureName(fid)
        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, fullGrpName)
    End Function

    ''' <summary>
    ''' Reads the structure variables for the DSS output for the cross section
    ''' </summary>
    Public Function ReadResultVariables_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then Return Nothing
        Dim structInd = GetStructureIndex(fid)
        If structInd < 0 Then Return Nothing

        Dim fullGrpName = Geometry.Structures.GetResultGroupName(structInd) + "/" + "Gate Groups" + "/" + GetFeatureName(fid)
        ' Every occurrence of "Base Output" in the path becomes the hydrograph output name; a path
        ' without that text is read unchanged.
        fullGrpName = fullGrpName.Replace("Base Output", "DSS Hydrograph Output")
        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, fullGrpName)
    End Function

    ''' <summary>
    ''' Uses the same path as ReadResultVariables with "Base Output" replaced by "DSS Profile
    ''' Output", and returns Nothing under the same two conditions.
    ''' </summary>
    Public Function ReadResultVariables_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then Return Nothing
        Dim structInd = GetStructureIndex(fid)
        If structInd < 0 Then Return Nothing

        Dim fullGrpName = Geometry.Structures.GetResultGroupName(structInd) + "/" + "Gate Groups" + "/" + GetFeatureName(fid)
        fullGrpName = fullGrpName.Replace("Base Output", "DSS Profile Output")
        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, fullGrpName)
    End Function


    ''' <summary>
    ''' Width and the openings layer are what this layer reports as the inputs its derived polygons
    ''' depend on.
    ''' </summary>
    Protected Overrides Function GetColumnDependecies() As List(Of String)
        Return Enumerable.ToList({sWidth})
    End Function
    Protected Overrides Function GetLayerDependencies() As List(Of FeatureLayer)
        Return New List(Of FeatureLayer)({Geometry.GateOpenings})
    End Function


#Region "Column Value Accessors"


    ''' <summary>
    ''' A missing value comes back as Single.NaN, the fallback handed to GetSingle; GetMethod uses
    ''' an empty string the same way.
    ''' </summary>
    Public Function GetWidth(fid As Integer) As Single Implements IGroupStructureElementLayer.GetWidth, Structures.IGroupLayer.GetWidth
        Return FeatureTable().GetSingle(fid, sWidth, Single.NaN)
    End Function
    ''' <summary>
    ''' The setters write the raw value into the feature row with no range or null checks.
    ''' </summary>
    Public Sub SetWidth(fID As Integer, width As Single) Implements Structures.IGroupLayer.SetWidth
        Me.FeatureRow(fID)(GateGroupLayer.sWidth) = width
    End Sub

    Public Function GetHeight(fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, sHeight, Single.NaN)
    End Function
    Public Sub SetHeight(fID As Integer, height As Single)
        Me.FeatureRow(fID)(GateGroupLayer.sHeight) = height
    End Sub

    Public Function GetInvert(fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, sInvert, Single.NaN)
    End Function
    Public Sub SetInvert(fID As Integer, inv As Single)
        Me.FeatureRow(fID)(GateGroupLayer.sInvert) = inv
    End Sub

    Public Function GetMethod(fid As Integer) As String
        Return FeatureTable().GetString(fid, sMethod, "")
    End Function
    Public Sub SetMethod(fID As Integer, method As String)
        Me.FeatureRow(fID)(GateGroupLayer.sMethod) = method
    End Sub


    ''' <summary>
    ''' Weir Coef is the only coefficient column with typed accessors; the others are reached
    ''' through the feature table.
    ''' </summary>
    Public Function GetWeirCoef(fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, sWeirCoef, Single.NaN)
    End Function
    Public Sub SetWeirCoef(fID As Integer, weirCoef As Single)
        Me.FeatureRow(fID)(GateGroupLayer.sWeirCoef) = weirCoef
    End Sub


#End Region

#Region " Structure Association "
    ''' <summary>
    ''' The structure is found through the River, Reach, RS and Connection columns. Returns -1 when
    ''' no structure in the geometry matches.
    ''' </summary>
    Public Function TryGetStructureIndex(fid As Integer) As Integer Implements Structures.IStructureElementLayer.TryGetStructureIndex
        Return Structures.StructureElementLayerExtensions.FindStructureIndex(Me, Geometry.Structures, fid)
    End Function

    Public Function GetAssociatedStructureLayer() As IStructureLayer Implements Structures.IStructureElementLayer.GetAssociatedStructureLayer
        Return Geometry.Structures
    End Function
#End Region


#Region " IGroupLayer "
    ''' <summary>
    ''' The shared IGroupLayer helper creates the new row and links it to the structure at
    ''' parentStructureIndex.
    ''' </summary>
    Public Function AddNewGroup(parentStructureIndex As Integer, Optional groupName As String = "") As Integer Implements Structures.IGroupLayer.AddNewGroup
        Return Structures.IGroupLayerExtensions.AddNewGroup(Of GateGroupLayer)(Me, parentStructureIndex, groupName)
    End Function

    ''' <summary>
    ''' Links by index through SetActualStructureIndex, which hands the work to SetStructureByIndex.
    ''' </summary>
    Public Sub SetAssociatedStructure(fID As Integer, parentStructureIndex As Integer) Implements Structures.IGroupLayer.SetAssociatedStructure
        Me.SetActualStructureIndex(fID, parentStructureIndex)
    End Sub

    ''' <summary>
    ''' Groups are tied to their structure by its River, Reach, RS and Connection, not by its index, so a
    ''' renumbering of the structures leaves them pointing at the same structure: nothing to change.
    ''' </summary>
    Public Sub UpdateAssociations(fromStructureFID As Integer, toStructureFID As Integer) Implements Structures.IGroupLayer.UpdateAssociations
    End Sub

    Public Sub SetActualStructureIndex(fid As Integer, idx As Integer) Implements Structures.IGroupLayer.SetActualStructureIndex
        Structures.StructureElementLayerExtensions.SetStructureByIndex(Me, fid, idx)
    End Sub
#End Region

End Class
