' Reads per-profile time labels from HDF5 result files into TimeProfile objects and summarizes a
' result file into a ResultMetadata record. TimeProfile has separate shared readers for unsteady,
' steady and uncertainty layouts, each returning Nothing when its expected group or dataset is
' missing. The unsteady reader fills ProfileNames from a timestamp dataset, reads day offsets from
' the Time dataset, and adds each offset to the first label's date to produce ProfileDates.
' ResultHelper wraps RASGeometry and RASResults, copying profile names, dates and simulation-type
' flags.
Option Explicit On
Option Strict On


Public Class TimeProfile
  Public SimulationTimes As Double()
  Public ProfileDates As Double()
  Public ProfileNames As String()

  Public Function GetDateTimes(simStart As Date) As Date()
    Dim n As Integer = 0
    If ProfileNames IsNot Nothing Then
      n = ProfileNames.Length
    End If
    ' With no ProfileNames, n is 0 and dates(-1) declares an empty array.
    Dim dates(n - 1) As Date
    If SimulationTimes Is Nothing Then Return dates
    For i = 0 To n - 1
      ' SimulationTimes holds day offsets and needs at least n entries; an offset of 1.5 lands 36
      ' hours after simStart.
      dates(i) = simStart + TimeSpan.FromDays(SimulationTimes(i))
    Next
    Return dates
  End Function

  Public Shared Function ReadUnsteady(hr As H5Assist.H5Reader, baseFolder As String) As TimeProfile
    Dim tp As New TimeProfile
    If Not hr.ExistsAsGroup(baseFolder) Then Return Nothing

    'Old files (up to HEC-RAS 5.0.4) only had day-granularity in the dates - the millisecond precision dataset was added to fix that.
    Dim dsNameMilliSec As String = baseFolder & "/Time Date Stamp"
    Dim dsNameMs As String = baseFolder & "/Time Date Stamp (ms)"
    ' A one-element placeholder of Nothing lets the check after the reads detect that neither
    ' dataset was read.
    ReDim tp.ProfileNames(0)

    If hr.ExistsAsDataset(dsNameMs) Then
      H5ReadStringColumn(hr, dsNameMs, tp.ProfileNames)
      'Lousy old files wrote dates already in millisec format but only with 1 sec precision.
      'Check to find them, then try to use the other one.
      Dim hasOldTimeStamps As Boolean = False
      For i As Integer = 0 To tp.ProfileNames.Length - 1
        Dim lbl As String = tp.ProfileNames(i)
        ' Only labels of at least four characters that do not end in ":000" set the flag.
        If Not String.IsNullOrEmpty(lbl) AndAlso lbl.Length >= 4 AndAlso lbl.Substring(lbl.Length - 4, 4) <> ":000" Then
          hasOldTimeStamps = True
        End If
      Next
      ' When every label ends in ":000", the labels are replaced by the other dataset if it
      ' exists.
      If Not hasOldTimeStamps Then
        If hr.ExistsAsDataset(dsNameMilliSec) Then H5ReadStringColumn(hr, dsNameMilliSec, tp.ProfileNames)
      End If
    Else
      If hr.ExistsAsDataset(dsNameMilliSec) Then H5ReadStringColumn(hr, dsNameMilliSec, tp.ProfileNames)
    End If
    ' No dataset was read, so the placeholder becomes an empty array.
    If tp.ProfileNames.Count = 1 AndAlso tp.ProfileNames(0) Is Nothing Then ReDim tp.ProfileNames(-1)
    Dim profileTimesDS As String = baseFolder & "/Time"
    ReDim tp.SimulationTimes(0)
    ' The first profile label supplies the start date, so an empty ProfileNames leaves
    ' ProfileDates as Nothing.
    If hr.ExistsAsDataset(profileTimesDS) AndAlso Not tp.ProfileNames.IsNullOrEmpty Then
      hr.ReadDataset(profileTimesDS, tp.SimulationTimes)
      Dim startDate As Double = Utility.DSS.ConvertFromDSSDateTime(tp.ProfileNames.First).ToOADate
      ReDim tp.ProfileDates(tp.ProfileNames.Count - 1)
      For i As Integer = 0 To tp.ProfileNames.Count - 1
        ' OLE Automation dates count days, so an offset of 0.25 adds six hours to the start.
        tp.ProfileDates(i) = startDate + tp.SimulationTimes(i)
      Next
    End If
    Return tp
  End Function

  Public Shared Function ReadSteady(hr As H5Assist.H5Reader, baseFolder As String) As TimeProfile
    Dim tp As New TimeProfile
    Dim file As H5Assist.H5Reader = hr
    Dim basePofns As String = baseFolder & "/Profile Names"
    If file.ExistsAsDataset(basePofns) Then
      H5ReadStringColumn(file, basePofns, tp.ProfileNames)
      Return tp
    End If
    Return Nothing
  End Function

  Public Shared Function ReadUncertainty(hr As H5Assist.H5Reader, uncertaintyDataset As String) As TimeProfile
    Dim tp As New TimeProfile
    If Not hr.ExistsAsDataset(uncertaintyDataset) Then Return Nothing
    Dim dims As Int64() = hr.GetDatasetDimensions(uncertaintyDataset)
    ' One profile name per entry along the first dimension.
    ReDim tp.ProfileNames(CInt(dims(0) - 1))
    For j As Integer = 0 To tp.ProfileNames.Count - 1
      tp.ProfileNames(j) = "Run" & Format(j, "")
    Next
    Return tp
  End Function

  ''' <summary>
  ''' ByRef lets the ReDim calls replace the caller's array; other ranks leave it unchanged.
  ''' </summary>
  Private Shared Sub H5ReadStringColumn(hr As H5Assist.H5Reader, ds As String, ByRef col As String())
    Dim nd As Integer = hr.GetDatasetNDims(ds)
    If nd = 1 Then
      ReDim col(0)
      hr.ReadDataset(ds, col)
      For i As Integer = 0 To col.Count - 1
        col(i) = col(i).Trim
      Next
    ElseIf nd = 2 Then
      ' Only row 0 of a two-dimensional dataset is kept, one label per column.
      Dim colOfOne(0, 0) As String
      hr.ReadDataset(ds, colOfOne)
      ReDim col(colOfOne.GetUpperBound(1))
      For i As Integer = 0 To colOfOne.GetUpperBound(1)
        col(i) = colOfOne(0, i).Trim
      Next
    End If
  End Sub

End Class


Public Class ResultHelper
  Public Shared Function ReadGeometryInfo(resultHdfFile As String) As Mapping.RiverMap
    Dim geom As New RASGeometry(resultHdfFile)
    Return geom.CreateRiverMap(False)
  End Function

  Public Shared Function ReadResultInfo(resultHdfFile As String) As ResultMetadata
    Dim dd As New RASResults(resultHdfFile)
    Dim rm As New ResultMetadata
    If dd.ErrorMessage <> "" Then
      rm.ErrorMessage = dd.ErrorMessage
      ' On failure each array keeps one default element, so callers can still index 0.
      ReDim rm.ProfileDateTimes(0)
      ReDim rm.ProfileNames(0)
    Else
      Try
        ' Clone gives ResultMetadata its own arrays; an exception, such as from a missing array,
        ' falls to the error branch.
        rm.ProfileDateTimes = CType(dd.ProfileDateTimes.Clone, Date())
        rm.ProfileNames = CType(dd.ProfileNames.Clone, String())
      Catch ex As Exception
        rm.ErrorMessage = ex.Message
        ReDim rm.ProfileDateTimes(0)
        ReDim rm.ProfileNames(0)
      End Try
    End If
    ' The flags are copied even when an error message was recorded.
    rm.SteadyHydraulics = dd.SteadyHydraulics
    rm.QuasiUnsteadyHydraulics = dd.QuasiUnsteadyHydraulics
    rm.UnsteadyHydraulics = dd.UnsteadyHydraulics
    rm.UnsteadySediment = dd.UnsteadySediment
    rm.UncertaintyAnalysis = dd.UncertaintyAnalysis

    Return rm
  End Function

End Class

Public Class ResultMetadata
  Public ErrorMessage As String
  Public ProfileDateTimes As Date()
  Public ProfileNames As String()
  Public SteadyHydraulics As Boolean
  Public QuasiUnsteadyHydraulics As Boolean
  Public UnsteadyHydraulics As Boolean
  Public UnsteadySediment As Boolean
  Public UncertaintyAnalysis As Boolean
End Class
