' Combines the classifications of the virtual dependencies into the classification this layer
' presents. One dependency passes its classification through unchanged. Two produce a
' MergedClassification of the pair, in dependency order. No dependencies, more than two, or a
' dependency with missing files gives Nothing.
Imports Geospatial.Vectors
Imports Utility.Extensions.StringExtensions
Imports Geospatial.Rasters.Classifications
Imports Geospatial.Core
Imports Utility.Extensions
Imports Utility.Files
Imports System.Math
Imports Geospatial.Utility.Extensions
Imports Utility
Imports Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables
Imports Geospatial.Rendering

Partial Public Class LandCoverLayer
    Inherits Layer

    Private Function GetVirtualClassification() As IClassification
        Dim dep = EvaluateVirtualDependencies()

        If dep Is Nothing Then Return Nothing
        If dep.Count > 2 OrElse dep.Count = 0 Then Return Nothing

        Dim first = dep(0)
        If Not first.AllSourceFilesExist() Then Return Nothing

        Dim second As LandCoverLayer = Nothing
        If (dep.Length > 1) Then
            second = dep(1)
            If Not second.AllSourceFilesExist() Then Return Nothing
        End If

        If (second IsNot Nothing) Then
            Return New MergedClassification(first.Classification, second.Classification)
        Else
            Return first.Classification
        End If
    End Function


End Class
