''' <summary>
''' Keeps culvert groups as attribute rows (shape, chart and scale IDs plus barrel coefficients)
''' whose polygons are never stored but rebuilt from the culvert barrels layer of the same geometry.
''' Loading from HDF adds one null polygon per stored attribute row before the columns are read, and
''' saving writes only the attribute table. Each group is tied to a structure in the geometry's
''' structures layer, and that tie is used to find the group's result datasets. In a result file,
''' right-clicking a group offers plots of those time series. Typed getters and setters read and
''' write the feature table one column at a time.
''' </summary>
Public Class CulvertGroupLayer
    Inherits DependentPolygonFeatureLayer
    Implements IGeometryLayer, IGroupStructureElementLayer, Structures.IGroupLayer

#Region " Layer and HDF Strings "
    Public Const sCulvertGroups = "Culvert Groups"
    ''' <summary>
    ''' The Attributes dataset path in the load and save methods repeats this prefix literally, so
    ''' renaming this constant alone leaves those two paths pointing at the old group.
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/Structures/Culvert Groups"
    ''' <summary>
    ''' Exposes the shared constant through the interface, so callers holding an IGeometryLayer
    ''' reach the same group path.
    ''' </summary>
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property
    ''' <summary>
    ''' Column keys in the feature table; several are shown with shorter captions, set in
    ''' LoadDefaultAttributeColumns.
    ''' </summary>
    Public Const sShapeID = "Shape ID"
    Public Const sChartID = "Chart ID"
    Public Const sScaleID = "Scale ID"

    Public Const sRise = "Rise"
    Public Const sSpan = "Span"
    Public Const sLength = "Barrel Length"
    Public Const sUSDistance = "Upstream Distance"
    Public Const sTopMann = "Top Mannings N"
    Public Const sBotMann = "Bottom Mannings N"
    Public Const sDepthBotMann = "Bottom Mann. Depth"
    Public Const sDepthBlocked = "Depth Blocked"
    Public Const sEntranceLossCoef = "Entrance Loss Coef."
    Public Const sExitLossCoef = "Exit Loss Coef."
    Public Const sInvertUS = "Invert US"
    Public Const sInvertDS = "Invert DS"

#End Region

    Public Overrides Property SimpleFeatureTypeName As String = "Culvert Group"

    ''' <summary>
    ''' Assigned only in the constructor and exposed read-only, so a layer stays bound to one
    ''' geometry for its lifetime.
    ''' </summary>
    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry() As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

#Region " Constructor "
    Public Sub New(ByVal geometry As RASGeometry)
        ' SourceFilename is read from the argument before the field is assigned, so geometry must
        ' not be Nothing here.
        MyBase.New(sCulvertGroups, geometry.SourceFilename)
        _Geometry = geometry
    End Sub
#End Region

#Region " Layer Defaults "
    ''' <summary>
    ''' Nothing shown assigns this field, so AllowEditing stays False for this layer.
    ''' </summary>
    Private _AllowEditing As Boolean = False
    Public Overrides ReadOnly Property AllowEditing() As Boolean
        Get
            Return _AllowEditing
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName() As String
        Get
            Return sCulvertGroups
        End Get
    End Property
#End Region

#Region " Fields and Default Attributes "
    ''' <summary>
    ''' Base columns come first, then the common columns, then two groups. The IDs are Int32 and the
    ''' coefficients are Single, and every added column is grayed out in the view.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        Me.InitializeCommonColumns()

        ' Shape info
        Dim g As New DataColumnGroup("Shape Info", True)
        Me.AddManagedAttributeColumn(sShapeID, "Shape", GetType(Int32), g, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sChartID, "Chart", GetType(Int32), g, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sScaleID, "Scale", GetType(Int32), g, DataColumnViewState.GrayedOut)
        ' Other Culvert Barrel variables
        Dim g2 As New DataColumnGroup("Coefficients", True)
        Me.AddManagedAttributeColumn(sRise, sRise, GetType(Single), g2, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sSpan, sSpan, GetType(Single), g2, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sLength, "Length", GetType(Single), g2, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sUSDistance, "US Distance", GetType(Single), g2, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sTopMann, "Top Mann", GetType(Single), g2, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sBotMann, "Bot Mann", GetType(Single), g2, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sDepthBotMann, "Depth Bot Mann", GetType(Single), g2, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sDepthBlocked, "Depth Blck", GetType(Single), g2, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sEntranceLossCoef, "Entr Loss", GetType(Single), g2, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sExitLossCoef, "Exit Loss", GetType(Single), g2, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sInvertUS, sInvertUS, GetType(Single), g2, DataColumnViewState.GrayedOut)
        Me.AddManagedAttributeColumn(sInvertDS, sInvertDS, GetType(Single), g2, DataColumnViewState.GrayedOut)

    End Sub
