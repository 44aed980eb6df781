' Holds the layer's core state fields and the classification, color map and file-name properties
' that the other partial files read. The Classification property builds and caches the effective
' classification. It uses the dependencies in dependency mode and the base raster classification
' otherwise, then adds the valid class names of override polygons. Setting SurfaceFill or
' Symbology moves the color-change handler to the new color map, so only the current map triggers
' a replot.
Imports Geospatial.Vectors
Imports Geospatial.Core.GdalUtils
Imports Geospatial.Rasters
Imports Geospatial.IO
Imports Utility
Imports Utility.Extensions
Imports Geospatial.Rasters.Classifications
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Geospatial.Utility.Extensions
Imports Utility.Files
Imports Geospatial.Rendering
Imports TiffAssist

Partial Public Class LandCoverLayer
#Region " Private Classes "
#End Region 'Private Classes

    Private _rasterExtent As Extent

#Region "Constants"
    Private _isVirtualDependencyMode As Boolean
    Public ReadOnly Property VirtualDependencyMode As Boolean
        Get
            Return _isVirtualDependencyMode
        End Get
    End Property
    ''' <summary>
    ''' These are absolute dependency paths. They are index-aligned with _virtualDependencyTypes
    ''' and, once resolved, with _virtualLCDependencies.
    ''' </summary>
    Private _virtualDependencies() As String
    ''' <summary>
    ''' Filled once by EvaluateVirtualDependencies and returned by it from then on.
    ''' </summary>
    Private _virtualLCDependencies() As LandCoverLayer
    Private _virtualDependencyTypes() As LandCoverType

    Private _hasRasterFile As Boolean
    ''' <summary>
    ''' Class IDs and names stored with the raster; the effective classification is built from its
    ''' entries.
    ''' </summary>
    Private _baseRasterClassification As Classification
    ''' <summary>
    ''' Holds variable values keyed by class name, one Parameter per table column.
    ''' </summary>
    Private _baseParameters As ParameterSet

#End Region '  General

#Region "Data"

    Private _overridePolygonLayer As LandCoverClassificationLayer
    Friend ReadOnly Property OverridePolygonLayer As PolygonFeatureLayer
        Get
            Return _overridePolygonLayer
        End Get
    End Property


#End Region 'Data context

    Public ReadOnly Property LCType As LandCoverType
        Get
            Return _landCoverType
        End Get
    End Property

    Private _classification As IClassification
    Public ReadOnly Property Parameters() As ParameterSet
        Get
            Return _baseParameters
        End Get
    End Property


    ''' <summary>
    ''' Returns the cache when it is set. A raster layer whose base classification was never read
    ''' returns Nothing. A merged classification is flattened using the separator " : ".
    ''' _classification is assigned before the name check, so that check reads the cached value
    ''' instead of calling back into this property. Valid override polygon names are then added
    ''' through AddRangeAsAvailableIDs.
    ''' </summary>
    Public ReadOnly Property Classification As IClassification
        Get
            If _classification IsNot Nothing Then
                Return _classification
            ElseIf _hasRasterFile AndAlso _baseRasterClassification Is Nothing Then
                Return Nothing
            End If

            If (VirtualDependencyMode) Then
                Dim temp = GetVirtualClassification()
                If temp IsNot Nothing AndAlso TypeOf (temp) Is MergedClassification Then
                    _classification = CType(temp, MergedClassification).ToClassification(" : ")
                ElseIf temp IsNot Nothing Then
                    _classification = temp
                End If
                If _classification Is Nothing Then Return Nothing
            Else
                If _hasRasterFile Then
                    _classification = New Classification(_baseRasterClassification.GetAllClassifications())
                Else
                    _classification = New Classification()
                End If

            End If

            'Make sure we have IDs for LC Categories that are in Classifications, but not in our landcordata (the ones that don't derive from the underlying mvt)
            'even if they have invalid names
            VerifyClassifcationNamesNotInvalid(True)
            Dim validClassifications = Me.GetValidClassificationNames().ToList()
            Geospatial.Rasters.Classifications.Classification.AddRangeAsAvailableIDs(_classification, validClassifications)

            Return _classification
        End Get
    End Property

    ''' <summary>
    ''' Opacity 128 of 255, used for every color map this layer creates.
    ''' </summary>
    Public ReadOnly Property DefaultAlphaValue As Byte
        Get
            Return 128
        End Get
    End Property

    Public Property SurfaceFillDiscrete As ColorMap(Of Integer)
        Get
            Return TryCast(Me.SurfaceFill, ColorMap(Of Integer))
        End Get
        Set(value As ColorMap(Of Integer))
            Me.SurfaceFill = value
        End Set
    End Property

    Public Overrides Property SurfaceFill() As ISurfaceFill
        Get
            Return MyBase.SurfaceFill
        End Get
        Set(ByVal Value As ISurfaceFill)
            ' The handler is removed from the old map before the base setter replaces it and added
            ' to the new one afterwards, so the old map can no longer trigger a replot.
            If SurfaceFillDiscrete IsNot Nothing Then RemoveHandler SurfaceFillDiscrete.ColorValuesChanged, AddressOf HandleColorValuesChanged
            MyBase.SurfaceFill = Value
            If SurfaceFillDiscrete IsNot Nothing Then AddHandler SurfaceFillDiscrete.ColorValuesChanged, AddressOf HandleColorValuesChanged
        End Set
    End Property

    Public Overrides Property Symbology() As Symbology
        Get
            Return MyBase.Symbology
        End Get
        Set(ByVal Value As Symbology)
            If SurfaceFillDiscrete IsNot Nothing Then RemoveHandler SurfaceFillDiscrete.ColorValuesChanged, AddressOf HandleColorValuesChanged
            MyBase.Symbology = Value
            If SurfaceFillDiscrete IsNot Nothing Then AddHandler SurfaceFillDiscrete.ColorValuesChanged, AddressOf HandleColorValuesChanged
        End Set
    End Property

    ''' <summary>
    ''' Class names become legend labels keyed by ID. The label function of the current map is
    ''' copied onto the map the dialog returns, so the label setting survives the edit.
    ''' </summary>
    Public Overrides Function ModifySymbologyShowDialog(Optional ownerForm As Form = Nothing) As Boolean
        If ownerForm Is Nothing Then ownerForm = SharedData.RasMapper
        Dim labels As New Dictionary(Of Double, String)()
        For Each kvp In Classification.GetAllClassifications()
            labels.Add(kvp.Key, kvp.Value)
        Next
        Using dlg As New SetSurfaceFill(SurfaceFillDiscrete, False, Nothing, labels)
            Utilities.Form.PositionDialog(ownerForm, dlg)
            If DialogResult.OK = dlg.ShowDialog(ownerForm) Then
                Dim labelFunc = SurfaceFillDiscrete.GetLabelForValueFunc
                SurfaceFill = dlg.GetColorMap(GetType(Integer))
                SurfaceFillDiscrete.GetLabelForValueFunc = labelFunc
                Return True
            Else
                Return False
            End If
        End Using
    End Function

#Region "Properties"

    Private ReadOnly Property HDFFilename() As String
        Get
            Return Me.SourceFilename
        End Get
    End Property
    Public ReadOnly Property TiffFilename() As String
        Get
            Return EnsureIsTiffFilename(Me.SourceFilename)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Classification.Count
        End Get
    End Property

    Public ReadOnly Property HasRasterFile As Boolean
        Get
            Return _hasRasterFile
        End Get
    End Property

#End Region 'Properties

End Class
