Imports Geospatial.Rasters.Classifications
Imports Utility.Extensions.StringExtensions

''' <summary>
''' Groups functionality and data for a LandCoverLayer
''' Used instead of devleoping a deep class stucture for similar layers.
''' </summary>
Public Class LandCoverLayerHelper

    ''' <summary>
    ''' Layer Title to be used in filters and the like
    ''' </summary>
    Public Title As String = "Land Classification"

    ''' <summary>
    ''' will be used to define a filename for shapefiles, hdf files, ect.
    ''' </summary>
    Public DefaultFilenamePrefix As String = "LandClassification"

    ''' <summary>
    ''' Additional information that will be brought into the grid when
    ''' converting grids to shapefile to hdf.
    ''' </summary>
    Public ExtraColumnNames As New List(Of String)

    ''' <summary>
    ''' Headers given to Columns in the shapefile.
    ''' There may be an issue if the header is too long (>15-20 characters)
    ''' </summary>
    Public ExtraColumnFieldHeader As New List(Of String)

    ''' <summary>
    ''' Dataset names within the HDF file to read/write data
    ''' </summary>
    Public ExtraColumnDatasets As New List(Of String)

    ''' <summary>
    ''' Used to add the first column as the DefaultParameter for the Resampler Rules
    ''' </summary>
    Public UseFirstExtraColumnWhenRaster As Boolean = False

    ''' <summary>
    ''' Maps a scheme key to its category list. Only the three standard keys below have a color map
    ''' in StandardToColorMap.
    ''' </summary>
    Public WellKnownSchemes As New Dictionary(Of String, List(Of LandCoverCategory))

    ''' <summary>
    ''' File dialog filter in description|pattern form, e.g. Title "Soils Layer" gives "Soils Layer
    ''' (*.hdf)|*.hdf".
    ''' </summary>
    Public ReadOnly Property HDFFilter As String
        Get
            Return Title & " (*.hdf)|*.hdf"
        End Get
    End Property

    ''' <summary>
    ''' The three column lists are parallel: index i in each describes the same column. Add columns
    ''' only here to keep their lengths and order in step.
    ''' </summary>
    Public Sub AddColumn(dataColHeader As String, shpFieldHeader As String, dsetName As String)
        ExtraColumnNames.Add(dataColHeader)
        ExtraColumnFieldHeader.Add(shpFieldHeader)
        ExtraColumnDatasets.Add(dsetName)
    End Sub

    ''' <summary>
    ''' These keys are matched exactly in StandardToColorMap, so changing a key's text changes which
    ''' color map it resolves to.
    ''' </summary>
    Public Const NLCDStandardKey As String = "NLCD 2016"
    Public Const Anderson2StandardKey As String = "Anderson II"
    Public Const NOAACCAPStandardKey As String = "NOAA C-CAP"

    Public Shared Function ManningsN() As LandCoverLayerHelper

        Dim helper As New LandCoverLayerHelper With {.Title = "Land Cover Layer", .DefaultFilenamePrefix = "LandCover"}
        ' Column order sets the list index. Manning's n is index 0, the column
        ' UseFirstExtraColumnWhenRaster refers to.
        helper.AddColumn("Manning's n", "Manning's n", "ManningsN")
        helper.AddColumn("Percent Impervious", "Percent Impervious", "Percent Impervious")

        ' Dictionary.Add throws on a duplicate key, so each scheme key is added only once.
        helper.WellKnownSchemes.Add(LandCoverLayerHelper.NLCDStandardKey, LandCoverCategories.NLCD2011Categories)
        helper.WellKnownSchemes.Add(LandCoverLayerHelper.Anderson2StandardKey, LandCoverCategories.AndersonLevel2Categories)
        helper.WellKnownSchemes.Add(LandCoverLayerHelper.NOAACCAPStandardKey, LandCoverCategories.CCAPCategories)

        Return helper
    End Function

    Public Shared Function DefaultSoils() As LandCoverLayerHelper
        ' This replaces the default scheme dictionary. The "Soils" key has no case in
        ' StandardToColorMap, so it gets no color map.
        Return New LandCoverLayerHelper With {.Title = "Soils Layer", .DefaultFilenamePrefix = "Soils",
                                            .WellKnownSchemes = New Dictionary(Of String, List(Of LandCoverCategory)) From {{"Soils", LandCoverCategories.SoilCategories}}}
    End Function

    Public Shared Function DefaultSedBedMat() As LandCoverLayerHelper
        Return New LandCoverLayerHelper With {.Title = "Sediment Bed Material Layer", .DefaultFilenamePrefix = "Sediment Bed Material",
                                            .WellKnownSchemes = New Dictionary(Of String, List(Of LandCoverCategory)) From {{"Sediment Bed Material", LandCoverCategories.SoilCategories}}}
    End Function

    Public Shared Function DefaultInfiltration() As LandCoverLayerHelper
        ' No extra columns and no schemes.
        Return New LandCoverLayerHelper With {.Title = "Infiltration Layer", .DefaultFilenamePrefix = "Infiltration"}
    End Function

    Public Shared Function InfiltrationDC() As LandCoverLayerHelper

        Dim helper As New LandCoverLayerHelper
        helper.Title = "Infiltration Layer " & "Deficit Constant".InParentheses
        helper.DefaultFilenamePrefix = "InfiltrationDC"
        ' Each variable name serves alike as data column, shapefile field header and HDF dataset
        ' name.
        For Each s In ParameterNames.InfiltrationVariables.DeficitConstantLoss.AllVariables.ToList()
            helper.AddColumn(s, s, s)
        Next

        Return helper

    End Function

    Public Shared Function InfiltrationSCS() As LandCoverLayerHelper

        Dim helper As New LandCoverLayerHelper
        helper.Title = "Infiltration Layer " & "SCS Curve Number".InParentheses
        helper.DefaultFilenamePrefix = "InfiltrationSCS"
        For Each s In ParameterNames.InfiltrationVariables.SCSCurveNumber.AllVariables.ToList()
            helper.AddColumn(s, s, s)
        Next

        Return helper

    End Function

    Public Shared Function InfiltrationGA() As LandCoverLayerHelper
        Dim helper As New LandCoverLayerHelper
        helper.Title = "Infiltration Layer " & "Green and Ampt".InParentheses
        helper.DefaultFilenamePrefix = "InfiltrationGA"
        For Each s In ParameterNames.InfiltrationVariables.GreenAmpt.AllVariables.ToList()
            helper.AddColumn(s, s, s)
        Next
        Return helper
    End Function

    ''' <summary>
    ''' Returns Nothing for any key but the three constants. Values are converted to Integer and
    ''' paired with colors by index.
    ''' </summary>
    Public Shared Function StandardToColorMap(standard As String) As ColorMap(Of Integer)
        Select Case standard
            Case LandCoverLayerHelper.NLCDStandardKey
                Return New ColorMap(Of Integer)(ColorScales.NLCDValues.Select(Function(x) CInt(x)).ToArray, ColorScales.NLCD.Colors.ToArray)
            Case LandCoverLayerHelper.Anderson2StandardKey
                Return New ColorMap(Of Integer)(ColorScales.AndersonIIValues.Select(Function(x) CInt(x)).ToArray, ColorScales.AndersonII.Colors.ToArray)
            Case LandCoverLayerHelper.NOAACCAPStandardKey
                Return New ColorMap(Of Integer)(ColorScales.CCAPValues.Select(Function(x) CInt(x)).ToArray, ColorScales.CCAP.Colors.ToArray)
            Case Else
                Return Nothing
        End Select
    End Function

End Class
