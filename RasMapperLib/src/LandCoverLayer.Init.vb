' Constructs land cover layers and keeps their parameter columns, legend colors and change notices
' consistent. Every constructor runs Initialize, which creates the override polygon layer as a
' child node and sends its edits to DataChangedInternal. The file constructors then read the HDF
' data, add any parameter columns the kind requires, and build a color map over the class IDs. The
' shared factories build a layer in memory, either empty or pointing at other layers as
' dependencies, and save it at once. DataChangedInternal clears the cached classification and
' resampler before raising DataChanged, so listeners rebuild from fresh state.
Imports Geospatial.Vectors
Imports Geospatial.Rasters
Imports Geospatial.Rasters.Classifications
Imports Geospatial.Rendering
Imports Utility.Extensions
Imports System.IO
Imports System.Windows.Forms

Imports System.Collections.Generic

Partial Public Class LandCoverLayer
    Inherits Layer

    Public Event DataChanged()

    ''' <summary>
    ''' The tree selection is switched to this layer and back, leaving the user's selection as it
    ''' was. The map is replotted only when PlotLayer is not already running.
    ''' </summary>
    Private Sub HandleColorValuesChanged(sender As Object, e As EventArgs)
        Dim parent = SharedData.RasMapper
        If parent IsNot Nothing Then
            Dim sel = SharedData.RasMapper.tvw.SelectedNode
            SharedData.RasMapper.tvw.SelectedNode = Me
            SharedData.RasMapper.tvw.SelectedNode = sel
            If Not _inMiddleOfPlotting Then 'calling plot layers when in plotlayers creates a stackoverflow
                SharedData.RasMapper.PlotLayers(Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds an in-memory layer for the factories. A null classification means the layer has no
    ''' raster, and a non-null dependency array turns on dependency mode. Nothing is read from disk,
    ''' so the parameter set starts empty before the required columns are added.
    ''' </summary>
    Private Sub New(ByVal filename As String, ByVal baseRasterClass As Classification, ByVal virtualDeps() As String, ByVal type As LandCoverType, Optional ByVal properties As Dictionary(Of String, Single) = Nothing)
        Me.New()
        _properties = properties
        '  We are only using the base, the others will be created as needed.
        SourceFilename = filename
        Name = Path.GetFileNameWithoutExtension(filename)
        _baseRasterClassification = baseRasterClass
        _hasRasterFile = baseRasterClass IsNot Nothing
        _virtualDependencies = virtualDeps
        _isVirtualDependencyMode = Not virtualDeps Is Nothing
        'hasrasterfile or not, we need to make sure the basevarblesdict is setup correctly, if no landcover data is present, there will be nothing in the variables
        _baseParameters = New ParameterSet()
        _landCoverType = type
        AssignParameters()

        LoadLegendColors()
    End Sub

    ''' <summary>
    ''' Creates a new discrete color map over every class ID except NoData (0). With no
    ''' classification, the existing map is kept.
    ''' </summary>
    Private Sub LoadLegendColors()
        Dim cls = Me.Classification

        If cls IsNot Nothing Then
            Dim vals As New List(Of Integer)()
            For Each kvp In cls.GetAllClassifications()
                If kvp.Key = NoData Then Continue For
                vals.Add(kvp.Key)
            Next
            SurfaceFillDiscrete = New ColorMap(Of Integer)(DefaultAlphaValue, vals.ToArray)
        End If
    End Sub

    ''' <summary>
    ''' Adds an empty Parameter for each variable the kind requires but the set lacks; for example,
    ''' a LandCover layer holding only ManningsN gains Percent Impervious. A new ParameterSet is
    ''' built with the existing parameters first, in their old order. Soils and SedimentBedMaterial
    ''' have no required columns.
    ''' </summary>
    Private Sub AssignParameters()
        Dim neededParameters As New List(Of String)()

        Dim currentParameters As New HashSet(Of String)()
        For i = 0 To _baseParameters.Count - 1
            currentParameters.Add(_baseParameters(i).VariableName)
        Next

        If _landCoverType = LandCoverType.LandCover Then
            If Not currentParameters.Contains(MANNINGS_HDF) Then neededParameters.Add(MANNINGS_HDF)
            If Not currentParameters.Contains(PERCENTIMPERV_HDF) Then neededParameters.Add(PERCENTIMPERV_HDF)
        End If

        If _landCoverType = LandCoverType.InfiltrationDeficitConstantLoss Then
            For Each valOfNeeded In Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.DeficitConstantLoss.AllVariables.ToList
                If Not currentParameters.Contains(valOfNeeded) Then neededParameters.Add(valOfNeeded)
            Next
        ElseIf _landCoverType = LandCoverType.InfiltrationSCSCurveNumber Then
            For Each valOfNeeded In Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.SCSCurveNumber.AllVariables.ToList
                If Not currentParameters.Contains(valOfNeeded) Then neededParameters.Add(valOfNeeded)
            Next
        ElseIf _landCoverType = LandCoverType.InfiltrationGreenAmpt Then
            For Each valOfNeeded In Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.GreenAmpt.AllVariables.ToList
                If Not currentParameters.Contains(valOfNeeded) Then neededParameters.Add(valOfNeeded)
            Next
        End If

        If neededParameters.Count > 0 Then
            Dim updatedParameters As New ParameterSet
            For Each oldParam In _baseParameters
                updatedParameters.Add(oldParam)
            Next
            For Each valOfNeeded In neededParameters
                updatedParameters.Add(New Parameter(valOfNeeded))
            Next
            _baseParameters = updatedParameters
        End If
    End Sub

    ''' <summary>
    ''' Reads the extent of the .tif beside the source file and converts it to the map's extent
    ''' type. On failure _rasterExtent keeps its previous value.
    ''' </summary>
    Private Sub ReadRasterExtent()
        Try
            Dim tifPath = Path.ChangeExtension(SourceFilename, "tif")
            Dim rasterExtent As Geospatial.Vectors.Extent
            rasterExtent = Geospatial.GDALAssist.GDALRaster.GetFullNativeExtents(tifPath)
            _rasterExtent = Utilities.Converter.Convert(rasterExtent)

        Catch ex As Exception
            '  Ignore exceptions, the layer will show up as not having data.
        End Try
    End Sub

    ''' <summary>
    ''' The three factories differ only in dependencies: none, two layers to merge, or one layer to
    ''' copy. Each one saves the new layer at once.
    ''' </summary>
    Public Shared Function CreateEmpty(ByVal filename As String, ByVal type As LandCoverType, ByVal Optional properties As Dictionary(Of String, Single) = Nothing) As LandCoverLayer
        Dim ret As New LandCoverLayer(filename, Nothing, Nothing, type, properties)
        ret.Save()
        Return ret
    End Function
    Public Shared Function CreateMerged(ByVal inputA As LandCoverLayer, ByVal inputB As LandCoverLayer, ByVal filename As String, ByVal type As LandCoverType, ByVal Optional properties As Dictionary(Of String, Single) = Nothing) As LandCoverLayer
        ' Input order matters: inputA becomes dependency 0 and inputB dependency 1 when the merged
        ' classification is built.
        Dim ret As New LandCoverLayer(filename, Nothing, New String() {inputA.SourceFilename, inputB.SourceFilename}, type, properties)
        ret.Save()
        Return ret
    End Function
    Public Shared Function CreateCopy(ByVal copy As LandCoverLayer, ByVal filename As String, ByVal type As LandCoverType, ByVal Optional properties As Dictionary(Of String, Single) = Nothing) As LandCoverLayer
        Dim ret As New LandCoverLayer(filename, Nothing, New String() {copy.SourceFilename}, type, properties)
        ret.Save()
        Return ret
    End Function


    Public Sub New()
        MyBase.New(sLayerDescriptor)
        Initialize()
    End Sub
    ''' <summary>
    ''' Uses the given path as it is and names the layer after the file; the name-and-path
    ''' constructor first forces an HDF extension.
    ''' </summary>
    Public Sub New(ByVal filename As String, Optional type As LandCoverType = LandCoverType.LandCover)
        MyBase.New(Path.GetFileNameWithoutExtension(filename), filename)
        Initialize()
        _landCoverType = type
        ReadLandCoverData()
        AssignParameters()
        LoadLegendColors()

    End Sub
    Public Sub New(ByVal name As String, ByVal filename As String, Optional type As LandCoverType = LandCoverType.LandCover)
        MyBase.New(name, EnsureIsHDF5Filename(filename))
        Initialize()
        _landCoverType = type
        ReadLandCoverData()
        AssignParameters()
        LoadLegendColors()
    End Sub

    ''' <summary>
    ''' Changes to polygon geometry, or to the Name attribute of an override polygon, both clear the
    ''' cached data through DataChangedInternal.
    ''' </summary>
    Private Sub Initialize()

        _overridePolygonLayer = New LandCoverClassificationLayer(Me)
        Nodes.Add(_overridePolygonLayer)
        AddHandler _overridePolygonLayer.FeatureChanged, Sub(ob, ev)
                                                             DataChangedInternal()
                                                         End Sub
        _overridePolygonLayer.RegisterAttributeChangedAction(DTName, Sub(dr)
                                                                         DataChangedInternal()
                                                                     End Sub)
        SurfaceFillDiscrete = New ColorMap(Of Integer)(DefaultAlphaValue)
        _baseParameters = New ParameterSet()
    End Sub

    ''' <summary>
    ''' A name already ending in .tif is kept; any other extension is swapped, so lc.hdf gives
    ''' lc.tif.
    ''' </summary>
    Private Shared Function EnsureIsTiffFilename(ByVal fn As String) As String
        If fn.RoughlyEndsWith(".tif") Then
            Return fn
        Else
            Return Path.ChangeExtension(fn, "tif")
        End If
    End Function

    ''' <summary>
    ''' .hdf and .h5 names are kept; any other extension becomes .hdf, so lc.tif gives lc.hdf.
    ''' </summary>
    Public Shared Function EnsureIsHDF5Filename(ByVal fn As String) As String
        If fn.RoughlyEndsWith(".hdf") OrElse
                fn.RoughlyEndsWith(".h5") Then
            Return fn
        Else
            Return Path.ChangeExtension(fn, "hdf")
        End If
    End Function


    Private Sub DataChangedInternal()
        _resampler = Nothing
        _classification = Nothing
        RaiseEvent DataChanged()
    End Sub
End Class
