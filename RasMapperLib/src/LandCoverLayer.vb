' Declares the land cover layer, its file-level constants, the logic that writes it back to HDF,
' and the lists of files it depends on. Save writes the version 2 layout: version, dependency
' paths, types and class names, properties, type and GUID. The raster map and variables table
' follow, and the override polygons are saved last. The extent, the source-file lists and the
' dependent-layer search all walk the virtual dependencies, so a merged layer reports on the
' layers it is built from. A label setting chooses whether the legend shows IDs, class names or a
' parameter's value for each class.
Imports RasMapperLib.FeatureByPolygonQuery
Imports RasMapperLib.Mapping.ColorRamping
Imports Geospatial.Vectors
Imports Geospatial.GDALAssist
Imports Geospatial.Rasters
Imports Geospatial.IO
Imports System.Windows.Forms
Imports Utility
Imports Utility.Extensions
Imports Utility.Files
Imports System.IO
Imports H5Assist
Imports H5Assist.Identifiers
Imports Geospatial.Core.GdalUtils
Imports System.IO.Directory
Imports RasMapperLib.Compression
Imports RasMapperLib.Utilities
Imports Geospatial.Rasters.Classifications
Imports Geospatial.Utility.Extensions
Imports Geospatial.Rendering
Imports TiffAssist