#End Region

#Region " Save and Load "
    ''' <summary>
    ''' Runs only when both the group and its Attributes dataset exist; otherwise the layer is left
    ''' unchanged. The first dimension of the dataset is the row count, e.g. dimensions (3, …) add
    ''' three null-polygon features, with IDs 0 to 2, to receive rows 0 to 2.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        If hr.ExistsAsGroup(HDFGroupName) Then
            Dim s As String = "Geometry/Structures/Culvert Groups/Attributes"
            If hr.ExistsAsDataset(s) Then
                Dim nFeatures As Int64 = hr.GetDatasetDimensions(s)(0)
                For i As Integer = 0 To CInt(nFeatures) - 1
                    ' Features must exist before ReadManagedColumns runs, so each stored row has a
                    ' feature to land on. Null polygons are placeholders until RecomputePolygon
                    ' derives the shapes from the barrels.
                    Me.AddFeature(RasMapperLib.Polygon.NullPolygon())
                Next
                ReadManagedColumns(hr, s)
            End If
        End If
    End Sub

    Protected Sub HDFSaveFeatureTable(ByVal hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer deletes the group so that groups from an earlier save do not linger in
        ' the file.
        If Me.FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
        Else
            hw.CreateGroup(HDFGroupName)
            ' Only attribute columns are written; polygons are not saved because they are
            ' recomputed from the barrels on demand.
            WriteManagedColumns(hw, "Geometry/Structures/Culvert Groups/Attributes")
        End If
    End Sub
#End Region

#Region " Dependencies "
    Protected Overrides Function GetColumnDependecies() As System.Collections.Generic.List(Of String)
        ' Span is the single column reported; other attributes such as Rise or Length are not
        ' listed here.
        Return (New String() {sSpan}).ToList
    End Function

    Protected Overrides Function GetLayerDependencies() As System.Collections.Generic.List(Of FeatureLayer)
        ' The barrels layer is the only layer dependency, matching RecomputePolygon, which builds
        ' each group's polygon from that layer.
        Return New List(Of FeatureLayer)(New FeatureLayer() {Geometry.CulvertBarrels})
    End Function
#End Region

#Region " Custom Context Menu Items "
    Protected Overrides Sub OnFeatureRightClicked(ByVal fid As Integer, ByVal hitPt As PointM, ByVal cms As System.Windows.Forms.ContextMenuStrip)
        ' Base menu items are added first, so the plot submenu appears after them.
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        ' All Result sets will be ancillary to the operational results set - so, no need to
        ' check which result set is active.  So, only for Ancillary layers.
        If Me.Geometry.IsResultFile AndAlso Me.Geometry.Results IsNot Nothing Then

            ' Get the variables based on the data sets that exist
            Dim vars As List(Of TimeSeriesVariable) = ReadResultVariables(fid)
            ' When no variables are found, because this is not a result file, the group has no
            ' structure, or no dataset exists, no plot menu is added.
            If vars IsNot Nothing AndAlso vars.Count > 0 Then
                Dim menuItem As New System.Windows.Forms.ToolStripMenuItem("  Plot Culvert Group Variables", Nothing)
                cms.Items.Add(menuItem)
                For i As Integer = 0 To vars.Count - 1
                    Dim v As TimeSeriesVariable = vars(i)
                    ' v is declared inside the loop, so each handler captures its own variable.
                    ' ProfileDateTimes is read when the item is clicked, not when the menu is
                    ' built.
                    menuItem.DropDownItems.Add("  " & v.VariableName, Nothing, Sub(sender As Object, e As EventArgs) PlotTimeSeriesVariable(fid, Me.Geometry.Results.ProfileDateTimes, v))
                Next
            End If

        End If
    End Sub
#End Region

#Region " Variables from results "

    ''' <summary>
    ''' Builds the path from the structure's result group name, then "/Culvert Groups/" and the
    ''' feature name, and reads the variables stored there. Returns Nothing outside a result file or
    ''' when the group has no structure (negative index).
    ''' </summary>
    Public Function ReadResultVariables(ByVal fid As Integer) As List(Of TimeSeriesVariable)
        If Not Me.Geometry.IsResultFile Then Return Nothing
        Dim bStrIndex As Integer = Me.GetStructureIndex(fid)
        If bStrIndex < 0 Then Return Nothing

        Dim bPath As String = Geometry.Structures.GetResultGroupName(bStrIndex) & "/Culvert Groups/" & Me.GetFeatureName(fid)

        Return Me.ReadVariableUnitDataset(Me.Geometry.Results.SourceFilename, bPath)
    End Function
    ''' <summary>
    ''' Same path as ReadResultVariables, with every "Base Output" substring replaced by "DSS
    ''' Hydrograph Output". If the result group name lacks that text, the path is unchanged and the
    ''' base output is read.
    ''' </summary>
    Public Function ReadResultVariables_DSSHydrograph(ByVal fid As Integer) As List(Of TimeSeriesVariable)
        If Not Me.Geometry.IsResultFile Then Return Nothing
        Dim bStrIndex As Integer = Me.GetStructureIndex(fid)
        If bStrIndex < 0 Then Return Nothing

        Dim bPath As String = Geometry.Structures.GetResultGroupName(bStrIndex) & "/Culvert Groups/" & Me.GetFeatureName(fid)
        bPath = bPath.Replace("Base Output", "DSS Hydrograph Output")

        Return Me.ReadVariableUnitDataset(Me.Geometry.Results.SourceFilename, bPath)
    End Function
    ''' <summary>
    ''' Same as the hydrograph variant but substitutes "DSS Profile Output", with the same fallback
    ''' when "Base Output" is absent from the path.
    ''' </summary>
    Public Function ReadResultVariables_DSSProfile(ByVal fid As Integer) As List(Of TimeSeriesVariable)
        If Not Me.Geometry.IsResultFile Then Return Nothing
        Dim bStrIndex As Integer = Me.GetStructureIndex(fid)
        If bStrIndex < 0 Then Return Nothing

        Dim bPath As String = Geometry.Structures.GetResultGroupName(bStrIndex) & "/Culvert Groups/" & Me.GetFeatureName(fid)
        bPath = bPath.Replace("Base Output", "DSS Profile Output")

        Return Me.ReadVariableUnitDataset(Me.Geometry.Results.SourceFilename, bPath)
    End Function

#End Region

#Region " Attributes "

#Region " Rise & Span "
    ''' <summary>
    ''' Single-valued getters pass NaN as the fallback value to GetSingle, so an unset coefficient
    ''' reads as NaN rather than zero.
    ''' </summary>
    Public Function GetRiseCoef(ByVal fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, sRise, Single.NaN)
    End Function
    Public Sub SetRiseCoef(ByVal fID As Integer, ByVal riseCoef As Single)
        ' Setters write straight into the feature row by column key, with no range checks; fID
        ' must name an existing feature.
        Me.FeatureRow(fID)(sRise) = riseCoef
    End Sub

    ''' <summary>
    ''' Width and span are the same column: this getter serves both interfaces, and SetSpanCoef is
    ''' the matching SetWidth.
    ''' </summary>
    Public Function GetWidth(ByVal fid As Integer) As Single Implements IGroupStructureElementLayer.GetWidth, Structures.IGroupLayer.GetWidth
        Return Me.FeatureTable.GetSingle(fid, sSpan, Single.NaN)
    End Function
    ''' <summary>
    ''' Writes the one column listed in GetColumnDependecies, unlike the other setters.
    ''' </summary>
    Public Sub SetSpanCoef(ByVal fID As Integer, ByVal spanCoef As Single) Implements Structures.IGroupLayer.SetWidth
        Me.FeatureRow(fID)(sSpan) = spanCoef
    End Sub
#End Region

#Region " Length & Upstream Distance "
    Public Function GetLength(ByVal fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, sLength, Single.NaN)
    End Function
    Public Sub SetLength(ByVal fID As Integer, ByVal length As Single)
        Me.FeatureRow(fID)(sLength) = length
    End Sub

    Public Function GetUSDistance(ByVal fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, sUSDistance, Single.NaN)
    End Function
    Public Sub SetUSDistance(ByVal fID As Integer, ByVal uSDistance As Single)
        Me.FeatureRow(fID)(sUSDistance) = uSDistance
    End Sub

#End Region

#Region " Mannings Values "
    Public Function GetTopMann(ByVal fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, sTopMann, Single.NaN)
    End Function
    Public Sub SetTopMann(ByVal fID As Integer, ByVal topMann As Single)
        Me.FeatureRow(fID)(sTopMann) = topMann
    End Sub

    Public Function GetBotMann(ByVal fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, sBotMann, Single.NaN)
    End Function
    Public Sub SetBotMann(ByVal fID As Integer, ByVal botMann As Single)
        Me.FeatureRow(fID)(sBotMann) = botMann
    End Sub

    ''' <summary>
    ''' Despite the method name, this reads and writes the "Bottom Mann. Depth" column.
    ''' </summary>
    Public Function GetDepthToUse(ByVal fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, sDepthBotMann, Single.NaN)
    End Function
    Public Sub SetDepthToUse(ByVal fID As Integer, ByVal depthToUse As Single)
        Me.FeatureRow(fID)(sDepthBotMann) = depthToUse
    End Sub
#End Region

#Region " Depth Blocked "
    Public Function GetDepthBlocked(ByVal fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, sDepthBlocked, Single.NaN)
    End Function
    Public Sub SetDepthBlocked(ByVal fID As Integer, ByVal depthBlocked As Single)
        Me.FeatureRow(fID)(sDepthBlocked) = depthBlocked
    End Sub
#End Region

#Region " Loss Coefficients "
    Public Function GetEntranceLossCoef(ByVal fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, sEntranceLossCoef, Single.NaN)
    End Function
    Public Sub SetEntranceLossCoef(ByVal fID As Integer, ByVal entranceLossCoef As Single)
        Me.FeatureRow(fID)(sEntranceLossCoef) = entranceLossCoef
    End Sub

    Public Function GetExitLossCoef(ByVal fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, sExitLossCoef, Single.NaN)
    End Function
    Public Sub SetExitLossCoef(ByVal fID As Integer, ByVal exitLossCoef As Single)
        Me.FeatureRow(fID)(sExitLossCoef) = exitLossCoef
    End Sub
#End Region

#Region " Invert "
    Public Function GetInvertUS(ByVal fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, sInvertUS, Single.NaN)
    End Function
    Public Sub SetInvertUS(ByVal fID As Integer, ByVal invertUS As Single)
        Me.FeatureRow(fID)(sInvertUS) = invertUS
    End Sub

    Public Function GetInvertDS(ByVal fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, sInvertDS, Single.NaN)
    End Function
    Public Sub SetInvertDS(ByVal fID As Integer, ByVal invertDS As Single)
        Me.FeatureRow(fID)(sInvertDS) = invertDS
    End Sub
#End Region

#Region " Shape ID, Chart ID, Scale ID "
    ''' <summary>
    ''' Integer IDs fall back to 0 rather than NaN, so an unset shape, chart or scale ID cannot be
    ''' told apart from an explicit 0.
    ''' </summary>
    Public Function GetShapeID(ByVal fid As Integer) As Integer
        Return Me.FeatureTable.GetInteger(fid, sShapeID, 0)
    End Function
    Public Sub SetShapeID(ByVal fID As Integer, ByVal shapeID As Integer)
        Me.FeatureRow(fID)(sShapeID) = shapeID
    End Sub

    Public Function GetChartID(ByVal fid As Integer) As Integer
        Return Me.FeatureTable.GetInteger(fid, sChartID, 0)
    End Function
    Public Sub SetChartID(ByVal fID As Integer, ByVal chartID As Integer)
        Me.FeatureRow(fID)(sChartID) = chartID
    End Sub

    Public Function GetScaleID(ByVal fid As Integer) As Integer
        Return Me.FeatureTable.GetInteger(fid, sScaleID, 0)
    End Function
    Public Sub SetScaleID(ByVal fID As Integer, ByVal scaleID As Integer)
        Me.FeatureRow(fID)(sScaleID) = scaleID
    End Sub
#End Region

#End Region

    Protected Overrides Function RecomputePolygon(fid As Integer) As Polygon
        ' Delegates to the shared extension, typed with this layer and the barrels layer, so the
        ' polygon is derived from the barrels that belong to group fid.
        Return StructureElementLayerExtensions.RecomputePolygon(Of CulvertGroupLayer, CulvertBarrelLayer)(Me, Me.Geometry.CulvertBarrels, fid)
    End Function


#Region " Structure Association "
    ''' <summary>
    ''' The structure is found through the River, Reach, RS and Connection columns. Returns -1 when
    ''' no structure in the geometry matches.
    ''' </summary>
    Public Function TryGetStructureIndex(fid As Integer) As Integer Implements Structures.IStructureElementLayer.TryGetStructureIndex
        Return Structures.StructureElementLayerExtensions.FindStructureIndex(Me, Geometry.Structures, fid)
    End Function

    ''' <summary>
    ''' The structures layer of this layer's own geometry; the same layer is searched by
    ''' TryGetStructureIndex and used for result group names.
    ''' </summary>
    Public Function GetAssociatedStructureLayer() As IStructureLayer Implements Structures.IStructureElementLayer.GetAssociatedStructureLayer
        Return Geometry.Structures
    End Function
#End Region


#Region " IGroupLayer "
    Public Function AddNewGroup(parentStructureIndex As Integer, Optional groupName As String = "") As Integer Implements Structures.IGroupLayer.AddNewGroup
        ' Delegates to the generic group extension; an omitted name passes an empty string through
        ' to it.
        Return Structures.IGroupLayerExtensions.AddNewGroup(Of CulvertGroupLayer)(Me, parentStructureIndex, groupName)
    End Function

    Public Sub SetAssociatedStructure(fID As Integer, parentStructureIndex As Integer) Implements Structures.IGroupLayer.SetAssociatedStructure
        ' Same effect as SetActualStructureIndex; both interface members end in
        ' SetStructureByIndex.
        Me.SetActualStructureIndex(fID, parentStructureIndex)
    End Sub

    ''' <summary>
    ''' Groups are tied to their structure by its River, Reach, RS and Connection, not by its index, so a
    ''' renumbering of the structures leaves them pointing at the same structure: nothing to change.
    ''' </summary>
    Public Sub UpdateAssociations(fromStructureFID As Integer, toStructureFID As Integer) Implements Structures.IGroupLayer.UpdateAssociations
    End Sub

    Public Sub SetActualStructureIndex(fid As Integer, idx As Integer) Implements Structures.IGroupLayer.SetActualStructureIndex
        ' Records the structure at index idx on feature fid through the shared extension; the
        ' summary above UpdateAssociations says the tie is held by River, Reach, RS and
        ' Connection, not by the index.
        Structures.StructureElementLayerExtensions.SetStructureByIndex(Me, fid, idx)
    End Sub
#End Region

End Class
