' Extension methods for layers that are both a FeatureLayer and an IHasRRRSLayer. Per-feature
' river, reach, river station text and the unrounded computed station are read from feature-table
' columns by fid and written through FeatureRow(fid). The rounding decimal places and station
' units are layer-wide properties that are simply passed through. Each getter and its setter must
' use the same column name string.
Imports Utility.Extensions
Imports System.Runtime.CompilerServices

Public Module IHasRRRSLayerExtensions

    <Extension()>
    Public Function GetRiverName(Of T As {FeatureLayer, IHasRRRSLayer})(ByVal lyr As T, fid As Integer) As String
        ' A missing value comes back as the empty-string fallback, not Nothing.
        Return lyr.FeatureTable.GetString(fid, "River", "")
    End Function
    <Extension()>
    Sub SetRiverName(Of T As {FeatureLayer, IHasRRRSLayer})(ByVal lyr As T, fID As Integer, ByVal rivName As String)
        lyr.FeatureRow(fID).Item("River") = rivName
    End Sub

    <Extension()>
    Public Function GetReachName(Of T As {FeatureLayer, IHasRRRSLayer})(ByVal lyr As T, fid As Integer) As String
        Return lyr.FeatureTable.GetString(fid, "Reach", "")
    End Function
    <Extension()>
    Sub SetReachName(Of T As {FeatureLayer, IHasRRRSLayer})(ByVal lyr As T, fID As Integer, ByVal rchName As String)
        lyr.FeatureRow(fID).Item("Reach") = rchName
    End Sub

    <Extension()>
    Public Function GetRiverStationName(Of T As {FeatureLayer, IHasRRRSLayer})(ByVal lyr As T, fID As Integer) As String
        ' This column holds the station as displayed text, separate from the numeric computed
        ' value below.
        Return lyr.FeatureTable.GetString(fID, "River Station", "")
    End Function
    <Extension()>
    Sub SetRiverStationName(Of T As {FeatureLayer, IHasRRRSLayer})(ByVal lyr As T, fID As Integer, ByVal rsName As String)
        lyr.FeatureRow(fID).Item("River Station") = rsName
    End Sub

    <Extension()>
    Public Function GetRiverStationComputed(Of T As {FeatureLayer, IHasRRRSLayer})(ByVal lyr As T, fid As Integer) As Double
        ' NaN is the fallback, so callers must test with Double.IsNaN rather than comparing to a
        ' number.
        Return lyr.FeatureTable.GetDouble(fid, "ComputedUnroundedRS", Double.NaN)
    End Function
    <Extension()>
    Sub SetRiverStationComputed(Of T As {FeatureLayer, IHasRRRSLayer})(ByVal lyr As T, fID As Integer, ByVal rs As Double)
        lyr.FeatureRow(fID).Item("ComputedUnroundedRS") = rs
    End Sub

    <Extension()>
    Function GetRoundingDecimalPlaces(Of T As {FeatureLayer, IHasRRRSLayer})(ByVal lyr As T) As Integer
        ' Takes no fid: the setting applies to the whole layer, not to a single feature.
        Return lyr.RiverStationDecimalPlaces
    End Function
    <Extension()>
    Sub SetRoundingDecimalPlaces(Of T As {FeatureLayer, IHasRRRSLayer})(ByVal lyr As T, decimalPlaces As Integer)
        lyr.RiverStationDecimalPlaces = decimalPlaces
    End Sub

    <Extension()>
    Function GetRoundingUnits(Of T As {FeatureLayer, IHasRRRSLayer})(ByVal lyr As T) As SharedData.EnumRSUnits
        Return lyr.UnitsRiverStation
    End Function
    <Extension()>
    Sub SetRoundingUnits(Of T As {FeatureLayer, IHasRRRSLayer})(ByVal lyr As T, unit As SharedData.EnumRSUnits)
        lyr.UnitsRiverStation = unit
    End Sub

    <Extension()>
    Sub ClearRRRSColumns(Of T As {FeatureLayer, IHasRRRSLayer})(ByVal lyr As T, fID As Integer)
        ' Resets each column to the same values the getters pass as fallbacks, so a cleared
        ' feature reads back as "" and NaN.
        SetRiverName(lyr, fID, "")
        SetReachName(lyr, fID, "")
        SetRiverStationName(lyr, fID, "")
        SetRiverStationComputed(lyr, fID, Double.NaN)
    End Sub

End Module
