' Resolves the layer's virtual dependency paths into loaded land cover layers and reacts when one
' of them changes. Resolution happens once and the result is cached. Each resolved layer's
' DataChanged is wired to clear this layer's cached classification and resampler and to raise this
' layer's own DataChanged. A change therefore travels up through every layer built on top of it.
Imports Geospatial.Vectors
Imports Geospatial.Core.GdalUtils
Imports Geospatial.Rasters
Imports Geospatial.IO
Imports Utility
Imports Utility.Extensions
Imports Geospatial.Rasters.Classifications
Imports System.Windows.Forms
Imports Geospatial.Utility.Extensions
Imports Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables
Imports Utility.Files
Imports RasMapperLib.Utilities
Imports Geospatial.Rendering
Imports H5Assist

Partial Public Class LandCoverLayer
    Inherits Layer

    ''' <summary>
    ''' Returns the cached array once it exists, and Nothing outside dependency mode. For a missing
    ''' path with known types, the user may pick a replacement that UserReconfigPointers checks;
    ''' otherwise the stored path is used. Each layer comes from
    ''' LandCoverStack.TryFindOrCreateLayer, which is given a factory that builds a new layer from
    ''' the path.
    ''' </summary>
    Private Function EvaluateVirtualDependencies() As LandCoverLayer()
        If _virtualLCDependencies IsNot Nothing Then Return _virtualLCDependencies

        If Not _isVirtualDependencyMode Then Return Nothing

        ReDim _virtualLCDependencies(_virtualDependencies.Count - 1)

        For i As Integer = 0 To _virtualDependencies.Count - 1
            Dim rawVirtualDepFN = _virtualDependencies(i)
            If (Not FileExistsLong(rawVirtualDepFN) AndAlso _virtualDependencyTypes IsNot Nothing) Then
                Using hr = New H5Reader(SourceFilename)
                    Dim newFN As String = Nothing
                    ' A replacement chosen here is used only for the resolved layer;
                    ' _virtualDependencies keeps the stored path.
                    If UserReconfigPointers(hr, rawVirtualDepFN, _virtualDependencyTypes(i).ToString, newFN, "") Then
                        _virtualLCDependencies(i) = LandCoverStack.TryFindOrCreateLayer(newFN, SharedData.RasMapper?.MapLayersGroup, Function() New LandCoverLayer(newFN))
                    Else
                        _virtualLCDependencies(i) = LandCoverStack.TryFindOrCreateLayer(rawVirtualDepFN, SharedData.RasMapper?.MapLayersGroup, Function() New LandCoverLayer(rawVirtualDepFN))
                    End If
                End Using
            Else
                _virtualLCDependencies(i) = LandCoverStack.TryFindOrCreateLayer(rawVirtualDepFN, SharedData.RasMapper?.MapLayersGroup, Function() New LandCoverLayer(rawVirtualDepFN))
            End If

            AddHandler _virtualLCDependencies(i).DataChanged, AddressOf BaseDataUpdated
        Next

        Return _virtualLCDependencies
    End Function

    Private Sub BaseDataUpdated()
        Me._classification = Nothing
        Me._resampler = Nothing
        RaiseEvent DataChanged()
    End Sub

End Class
