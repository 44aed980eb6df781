' Extension methods that turn one feature's aggregated flow hydrograph into volumes. Each method
' reads the flows through ReadAggregatedFlowHydrograph and the step length through
' GetOutputTimestepInSeconds with the same outputBlockName, and treats the samples as evenly
' spaced in time starting at zero. One method builds a running total of volume from trapezoids.
' The other two build a time axis and let FunctionalPairedDataF.ComputeForShape split the area
' under the curve into shapes: one keeps signed volume per step, the other splits the total into
' inflow and outflow.
Imports Geospatial.GDALAssist
Imports Geospatial.PairedData
Imports System.Runtime.CompilerServices
Imports Utility
Imports Utility.Extensions

Public Module FlowHydrographExtensions

#Region "Data Reading"

    <Extension()>
    Public Function ReadAggregatedVolumeAccumulationHydrograph(ByVal lyr As IFlowHydrograph, ByVal fid As Integer, Optional ByVal outputBlockName As String = "") As Single()
        ' Returns Nothing on a null or empty hydrograph, so callers get no array rather than a
        ' zero-length one.
        Dim flows() As Single = lyr.ReadAggregatedFlowHydrograph(fid, outputBlockName)
        If flows.IsNullOrEmpty() Then Return Nothing

        'We integrate over the period as trapezoids
        Dim vols(0 To flows.Length - 1) As Single
        ' Element i holds the volume accumulated up to sample i, so the first sample starts the
        ' total at zero.
        vols(0) = 0

        Dim outputTsSeconds As Single = lyr.GetOutputTimestepInSeconds(outputBlockName)
        For i As Integer = 1 To vols.Length - 1
            Dim v1 As Single = flows(i - 1)
            Dim v2 As Single = flows(i)
            Dim minV As Single
            Dim maxV As Single
            If v1 > v2 Then
                minV = v2
                maxV = v1
            Else
                minV = v1
                maxV = v2
            End If

            ' Adding the min rectangle and half the difference triangle equals dt*(v1+v2)/2
            ' whichever value is larger, e.g. flows 10 and 20 with dt 60 give 600 + 300 = 900.
            ' Negative flows subtract from the running total.
            vols(i) = vols(i - 1) + CSng(minV * outputTsSeconds + 0.5 * outputTsSeconds * (maxV - minV))
        Next

        Return vols
    End Function

    <Extension()>
    Public Function ReadAggregatedVolumePerTimestepHydrograph(ByVal lyr As IFlowHydrograph, ByVal fid As Integer,
                                                              Optional ByVal outputBlockName As String = "") As Single()
        Dim flows() As Single = lyr.ReadAggregatedFlowHydrograph(fid, outputBlockName)
        If flows.IsNullOrEmpty() Then Return Nothing

        Dim vols(0 To flows.Length - 1) As Single

        'First step is to compute the actual timestamps of each hydrograph value. These
        'will be the x values of a functional paired data object
        Dim outputTsSeconds As Single = lyr.GetOutputTimestepInSeconds(outputBlockName)
        ' Sample i sits at i*dt seconds, e.g. dt 3600 gives 0, 3600, 7200; these are the X values,
        ' and the flows are the Y values.
        Dim tss(0 To flows.Length - 1) As Single
        For i As Integer = 0 To tss.Length - 1
            tss(i) = i * outputTsSeconds
        Next

        Dim fpd As New FunctionalPairedDataF(tss, flows)
        fpd.ComputeForShape(Sub(s)
                                ' Each shape's area goes to the entry of the point that ends it,
                                ' signed by which side of zero its center of mass lies. Shapes
                                ' reporting the same NextPointIdx add into the same entry.
                                vols(s.NextPointIdx) += s.Area * System.Math.Sign(s.CenterOfMass.Y) 'Y value will be negative as we're running under the curve
                            End Sub)

        Return vols
    End Function

    <Extension()>
    Public Sub ComputeNetInflowOutflow(ByVal lyr As IFlowHydrograph, ByVal fid As Integer,
                                              ByRef inflow As Double, ByRef outflow As Double,
                                              Optional ByVal outputBlockName As String = "")
        Dim flows As Single() = lyr.ReadAggregatedFlowHydrograph(fid, outputBlockName)
        ' On empty input the ByRef inflow and outflow are left unchanged, not zeroed.
        If flows.IsNullOrEmpty() Then Return

        'First step is to compute the actual timestamps of each hydrograph value. These
        'will be the x values of a functional paired data object
        Dim outputTsSeconds As Single = lyr.GetOutputTimestepInSeconds(outputBlockName)
        Dim tss(0 To flows.Length - 1) As Single
        For idx As Integer = 0 To tss.Length - 1
            tss(idx) = idx * outputTsSeconds
        Next

        ' Local totals are needed because a VB lambda cannot use the ByRef parameters directly;
        ' they are copied out once the shapes are done.
        Dim totalIn As Double = 0
        Dim totalOut As Double = 0
        Dim fpd As New FunctionalPairedDataF(tss, flows)
        fpd.ComputeForShape(Sub(s)
                                ' A center of mass exactly at zero counts as outflow.
                                If s.CenterOfMass.Y > 0 Then
                                    'net inflow
                                    totalIn += s.Area
                                Else
                                    'net outflow
                                    totalOut += s.Area
                                End If
                            End Sub)
        inflow = totalIn
        outflow = totalOut
    End Sub

#End Region

End Module
