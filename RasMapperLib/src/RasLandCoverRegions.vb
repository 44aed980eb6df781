' Holds land cover override regions for a RAS geometry HDF file. Each region polygon has a name
' and a per-row dictionary mapping land cover class names to n values. A calibration table of base
' n values per class is kept in two parallel arrays. HDFLoadFeatureTable reads the polygons, from
' either the Polygon/Attributes layout or the older Region/Region Names layout, and then the
' calibration table. That table fills the base arrays and, from the column named after each
' region, that region's dictionary. HDFSaveFeatureTable writes the same structure back. It first
' makes region names unique, because calibration columns are matched to regions by name.
Imports System.ComponentModel
Imports RasMapperLib.DataColumnRenderers
Imports RasMapperLib.EditLayers

Public Class RasLandCoverRegions
    Inherits ManningsNPolygonLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' These arrays are parallel, so index i in both refers to the same land cover class. They stay
    ''' Nothing until a calibration table is read or SetBaseNValueFromClassificationVariable runs.
    ''' </summary>
    Private _baseNames As String()
    Private _baseNValues As Single()

    Public Sub New(geometry As RASGeometry)
        MyBase.New(RasLandCoverRegions.sLandCoverRegions, geometry.SourceFilename)
        ' This assigns the backing field of the read-only auto-property Geometry.
        _Geometry = geometry
    End Sub

    Private ReadOnly Property HDFGroupName_IGeometryLayer As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return RasLandCoverRegions.sLandCoverRegions
        End Get
    End Property

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange)
        ' Each row stores a Dictionary object here, hidden from view. The n and adjustment columns
        ' are only exposed when in debug mode.
        AddAttributeColumn(RasLandCoverRegions.sLandCoverMapping, GetType(Dictionary(Of String, Single)), Nothing, DataColumnViewState.Invisible)
        If SharedData.DebugMode Then
            AddManagedAttributeColumn(ManningsNPolygonLayer.sManningsN, "n Value", GetType(Single), Nothing, DataColumnViewState.FreeRange)
            AddManagedAttributeColumn("LC Adjustment Factor", "LC Adjustment Factor", GetType(Single), Nothing, DataColumnViewState.FreeRange)
        End If
    End Sub

    Public Function GetLCNames() As String()
        FeatureTable() 'Force call to FeatureTable()
        Dim names = _baseNames
        ' ToArray hands back a copy, so callers cannot alter the stored names.
        Return If(names Is Nothing, Nothing, names.ToArray)
    End Function

    Public Function GetOverriddenNValues() As Single()
        FeatureTable() 'Force call to feature table
        Dim values = _baseNValues
        Return If(values Is Nothing, Nothing, values.ToArray)
    End Function

    ''' <summary>
    ''' The base Manning's n value of each land cover class (the calibration table's base column)
    ''' as a "Manning's n" classification variable; empty when no table has been read.
    ''' </summary>
    Public Function GetBaseNValueClassificationVariable() As Geospatial.Rasters.Classifications.Parameter
        FeatureTable() 'Force call to feature table
        Dim p As New Geospatial.Rasters.Classifications.Parameter("Manning's n")
        If _baseNames IsNot Nothing AndAlso _baseNValues IsNot Nothing Then
            ' Pairs entries only up to the shorter array, so a length mismatch drops the surplus
            ' instead of failing.
            For i As Integer = 0 To System.Math.Min(_baseNames.Length, _baseNValues.Length) - 1
                p.AddOverride(_baseNames(i), _baseNValues(i))
            Next
        End If
        Return p
    End Function

    ''' <summary>
    ''' Replaces the base Manning's n values with the variable's class values; they are written
    ''' to the calibration table when the layer is saved.
    ''' </summary>
    Public Sub SetBaseNValueFromClassificationVariable(p As Geospatial.Rasters.Classifications.Parameter)
        FeatureTable() 'Force call to feature table
        ' This replaces the whole base table without touching region mappings. On save, rows
        ' follow these names, and each region's value for a class is looked up by that name in its
        ' mapping.
        _baseNames = p.Values.Keys.ToArray
        _baseNValues = p.Values.Values.ToArray
    End Sub

    Protected Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' With no group, nothing is read and any existing base arrays stay as they are.
        If Not hr.ExistsAsGroup(HDFGroupName) Then Return

        'Reads the basic geometry, then load any feature properties, which is stored along the features.
        Dim attributesDataset As String = HDFGroupName & "/Attributes"
        ' A present Attributes dataset selects the newer layout. Otherwise only polygons and names
        ' come from the legacy Region datasets.
        If hr.ExistsAsDataset(attributesDataset) Then
            HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polygon", False, True)
            ReadManagedColumns(hr, attributesDataset)
        Else
            HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Region", False, False)
            HDFLoadFeatureTable_503(hr)
        End If

        'Some Land Cover Regions APIs assume positive polygon orientation is
        'used. Check if all orientation are positive. Reading them in reverse
        'order will reverse the orientations so that positive orientation 
        'is used.
        EnsurePositivePolygonOrientations()

        ' Columns are found by case-insensitive name: the class-name column, the base-value
        ' column, and one column per region named exactly like that region.
        If hr.ExistsAsDataset(RasLandCoverRegions.CalibrationTableName) Then
            Dim data = hr.ReadCompoundElements(RasLandCoverRegions.CalibrationTableName)
            Dim lcs = data.FirstOrDefault(
                Function(kvp)
                    Return String.Equals(kvp.Key.Name, "Land Cover Name", StringComparison.CurrentCultureIgnoreCase)
                End Function).Value
            Dim baseValues = data.FirstOrDefault(
                Function(kvp)
                    Return String.Equals(kvp.Key.Name, "Base Manning's n Value", StringComparison.CurrentCultureIgnoreCase)
                End Function).Value
            If lcs IsNot Nothing AndAlso baseValues IsNot Nothing Then
                _baseNames = TryCast(lcs, String())
                ' TryCast gives Nothing when a column has a different element type. Names alone
                ' then still drive the mapping loop below.
                _baseNValues = TryCast(baseValues, Single())
                If _baseNames IsNot Nothing Then
                    For fid = 0 To FeatureCount() - 1
                        Dim regionName = GetFeatureName(fid)
                        ' Worked case: base names {"Forest","Urban"} and a region "R1" whose
                        ' column holds {0.1, 0.05} give R1 the mapping Forest→0.1, Urban→0.05.
                        Dim vals = data.FirstOrDefault(Function(kvp) String.Equals(kvp.Key.Name, regionName, StringComparison.CurrentCultureIgnoreCase)).Value
                        If vals IsNot Nothing Then
                            Dim manningNs = TryCast(vals, Single())
                            If manningNs IsNot Nothing Then
                                ' Position iN in a region column is the same table row as position
                                ' iN in _baseNames.
                                For [iN] = 0 To manningNs.Count - 1
                                    AddLandCoverMapping(fid, _baseNames([iN]), manningNs([iN]))
                                Next
                            End If
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    Protected Sub HDFLoadFeatureTable_503(hr As H5Assist.H5Reader)
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName & "/Region Names", "Name", Nothing)
    End Sub

    Public Const sLandCoverMapping = "Land Cover Mapping"
    Public Const sLandCoverRegions = "Override Regions"
    Public Const HDFGroupName = "Geometry/Land Cover (Manning's n)"
    Public Const CalibrationTableName = "Geometry/Land Cover (Manning's n)/Calibration Table"
    Protected Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        hw.CreateGroup(HDFGroupName)
        Dim sAttributesDataset = HDFGroupName & "/Attributes"

        ' With no features, the datasets of both layouts are removed and the method returns before
        ' the calibration step, so any existing calibration table is left in the file.
        If (FeatureCount() = 0) Then
            hw.Delete(sAttributesDataset)
            hw.Delete(HDFGroupName & "/Polygon Info")
            hw.Delete(HDFGroupName & "/Polygon Parts")
            hw.Delete(HDFGroupName & "/Polygon Points")
            hw.Delete(HDFGroupName & "/Region Info")
            hw.Delete(HDFGroupName & "/Region Parts")
            hw.Delete(HDFGroupName & "/Region Points")
            hw.Delete(HDFGroupName & "/Region Names")
            Return
        End If

        HDF5Storage.WritePolygonFeatures(Me, hw, HDFGroupName & "/Polygon")
        ' Names are compared ignoring case, matching how the load finds region columns. Later
        ' duplicates are renamed, so "Urban" then "urban" makes the second region get a new unique
        ' name. This must finish before the attributes and the calibration fields are written.
        Dim usedNames As New HashSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
        For iRegion = 0 To FeatureCount - 1
            Dim regName = GetFeatureName(iRegion)
            If Not usedNames.Add(regName) Then
                SetUniqueFeatureName(iRegion)
                regName = GetFeatureName(iRegion)
                usedNames.Add(regName)
            End If
        Next
        WriteManagedColumns(hw, HDFGroupName & "/Attributes")
        ' Without both base arrays, no calibration table is written, and any existing one stays as
        ' it was.
        If _baseNames Is Nothing OrElse _baseNValues Is Nothing Then Return

        ' Save Calibration Table
        If hw.ExistsAsDataset(RasLandCoverRegions.CalibrationTableName) Then
            ' The dataset is recreated rather than updated, because its field list depends on the
            ' current regions.
            hw.Delete(RasLandCoverRegions.CalibrationTableName)
        End If

        Dim ctdef = New H5Assist.Identifiers.CompoundTypeDefinition
        ' The string field is as wide as the longest base name.
        ctdef.AddStringField("Land Cover Name", _baseNames.Max(Function(str) str.Length))
        ctdef.AddField(Of Single)("Base Manning's n Value")
        For i = 0 To FeatureCount() - 1
            ctdef.AddField(Of Single)(GetFeatureName(i))
        Next

        hw.Create1DCompoundDataset(RasLandCoverRegions.CalibrationTableName,
                               _baseNames.Count,
                               ctdef)

        Using cw = New H5Assist.Identifiers.CompoundWriter(
            hw,
            RasLandCoverRegions.CalibrationTableName,
            _baseNames.Count)

            cw.WriteColumn(0, _baseNames)
            cw.WriteColumn(Of Single)(1, _baseNValues)
            ' Column 0 holds names and column 1 holds base values. Region columns start at 2 in
            ' fid order, matching the order the fields were added to ctdef.
            Dim _colIndex = 2
            For fid = 0 To FeatureCount() - 1
                Dim landCoverMapping = GetLandCoverMapping(fid)
                If landCoverMapping Is Nothing Then
                    ' It could be okay that the Land Cover Mapping was not
                    ' set here. Because Land Cover Polygons may not overlap
                    ' the Land Cover Region. Create empty dictiondy
                    landCoverMapping = New Dictionary(Of String, Single)
                End If
                Dim nVal = GetManningNValue(fid)
                ' A region's own positive n value overrides every class. For example, n = 0.05
                ' writes 0.05 in every row of that region's column, while n = 0, a negative value
                ' or NaN falls back to the per-class mapping.
                If nVal <= 0 Then nVal = Single.NaN
                Dim vals(_baseNames.Count - 1) As Single
                For i = 0 To _baseNames.Count - 1
                    Dim bName = _baseNames(i)
                    If Single.IsNaN(nVal) Then
                        Dim nValue As Single = Single.NaN
                        'TryGetValue() sets nValue=0 if the value does not exist
                        landCoverMapping.TryGetValue(bName, nValue)
                        vals(i) = nValue
                    Else
                        vals(i) = nVal
                    End If
                Next
                cw.WriteColumn(Of Single)(_colIndex, vals)
                _colIndex += 1
            Next
        End Using
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        ' In Land Cover Manning Regions, users must add Name.
        ' Do NOT add dialog to prompt for Name if Manning Region
        ' is added. But, add the name automatically to the Region.
        If (args.ChangeType = FeatureChangedType.FeatureAdded OrElse args.ChangeType = FeatureChangedType.FeaturesImported) Then
            For Each fIndex In args.FeatureIndicesChanged
                Dim name As String = GetFeatureName(fIndex)
                If (String.IsNullOrEmpty(name)) Then
                    ' The overridden SetFeatureName also marks this name as non-default.
                    SetFeatureName(fIndex, GetUniqueFeatureName())
                End If
            Next
        End If
    End Sub

    Public Overrides Sub MD5HashAppend(hash As Utility.Hash)
        MyBase.MD5HashAppend(hash)
        ' Mapping entries are hashed in dictionary enumeration order, then base names, then base
        ' values, so a change to any of them changes the hash.
        For fid = 0 To FeatureCount() - 1
            Dim lcMapping = GetLandCoverMapping(fid)
            If lcMapping IsNot Nothing Then
                For Each kvp In lcMapping
                    hash.Add(kvp.Key)
                    hash.Add({kvp.Value})
                Next
            End If
        Next
        If _baseNames IsNot Nothing Then
            For i = 0 To _baseNames.Count - 1
                hash.Add(_baseNames(i))
            Next
        End If
        If _baseNValues IsNot Nothing Then
            hash.Add(_baseNValues)
        End If
    End Sub

    Public Function GetLandCoverMapping(fid As Integer) As Dictionary(Of String, Single)
        Dim oValue = FeatureRow(fid).Item(sLandCoverMapping)
        If IsDBNull(oValue) OrElse oValue Is Nothing Then
            Return Nothing
        Else
            ' If the cell holds some other object type, this returns Nothing rather than throwing.
            Return TryCast(oValue, Dictionary(Of String, Single))
        End If
    End Function

    Public Sub SetLandCoverMapping(fID As Integer, dic As Dictionary(Of String, Single))
        FeatureRow(fID).Item(sLandCoverMapping) = dic
    End Sub

    Public Sub AddLandCoverMapping(fID As Integer, lcName As String, nValue As Single)
        Dim d = GetLandCoverMapping(fID)
        If d Is Nothing Then
            d = New Dictionary(Of String, Single)
        End If
        ' The same dictionary instance is stored before the entry is set, so the new entry is
        ' visible through the row. Repeating lcName overwrites the earlier value.
        SetLandCoverMapping(fID, d)
        d(lcName) = nValue
    End Sub

    Public Overrides Function GetFeatureEditor() As FeatureEditor
        ' This is the same editor as the base class, constructed with True instead of False.
        Return New ManningsNRegionOverridesEditor(Me, True)
    End Function
End Class
