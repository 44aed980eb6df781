' Declares the land cover kinds, the property and dataset names of the version 2 HDF layout, and
' the descriptor text used to build the file dialog filter. ReadLandCoverData_V2, Save and
' WritePropertiesIfExist look up and write datasets by these constants. Changing a value therefore
' changes which existing files can be read.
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
Imports Geospatial.Core.GdalUtils
Imports System.IO.Directory
Imports RasMapperLib.Compression
Imports RasMapperLib.Utilities
Imports Geospatial.Rasters.Classifications
Imports Geospatial.Rendering
Imports RasMapperLib.EditLayers
Imports TiffAssist

Partial Public Class LandCoverLayer

#Region " Constants "

#Region " General "

    ''' <summary>
    ''' The file stores the member name as text under the type attribute, and reading parses it back
    ''' with Enum.TryParse. Renaming a member therefore stops older files from matching it.
    ''' </summary>
    Public Enum LandCoverType
        LandCover = 0
        Soils = 1
        SedimentBedMaterial = 2
        InfiltrationDeficitConstantLoss = 3
        InfiltrationSCSCurveNumber = 4
        InfiltrationGreenAmpt = 5
    End Enum

    Public Const sDEFICITCONSTANT As String = "Deficit Constant"
    Public Const sSCS As String = "SCS Curve Number"
    Public Const sGreenAmpt As String = "Green and Ampt"
    Public Const sLandCoverFolder As String = "Land Classification"
    Public Const sDefaultFilename As String = "LandClassification"

    Private _landCoverType As LandCoverType

    ''' <summary>
    ''' Holds scalar properties keyed by name. ReadLandCoverData_V2 replaces this dictionary when
    ''' the properties dataset exists.
    ''' </summary>
    Private _properties As New Dictionary(Of String, Single)
    ''' <summary>
    ''' These are the column names of the properties dataset used when reading.
    ''' WritePropertiesIfExist writes the same two names as literals.
    ''' </summary>
    Const sProperty As String = "Name"
    Const sValue As String = "Value"
    Public Const sPropertySCSInitialLostResetTime As String = "SCS Initial Loss Reset Time"


    '''  Constants for HDF File Paths - The official Schema  '''
    Public Const sRasterDataset As String = "/Raster Map"
    Public Const sVariableDataset As String = "/Variables"
    Public Const sDependencyClassificationsDataset As String = "/Dependency Classifications"
    ''' <summary>
    ''' BaseOverridePrefix starts each override column name in parameter tables;
    ''' ParseClassificationTablesForBaseOverrides strips it to recover the variable name.
    ''' </summary>
    Public Const BaseOverridePrefix As String = "Base Override - "
    Public Const sPropertiesDataset As String = "/Properties"

#End Region

#End Region  '  Constants

    Private _LayerDescriptor As String = sLayerDescriptor
    Public Overridable ReadOnly Property LayerDescriptor() As String
        Get
            Return _LayerDescriptor
        End Get
    End Property
    ''' <summary>
    ''' For example, the descriptor Land Coverage gives the filter "Land Coverage (*.hdf)|*.hdf".
    ''' </summary>
    Public ReadOnly Property LayerFileFilter() As String
        Get
            Return LayerDescriptor & " (*.hdf)|*.hdf"
        End Get
    End Property

End Class