Public Class LandCoverLayer
    Inherits Layer
    ''' <summary>
    ''' Written as the Version attribute by Save; GetVersion returns 1.0 for files without one.
    ''' </summary>
    Public Shared ReadOnly CurrentVersion As New Version(2, 0)

    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Returns the union of the override polygon extent and the raster extent. In dependency mode
    ''' the raster extent is widened by each dependency's raster extent, which is read when needed.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            If (Me.VirtualDependencyMode) Then
                Dim evd = EvaluateVirtualDependencies()

                For i As Integer = 0 To evd.Length - 1
                    If evd(i)._hasRasterFile AndAlso Not evd(i)._rasterExtentRead Then
                        evd(i).ReadRasterExtent()
                    End If
                    ' The union accumulates into this layer's own _rasterExtent across calls.
                    _rasterExtent = Extent.Union(_rasterExtent, evd(i)._rasterExtent)
                Next
            Else
                If (_hasRasterFile AndAlso Not _rasterExtentRead) Then
                    ReadRasterExtent()
                End If
            End If

            Return Extent.Union(_overridePolygonLayer.Extent, _rasterExtent)
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return True
        End Get
    End Property

    Private _rasterExtentRead As Boolean
    ''' <summary>
    ''' Defaults to the ID column, for which no label function is set.
    ''' </summary>
    Private _selectedParameterForSurfaceFillLabel As String = DTID
    Public Const sSelectedParameterForSurfaceFillLabeltag As String = "SelectedParameterForSurfaceFillLabel"
    ''' <summary>
    ''' Choosing ID clears the label function. Choosing Name labels each value with its class name.
    ''' Any other text labels each value with that parameter's value for the class, or an empty
    ''' label when the class has no value or no parameter has that name. Setting the current value
    ''' again does nothing.
    ''' </summary>
    Public Property SelectedParameterForSurfaceFillLabel As String
        Get
            Return _selectedParameterForSurfaceFillLabel
        End Get
        Set(value As String)
            If _selectedParameterForSurfaceFillLabel <> value Then
                If value = DTID Then
                    SurfaceFillDiscrete.GetLabelForValueFunc = Nothing
                ElseIf value = DTName Then
                    SurfaceFillDiscrete.GetLabelForValueFunc = Function(val As Double) As String
                                                                   Return Classification.GetName(CInt(val))
                                                               End Function
                Else
                    SurfaceFillDiscrete.GetLabelForValueFunc = Function(val As Double) As String
                                                                   Dim className = Classification.GetName(CInt(val))
                                                                   For p As Integer = 0 To Parameters.Count - 1
                                                                       If Parameters(p).VariableName = value Then
                                                                           If Parameters(p).Values.ContainsKey(className) Then
                                                                               Return Parameters(p).Values(className).ToString
                                                                           Else
                                                                               Return ""
                                                                           End If
                                                                       End If
                                                                   Next
                                                                   Return ""
                                                               End Function
                End If
                _selectedParameterForSurfaceFillLabel = value
            End If
        End Set
    End Property

    Private Const sGUIDAttribute As String = "GUID"
    ''' <summary>
    ''' Class ID 0 is reserved for cells with no class; plotting, legends and override mapping skip
    ''' it.
    ''' </summary>
    Public Const NoData As Integer = 0
    ''' <summary>
    ''' Marks a missing variable value in tables, exports and the variables dataset.
    ''' </summary>
    Private Const VariableNoData As Single = -9999.0F
    Public Const MANNINGS_HDF As String = "ManningsN"
    Public Const PERCENTIMPERV_HDF As String = "Percent Impervious"

    Public Const NAMES_HDF As String = "Names"
    Public Const IDS_HDF As String = "IDs"
    Public Const DTName As String = "Name"
    Public Const DTID As String = "ID"

    ''' <summary>
    ''' Maps each kind to its helper; ReadLandCoverData_V2 uses the helper's ExtraColumnDatasets to
    ''' add missing columns.
    ''' </summary>
    Private Shared _landCoverTypeToHelper As Dictionary(Of LandCoverType, LandCoverLayerHelper) = New Dictionary(Of LandCoverType, LandCoverLayerHelper) From {
        {LandCoverType.LandCover, LandCoverLayerHelper.ManningsN},
        {LandCoverType.Soils, LandCoverLayerHelper.DefaultSoils},
        {LandCoverLayer.LandCoverType.InfiltrationDeficitConstantLoss, LandCoverLayerHelper.InfiltrationDC},
        {LandCoverLayer.LandCoverType.InfiltrationSCSCurveNumber, LandCoverLayerHelper.InfiltrationSCS},
        {LandCoverLayer.LandCoverType.InfiltrationGreenAmpt, LandCoverLayerHelper.InfiltrationGA}
    }

    Public Const shdfFilterSuffix As String = "(*.hdf)|*.hdf"
    Private Const sLayerDescriptor As String = "Land Coverage"
    Private Const sOverridePolygonLayerName As String = "Classification Polygons"
    Private Const sHasRasterFileAttribute As String = "Has Raster File"
    Private Const sVirtualDependencies As String = "Virtual Dependencies"
    Private Const sVirtualDependencyTypes As String = "Virtual Dependency Types"

    Private Const sType As String = "LC Type"

    ''' <summary>
    ''' Writes nothing when Classification is Nothing. Otherwise it writes the attributes and
    ''' datasets in order, then saves the override polygons, which open the file themselves.
    ''' </summary>
    Public Sub Save()
        Dim data As ParameterSet = Parameters
        If Classification IsNot Nothing Then
            Using hw = New H5Writer(SourceFilename)
                hw.WriteAttribute("/", "Version", CurrentVersion.ToString)
                If _isVirtualDependencyMode Then
                    WriteDependencyPathNames(hw, _virtualDependencies)
                    ' Types are taken from the resolved layers in _virtualLCDependencies and stay
                    ' index-aligned with the written paths.
                    Dim vtd As String() = _virtualLCDependencies.Select(Function(dep) dep._landCoverType.ToString).ToArray
                    hw.WriteAttribute("/", sVirtualDependencyTypes, vtd)

                    'Write classifications
                    Dim longestString As Integer = 0
                    ' Each dependency gets one string column named after its layer and sized to
                    ' its longest class name; the row count is the length of the longest class
                    ' list.
                    Dim longestClassList As Integer = 0
                    Dim fields = New CompoundTypeDefinition()
                    For Each lyr In _virtualLCDependencies
                        longestString = lyr.Classification.Classes.Max(Function(str) str.Length)
                        fields.AddStringField(lyr.Name, longestString)
                        If (lyr.Classification.Classes.Count > longestClassList) Then longestClassList = lyr.Classification.Classes.Count
                    Next

                    hw.Create1DCompoundDataset(sDependencyClassificationsDataset, 100, fields)

                    ' Row i holds class i of each dependency, with an empty string where a
                    ' dependency has fewer classes. For example, lists of 3 and 2 classes give 3
                    ' rows, and the last row's second entry is empty.
                    ' ValidateLayerIsVirtualDependency compares candidates against these columns.
                    For i = 0 To longestClassList - 1
                        Dim classesNames As Object() = New Object(_virtualLCDependencies.Count - 1) {}

                        Dim idx As Integer = 0
                        For Each lyr In _virtualLCDependencies
                            If i < lyr.Classification.Classes.Count Then
                                classesNames(idx) = lyr.Classification.Classes.ElementAtOrDefault(i)
                            Else
                                classesNames(idx) = ""
                            End If
                            idx += 1
                        Next

                        hw.AddCompoundElement(sDependencyClassificationsDataset, classesNames)
                    Next
                End If


                WritePropertiesIfExist(hw)

                hw.WriteAttribute("/", sType, _landCoverType.ToString)
                If String.IsNullOrEmpty(_guid) Then _guid = Guid.NewGuid().ToString()
                hw.WriteAttribute("/", sGUIDAttribute, _guid)

                '  No matter what, it is our responsibility to delete datasets such as ManningsN, IDs, Names.
                '  We never write them as of the time of this comment, but they will come from a file written in the old format.
                If (hw.ExistsAsDataset(MANNINGS_HDF)) Then hw.Delete(MANNINGS_HDF)
                If (hw.ExistsAsDataset(IDS_HDF)) Then hw.Delete(IDS_HDF)
                If (hw.ExistsAsDataset(NAMES_HDF)) Then hw.Delete(NAMES_HDF)

                ' The raster map is written only for a non-empty base classification, as one
                ' ID/Name row per class.
                If _hasRasterFile AndAlso _baseRasterClassification IsNot Nothing AndAlso _baseRasterClassification.Count <> 0 Then
                    Dim longestString As Integer = _baseRasterClassification.Classes.Max(Function(str) str.Length)
                    Dim compoundRasterFields = New CompoundTypeDefinition()
                    compoundRasterFields.AddField(Of Integer)(DTID)
                    compoundRasterFields.AddStringField(DTName, longestString)

                    hw.Create1DCompoundDataset(sRasterDataset, 100, compoundRasterFields)
                    For Each kvp In _baseRasterClassification.GetAllClassifications()
                        hw.AddCompoundElement(sRasterDataset, {kvp.Key, kvp.Value})
                    Next
                End If

                ' An empty or missing parameter set removes the variables dataset. Otherwise each
                ' class row holds its name in slot 0 and parameter k in slot k+1. For example, two
                ' parameters give rows of three slots, with VariableNoData where a class has no
                ' value.
                If (data.IsNullOrEmpty()) Then
                    hw.Delete(sVariableDataset)
                Else
                    Dim cls As IClassification = Classification
                    If cls.Count = 0 Then Throw New Exception("Bad Land Cover definition")
                    Dim longestString = cls.Classes.Max(Function(str) str.Length)
                    Dim compoundVariableFields = New CompoundTypeDefinition()
                    compoundVariableFields.AddStringField(DTName, longestString)

                    For Each variable In data
                        compoundVariableFields.AddField(Of Single)(variable.VariableName)
                    Next

                    hw.Create1DCompoundDataset(sVariableDataset, 100, compoundVariableFields)
                    ' Rows follow the effective classification, so classes added only by override
                    ' polygons also get rows.
                    For Each className In cls.Classes
                        Dim vals = New Object(data.Count) {}
                        vals(0) = className
                        For paramInd As Integer = 1 To data.Count
                            Dim f As Single
                            If (data(paramInd - 1).Values.TryGetValue(className, f)) Then
                                vals(paramInd) = f
                            Else
                                vals(paramInd) = VariableNoData
                            End If
                        Next
                        hw.AddCompoundElement(sVariableDataset, vals)
                    Next
                End If
            End Using

            _overridePolygonLayer.SaveFeatureTable()
        End If
    End Sub

    ''' <summary>
    ''' Writes the properties as Name/Value rows, with groupPath placed in front of the dataset
    ''' path. Nothing is written when there are no properties.
    ''' </summary>
    Public Sub WritePropertiesIfExist(hw As H5Writer, Optional ByVal groupPath As String = "")
        If (Not _properties Is Nothing AndAlso _properties.Count > 0) Then
            Dim fields = New CompoundTypeDefinition()
            Dim longestString = _properties.Max(Function(kvp) kvp.Key.Length)

            fields.AddStringField("Name", longestString)
            fields.AddField(Of Single)("Value")
            hw.Create1DCompoundDataset(groupPath & sPropertiesDataset, 100, fields)

            For Each kvp In _properties
                Dim vals = New Object(1) {}
                vals(0) = kvp.Key
                vals(1) = kvp.Value
                hw.AddCompoundElement(groupPath & sPropertiesDataset, vals)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Paths are stored relative to the HDF file being written, the reverse of the MakeAbsolute
    ''' step done when reading.
    ''' </summary>
    Private Shared Sub WriteDependencyPathNames(ByVal hw As H5Writer, ByVal virtualDependencies() As String)
        Dim makeRelative As String() = (From fn As String In virtualDependencies Select Utilities.Path.MakeRelative(fn, hw.Filename)).ToArray()
        hw.WriteAttribute("/", sVirtualDependencies, makeRelative)
    End Sub

    ''' <summary>
    ''' Lists the HDF file and its TIFF name, even for a layer without a raster, followed
    ''' recursively by each dependency's files. GetAllAvailableSourceFiles then drops the TIFF for a
    ''' layer without one.
    ''' </summary>
    Public Overrides Function GetAllSourceFiles() As List(Of String)
        Dim ret As New List(Of String)
        ret.Add(SourceFilename)
        If (Not String.IsNullOrEmpty(TiffFilename)) Then ret.Add(TiffFilename)
        If (_isVirtualDependencyMode) Then
            For Each dep In _virtualLCDependencies
                ret.AddRange(dep.GetAllSourceFiles())
            Next
        End If
        Return ret
    End Function

    Public Overrides Function GetAllAvailableSourceFiles() As List(Of String)
        Dim lst = GetAllSourceFiles()
        If lst.Contains(TiffFilename) AndAlso Not HasRasterFile Then lst.Remove(TiffFilename)
        Return lst
    End Function

    ''' <summary>
    ''' Removes from the base list the files each dependency reports as its own virtualizing files.
    ''' </summary>
    Public Overrides Function GetAllVirtualizingFiles() As List(Of String)
        Dim ret = MyBase.GetAllVirtualizingFiles()
        Dim dep = EvaluateVirtualDependencies()
        If dep IsNot Nothing Then
            For Each lc In dep
                ret.RemoveRange(lc.GetAllVirtualizingFiles())
            Next
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Collects the land cover layers among the map group's top-level nodes whose resolved
    ''' dependencies include this layer, then adds, recursively, the layers that depend on those.
    ''' </summary>
    Public Overrides Function GetLayersThatDependOnMe() As List(Of Layer)
        Dim ret = New List(Of Layer)
        If SharedData.RasMapper IsNot Nothing Then
            Dim mg = SharedData.RasMapper.MapLayersGroup
            For Each lyr As Layer In mg.Nodes
                If TypeOf lyr Is LandCoverLayer Then
                    If lyr IsNot Me AndAlso Not ret.Contains(lyr) Then
                        Dim dep = CType(lyr, LandCoverLayer).EvaluateVirtualDependencies()
                        If dep IsNot Nothing AndAlso dep.Contains(Me) Then
                            ret.Add(lyr)
                            ret.AddRange(lyr.GetLayersThatDependOnMe())
                        End If
                    End If
                End If
            Next
        End If
        Return ret
    End Function

    Public Shared Function GetVersion(ByVal filename As String) As Version
        Using hr As New H5Reader(filename)
            Return GetVersion(hr)
        End Using
    End Function

    ''' <summary>
    ''' Parses the Version attribute as a version string; a file without it is treated as 1.0.
    ''' </summary>
    Public Shared Function GetVersion(ByVal hr As H5Reader) As Version
        Dim svers As String = ""
        If (hr.TryReadAttributeScalar("/", "Version", svers)) Then
            Return New Version(svers)
        End If
        Return New Version(1, 0)
    End Function

    ''' <summary>
    ''' Pairs each override polygon with the class ID of its name, skipping invalid names and IDs of
    ''' zero or below, which include NoData. Features are visited from last to first, so the list is
    ''' in reverse feature order.
    ''' </summary>
    Private Function GetPolysAsMappedTuples(ByVal cls As IClassification) As List(Of Tuple(Of Geospatial.Vectors.Polygon, Integer))
        Dim ret = New List(Of Tuple(Of Geospatial.Vectors.Polygon, Integer))

        For i As Integer = _overridePolygonLayer.FeatureCount() - 1 To 0 Step -1
            Dim className = _overridePolygonLayer.GetClassificationName(i)
            If Not IsValidClassificationName(className) Then Continue For

            Dim ID As Integer = cls.GetID(className)
            If ID <= 0 Then Continue For

            Dim pol = Converter.Convert(_overridePolygonLayer.Polygon(i))
            ret.Add(New Tuple(Of Geospatial.Vectors.Polygon, Integer)(pol, ID))
        Next
        Return ret
    End Function
End Class
