' Reads parameter values, class names, IDs and layer properties, and fills raster tiles with
' per-cell values for export. Most lookups go through the effective Classification and the base
' ParameterSet, keyed by class name. GetTileValues rasterizes class IDs over a tile, then maps
' each ID to its class name and that class's value of the chosen parameter.
Imports Geospatial.Vectors
Imports Utility.Extensions
Imports OxyPlot
Imports OxyPlot.Series
Imports OxyPlot.Axes
Imports Geospatial.Rasters.Classifications
Imports Geospatial.GDALAssist

Partial Public Class LandCoverLayer
    Inherits Layer

    ''' <summary>
    ''' Returns one value per class, in GetNames order, with VariableNoData where the parameter has
    ''' no value or does not exist. For example, classes Grass and Water with ManningsN set only for
    ''' Grass give {0.035, -9999}.
    ''' </summary>
    Public Function TryGetOverrideValues(ByVal variableName As String) As Single()
        Dim retValues As Single() = New Single(Count - 1) {}
        '  Initialize return values.
        For i As Integer = 0 To Count - 1
            retValues(i) = VariableNoData
        Next
        ' Variable names are matched with RoughlyEquals.
        Dim overrideParam = _baseParameters?.FirstOrDefault(Function(v) v.VariableName.RoughlyEquals(variableName))
        If overrideParam Is Nothing Then Return retValues

        Dim names = GetNames()
        For i As Integer = 0 To Count - 1
            Dim className = names(i)
            Dim value As Single
            If (overrideParam.Values.TryGetValue(className, value)) Then
                retValues(i) = value
            Else
                'leave it nodata
                retValues(i) = VariableNoData
            End If
        Next

        Return retValues
    End Function

    Public Function TryGetManningsOverrideValues() As Single()
        Return TryGetOverrideValues(MANNINGS_HDF)
    End Function

    Private Function TryGetLCName(ByVal id As Integer) As String
        Return Classification.GetName(id)
    End Function

    Public Function TryGetManningsN() As Parameter
        Return _baseParameters?.FirstOrDefault(Function(cv) cv.VariableName.RoughlyEquals(MANNINGS_HDF))
    End Function

    Private Function TryGetShortVariableName(ByVal varname As String) As String
        If varname.RoughlyEquals(MANNINGS_HDF) Then Return "n"
        If varname.RoughlyEquals(PERCENTIMPERV_HDF) Then Return "%I"
        Return varname
    End Function

    ''' <summary>
    ''' A missing property sets value to NaN and returns False.
    ''' </summary>
    Public Function TryGetPropertyValue(ByVal name As String, ByRef value As Single) As Boolean
        If (_properties.ContainsKey(name)) Then
            value = _properties(name)
            Return True
        Else
            value = Single.NaN
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only an existing property can be changed; an unknown name returns False and nothing is
    ''' added.
    ''' </summary>
    Public Function TrySetPropertyValue(ByVal name As String, ByVal value As Single) As Boolean
        If (_properties.ContainsKey(name)) Then
            _properties(name) = value
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' True only if each class ID has a category with the same ID and a name that RoughlyEquals the
    ''' class name. Categories with no matching class are ignored.
    ''' </summary>
    Public Function VerifyKnownNamingScheme(ByVal categories As List(Of LandCoverCategory)) As Boolean
        If Classification Is Nothing Then Return False

        Dim dict = Classification.GetAllClassifications()
        If dict Is Nothing Then Return False

        For Each kvp In dict
            Dim cat = categories.FirstOrDefault(Function(s) s.ID = kvp.Key)
            If cat Is Nothing Then Return False

            If Not cat.Name.RoughlyEquals(kvp.Value) Then
                Return False
            End If
        Next

        Return True
    End Function

#Region " Simple Numeric "

    Public Function GetNames() As String()
        Return Classification.GetAllClassifications().Values.ToArray
    End Function

    Public Function GetIDs() As Integer()
        Return Classification.GetAllClassifications().Keys.ToArray
    End Function

    ''' <summary>
    ''' paramValues needs a slot for each tile cell. For ID, each cell's class ID is copied as a
    ''' float. Otherwise each cell takes the chosen parameter's value for its class, and cells whose
    ''' class has no value keep what paramValues held, which is VariableNoData when Export is the
    ''' caller.
    ''' </summary>
    Public Function GetTileValues(paramValues As Single(), tile As RasterM, paramName As String, ByVal Optional overrideParameters As ParameterSet = Nothing) As Single()
        If overrideParameters Is Nothing Then overrideParameters = Parameters
        Dim LCviaMap() As Integer = Nothing
        Rasterize(tile, LCviaMap)
        '  Either Rasterize will return -1 or _map is simply a bunch of classids

        If (paramName = DTID) Then
            For i As Integer = 0 To LCviaMap.Length - 1

                paramValues(i) = LCviaMap(i)
            Next
        Else
            For i As Integer = 0 To LCviaMap.Length - 1
                '  The classification name maps into the values dictionary.
                Dim className = Classification.GetName(LCviaMap(i))

                '  You'd first have to find the override that matches the required parameters needs, but then check that that parameter has a name.
                Dim paramToUse = overrideParameters.Parameters.First(Function(paramInParameters) paramInParameters.VariableName = paramName)
                If paramToUse.Values.ContainsKey(className) Then
                    paramValues(i) = paramToUse.Values(className)
                End If
            Next
        End If
        Return paramValues
    End Function

#End Region '  Geometric

End Class
