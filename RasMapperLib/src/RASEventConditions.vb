' Presents the event-conditions part of an HDF5 file as a map layer whose children are wind,
' precipitation, accumulated precipitation, evapotranspiration and air density layers, alongside
' station and observed-data objects. On construction it opens the file once, picks a plan time
' window when no results are attached, and parses each meteorology type in turn, stopping at the
' first failed parse. CompleteForComputations reloads with the window taken from the results. It
' then rasterizes each present layer into the file and deletes the group of each absent one,
' prepares observed data and initial conditions, and stamps the completion attribute that
' EventFileComplete reads back. Context menus switch the time window and plot precipitation or
' wind at a clicked point.
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows.Forms
Imports System.Xml
Imports Geospatial.PairedData
Imports Geospatial.Rasters
Imports H5Assist
Imports RasMapperLib.Oxy
Imports RasMapperLib.Utilities
Imports Utility.Extensions
Imports Utility.Files
Imports Utility.Math
Imports Utility.Progress
Imports Utility.Systems
Imports Utility.Units

Public Class RASEventConditions
    Inherits Layer
    Implements IStreamableObject


#Region "Public Constants"
    ''' <summary>
    ''' Each name is also the last segment of that type's HDF group, because GetMetFolderName
    ''' appends it to MetGroupName.
    ''' </summary>
    Public Class MetTypeNames
        Public Const WindVx As String = "Wind Velocity X"
        Public Const WindVy As String = "Wind Velocity Y"
        Public Const WindSpeed As String = "Wind Speed"
        Public Const WindDirection As String = "Wind Direction"
        Public Const AirDensity As String = "Air Density"
        Public Const AirPressure As String = "Air Pressure"
        Public Const AirTemperature As String = "Air Temperature"
        Public Const Evapotranspiration As String = "Evapotranspiration"
        Public Const Humidity As String = "Humidity"
        Public Const Precipitation As String = "Precipitation"
    End Class

    ''' <summary>
    ''' For Precipitation this gives "/Event Conditions/Meteorology/Precipitation/Imported Raster
    ''' Data/Values".
    ''' </summary>
    Public Shared Function GetImportedMetRasterDatasetName(metType As String) As String
        Return $"{GetMetFolderName(metType)}/Imported Raster Data/Values"
    End Function

    ''' <summary>
    ''' For AirDensity this gives "/Event Conditions/Meteorology/Air Density".
    ''' CompleteForComputations uses the same path as the rasterize target when the layer exists and
    ''' as the group to delete when it does not.
    ''' </summary>
    Public Shared Function GetMetFolderName(metType As String) As String
        Return $"{MetGroupName}/{metType}"
    End Function

    ''' <summary>
    ''' WriteMetaAttributes and EventFileComplete do not use this constant for the completion
    ''' attributes. They address them through sEventConditions, which has no leading slash.
    ''' </summary>
    Public Const HDFGroupName As String = "/Event Conditions"
    Public Const MetGroupName As String = HDFGroupName & "/Meteorology"

    Public Const DefaultTimeFormat As String = "ddMMMyyyy HH:mm:ss.fff"

    ''' <summary>
    ''' Serves both as the layer name passed to the base constructor and as the HDF object that
    ''' holds the completion and timestamp attributes.
    ''' </summary>
    Public Const sEventConditions As String = "Event Conditions"

    ' Attributes 
    Public Const sEventCompletedAttribute As String = "Completed Successfully"
    ''' <summary>
    ''' Written with DateTime.Now.ToString, so its text follows the current culture and not
    ''' DefaultTimeFormat.
    ''' </summary>
    Public Const sEventProcessedTimestamp As String = "Date Processed"
    Public Const sModeAttribute As String = "Mode"
    Public Const sProjectionOverrideAttribute As String = "Projection Override"
#End Region

    ''' <summary>
    ''' Private and never assigned in this class, so CanRename reports False.
    ''' </summary>
    Private _CanRename As Boolean = False

    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property

#Region "Data"
    ''' <summary>
    ''' Strips the last extension and returns the one before it. For example, "model.u01.hdf" gives
    ''' ".u01". GetAssociatedPlans compares plans against this value.
    ''' </summary>
    Public ReadOnly Property FlowExtension As String
        Get
            Return IO.Path.GetExtension(IO.Path.GetFileNameWithoutExtension(SourceFilename))
        End Get
    End Property
    ''' <summary>
    ''' Assigned by the results constructor. While it is set, LoadData skips plan selection and
    ''' passes it to every parser, and the time-window menu is hidden.
    ''' </summary>
    Public Results As RASResults
    Public ReadOnly Property IsResult As Boolean
        Get
            Return Results IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Each of these layer fields is handed to its parse call in LoadData.
    ''' InitializeMandatoryChildren then adds whichever ones are non-null as child nodes.
    ''' </summary>
    Public WindLayer As IWindLayer
    Public PrecipLayer As IPrecipitationLayer

    Public EvapoLayer As IMeteorologyLayer
    Public AirDensityLayer As IMeteorologyLayer
    ''' <summary>
    ''' Created only when the file contains an "/Event Conditions/Observed Data" group.
    ''' </summary>
    Public ObservedData As ObservedDataLayer

    ''' <summary>
    ''' Parsed before the wind layer because the wind parser receives it.
    ''' </summary>
    Public MetStations As MeteorologicalStationLayer
    ''' <summary>
    ''' Never read from the file; it is built from PrecipLayer when the children are created.
    ''' </summary>
    Public AccumulatedPrecipLayer As AccumulatedPrecipitationLayer

#End Region

    ''' <summary>
    ''' With no plan the window is open-ended, from Date.MinValue to Date.MaxValue, and that is what
    ''' the precipitation layer is told when the plan is cleared.
    ''' </summary>
    Public ReadOnly Property StartTime As DateTime
        Get
            If PlanStructure Is Nothing Then Return Date.MinValue Else Return PlanStructure.StartDate
        End Get
    End Property
    Public ReadOnly Property EndTime As DateTime
        Get
            If PlanStructure Is Nothing Then Return Date.MaxValue Else Return PlanStructure.EndDate
        End Get
    End Property

    ''' <summary>
    ''' Chosen by LoadData, by the time-window menu, or built from Results in
    ''' CompleteForComputations. Nothing means no time window.
    ''' </summary>
    Public PlanStructure As SharedData.PlanStructure

    ''' <summary>
    ''' The plan is assigned first so that StartTime and EndTime already reflect it when the
    ''' precipitation layer is alerted. The null-conditional calls skip a missing precipitation
    ''' layer or a missing map host.
    ''' </summary>
    Public Sub ChangeActivePlanForVisualization(ps As SharedData.PlanStructure)
        PlanStructure = ps
        PrecipLayer?.AlertTimeWindowChanged(StartTime, EndTime)
        SharedData.RasMapper?.RefreshAnimationAndOverlays()
        SharedData.RasMapper?.PlotLayers(Nothing)
    End Sub

#Region "Constructors"
    ''' <summary>
    ''' Leaves the layer with no name, file or children. Nothing loads until XMLLoadChildren or
    ''' EnsureDataLoaded runs.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Reads the file and builds the child layers immediately.
    ''' </summary>
    Public Sub New(fn As String)
        MyBase.New(sEventConditions, fn)
        InitializeMandatoryChildren()
    End Sub
    ''' <summary>
    ''' Results must be assigned before InitializeMandatoryChildren, so that LoadData sees IsResult
    ''' as True and hands the results to the parsers.
    ''' </summary>
    Public Sub New(res As RASResults)
        MyBase.New(sEventConditions, res.SourceFilename)
        Results = res
        InitializeMandatoryChildren()
    End Sub

#End Region

    ''' <summary>
    ''' Child order is wind, precipitation, its accumulated layer, evapotranspiration, then air
    ''' density. The _hasLoaded guard keeps a second call from adding duplicate nodes.
    ''' </summary>
    Private Sub InitializeMandatoryChildren()
        If Not _hasLoaded Then
            EnsureDataLoaded()
            If WindLayer IsNot Nothing Then
                Nodes.Add(TryCast(WindLayer, Layer))
            End If
            If PrecipLayer IsNot Nothing Then
                Nodes.Add(TryCast(PrecipLayer, Layer))
                If PrecipLayer IsNot Nothing Then
                    ' The accumulated layer wraps the same precipitation layer object and is
                    ' listed directly after it.
                    AccumulatedPrecipLayer = New AccumulatedPrecipitationLayer(PrecipLayer)
                    Nodes.Add(AccumulatedPrecipLayer)
                End If
            End If
            If EvapoLayer IsNot Nothing Then
                Nodes.Add(TryCast(EvapoLayer, Layer))
            End If
            If AirDensityLayer IsNot Nothing Then
                Nodes.Add(TryCast(AirDensityLayer, Layer))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Children are created before the XML is read, so saved settings merge into existing nodes. An
    ''' exception from one element is swallowed so the remaining elements still load.
    ''' </summary>
    Protected Overrides Sub XMLLoadChildren(xmlEl As XmlElement)
        InitializeMandatoryChildren()

        ' Without XML the children are still created from the file.
        If xmlEl Is Nothing Then Exit Sub

        Dim ChildEls As XmlNodeList = GetSubLayerList(xmlEl)
        For Each el As XmlElement In ChildEls
            Try
                XMLLoadChild(el)
            Catch ex As Exception

            End Try
        Next

    End Sub
    ''' <summary>
    ''' Always reports success; each element is merged into the nodes already present.
    ''' </summary>
    Protected Overrides Function XMLLoadChild(xmlEl As XmlElement) As Boolean
        LoadXmlIntoExistingNodes(xmlEl, False)
        Return True
    End Function

    ''' <summary>
    ''' Set after the first load attempt whether or not that attempt succeeded.
    ''' </summary>
    Private _hasLoaded As Boolean = False


    ''' <summary>
    ''' False when no results are attached; otherwise the results object decides.
    ''' </summary>
    Public Function ResultsCompleted() As Boolean
        If Results Is Nothing Then Return False
        Return Results.HasBeenRun()
    End Function

    ''' <summary>
    ''' The flag is set even when LoadData fails or the file is missing, so later calls never retry.
    ''' The caller gets no success indicator.
    ''' </summary>
    Public Sub EnsureDataLoaded()
        If Not _hasLoaded Then
            LoadData(selectPlanTimeWindow:=True)
        End If
        _hasLoaded = True
    End Sub
    ''' <summary>
    ''' Returns False when the file is missing, when any parser fails, or on an exception, which is
    ''' reported to prog. Parsing runs in the order stations, wind, precipitation, observed data,
    ''' evapotranspiration, air density. An early return leaves the later fields at their previous
    ''' values.
    ''' </summary>
    Private Function LoadData(selectPlanTimeWindow As Boolean, Optional prog As ProgressReporter = Nothing) As Boolean

        If prog Is Nothing Then prog = ProgressReporter.None
        If Not Paths.FileExistsLong(SourceFilename) Then Return False

        Try
            Using reader As New H5Reader(SourceFilename)

                ' Plan selection prefers the active plan among those sharing this file's flow
                ' extension, then the first match. With no match the window is cleared.
                If selectPlanTimeWindow AndAlso Not IsResult Then
                    Dim planStructs As List(Of SharedData.PlanStructure) = GetAssociatedPlans()
                    If planStructs.IsNullOrEmpty Then
                        PlanStructure = Nothing
                    Else
                        PlanStructure = planStructs.FirstOrDefault(Function(ps) ps.IsActivePlan)
                        If PlanStructure Is Nothing Then
                            PlanStructure = planStructs.First
                        End If
                    End If
                End If


                MetStations = MeteorologicalStationLayer.TryParseMetLayer(reader)
                If Not WindLayerNew.TryParseWindLayer(reader, Results, MetStations, WindLayer, prog) Then Return False

                If Not PrecipitationLayer.TryParsePrecipitationLayer(reader, Me, Results, PrecipLayer, prog) Then Return False

                ' Presence of the group alone decides whether observed data is attached; its
                ' contents are not checked here.
                If reader.ExistsAsGroup("/Event Conditions/Observed Data") Then ObservedData = New ObservedDataLayer(Me)


                If Not MetParser.TryParseGenericMetLayer(reader, Results, Me, MetTypeNames.Evapotranspiration, EvapoLayer, prog) Then Return False
                If Not MetParser.TryParseGenericMetLayer(reader, Results, Me, MetTypeNames.AirDensity, AirDensityLayer, prog) Then Return False

                Return True
            End Using
        Catch ex As Exception
            prog.ReportError("Unknown error: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Keeps every plan whose FlowExtension is RoughlyEquals to this file's. For example, a ".u01"
    ''' event file collects the plans built on ".u01".
    ''' </summary>
    Private Function GetAssociatedPlans() As List(Of SharedData.PlanStructure)

        Return SharedData.PlanStructures.Where(Function(ps) ps.FlowExtension.RoughlyEquals(FlowExtension)).ToList

    End Function


    ''' <summary>
    ''' Requires Results. After a successful reload, every failure writes the completion flag as
    ''' False before returning, so EventFileComplete reports the file as incomplete.
    ''' </summary>
    Public Function CompleteForComputations(Optional ByVal prog As ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = ProgressReporter.None

        If Results Is Nothing Then
            prog.ReportError("Result data not loaded " & SourceFilename.InDoubleQuotes)
            Return False
        End If

        ' The time window is built from the results before reloading, so LoadData is told not to
        ' choose a plan itself.
        ChangeActivePlanForVisualization(New SharedData.PlanStructure(Results))

        If Not LoadData(selectPlanTimeWindow:=False, prog:=prog) Then
            ' The incomplete flag is written only if the file exists.
            If Paths.FileExistsLong(SourceFilename) Then WriteMetaAttributes(complete:=False)
            Return False
        End If

        ' Each present layer is rasterized into its group. Each absent layer has its group cleaned
        ' or deleted, so data from an earlier run is not left in the file.
        If WindLayer IsNot Nothing Then
            prog.ReportMessage("Processing Wind data...", MessageType.Info)
            Dim timer = Stopwatch.StartNew()
            If Not DirectCast(WindLayer, IMeteorologyLayer).RasterizeSaveData(SourceFilename, $"Event Conditions/Meteorology/Wind", Results, prog) Then
                prog.ReportMessage("Error processing Wind data, exiting...", MessageType.Info)
                WriteMetaAttributes(complete:=False)
                Return False
            End If
            timer.Stop()
            ' Elapsed time is reported in seconds to three decimals. For example, 1234 ms becomes
            ' "(1.234s)".
            prog.ReportMessage($"Finished Processing Wind data {($"{Math.Round(timer.ElapsedMilliseconds / 1000.0F, 3)}s").InParentheses}", MessageType.Info)
        Else
            If SharedData.DebugMode Then prog.ReportMessage("DEBUG: No Wind data found to process.", MessageType.Info)
            Using tws As New H5Writer(SourceFilename)
                RasMapperLib.WindLayer.EnsureClean(tws)
            End Using
        End If

        If PrecipLayer IsNot Nothing Then
            prog.ReportMessage("Processing Precipitation data...", MessageType.Info)
            prog.ReportMessage($"   (assumes geometry data is geo-referenced)", MessageType.Info)
            Dim timer = Stopwatch.StartNew()
            If Not DirectCast(PrecipLayer, IMeteorologyLayer).RasterizeSaveData(SourceFilename, "/Event Conditions/Meteorology/Precipitation", Results, prog) Then
                prog.ReportMessage("Error processing Precipitation data, exiting...", MessageType.Info)
                WriteMetaAttributes(complete:=False)
                Return False
            End If
            timer.Stop()
            prog.ReportMessage($"Finished Processing Precipitation data {($"{Math.Round(timer.ElapsedMilliseconds / 1000.0F, 3)}s").InParentheses}", MessageType.Info)
        Else
            If SharedData.DebugMode Then prog.ReportMessage("DEBUG: No Precip data found to process.", MessageType.Info)
            Using tws As New H5Writer(SourceFilename)
                PrecipitationLayer.EnsureClean(tws)
            End Using
        End If


        If EvapoLayer IsNot Nothing Then
            prog.ReportMessage("Processing Evapotranspiration data...", MessageType.Info)
            prog.ReportMessage($"   (assumes geometry data is geo-referenced)", MessageType.Info)
            If Not EvapoLayer.RasterizeSaveData(SourceFilename, GetMetFolderName(MetTypeNames.Evapotranspiration), Results, prog) Then
                prog.ReportMessage("Error processing Evapotranspiration data, exiting...", MessageType.Info)
                WriteMetaAttributes(complete:=False)
                Return False
            End If
        Else
            Using tws As New H5Writer(SourceFilename)
                Dim name_toDelete = GetMetFolderName(MetTypeNames.Evapotranspiration)
                If tws.ExistsAsGroup(name_toDelete) Then tws.Delete(name_toDelete)
            End Using
        End If

        If AirDensityLayer IsNot Nothing Then
            prog.ReportMessage("Processing Air Density data...", MessageType.Info)
            If Not AirDensityLayer.RasterizeSaveData(SourceFilename, GetMetFolderName(MetTypeNames.AirDensity), Results, prog) Then
                prog.ReportMessage("Error processing Air Density data, exiting...", MessageType.Info)
                WriteMetaAttributes(complete:=False)
                Return False
            End If
        Else
            Using tws As New H5Writer(SourceFilename)
                Dim name_toDelete = GetMetFolderName(MetTypeNames.AirDensity)
                If tws.ExistsAsGroup(name_toDelete) Then tws.Delete(name_toDelete)
            End Using
        End If

        ' Pressure, temperature and humidity groups are deleted on every run because this layer
        ' has no handler for those types.
        Using tws As New H5Writer(SourceFilename)
            Dim name_toDelete = GetMetFolderName(MetTypeNames.AirPressure)
            If tws.ExistsAsGroup(name_toDelete) Then tws.Delete(name_toDelete)

            name_toDelete = GetMetFolderName(MetTypeNames.AirTemperature)
            If tws.ExistsAsGroup(name_toDelete) Then tws.Delete(name_toDelete)

            name_toDelete = GetMetFolderName(MetTypeNames.Humidity)
            If tws.ExistsAsGroup(name_toDelete) Then tws.Delete(name_toDelete)
        End Using


        ' Observed data is prepared only after all meteorology has been written; a failure marks
        ' the file incomplete.
        If ObservedData IsNot Nothing Then
            prog.ReportMessage("Processing Observed data...", MessageType.Info)
            If Not ObservedData.PrepareForComputations(prog) Then
                prog.ReportMessage("Error processing Observed data, exiting...", MessageType.Info)
                WriteMetaAttributes(complete:=False)
                Return False
            End If
        Else
            If SharedData.DebugMode Then prog.ReportMessage("DEBUG: No Observed data found to process.", MessageType.Info)
        End If

        ' Initial conditions are read from and written to the results file, not SourceFilename.
        Dim IC_group As String = "Event Conditions/Unsteady/Initial Conditions/"
        Using tws As New H5Writer(Results.SourceFilename)
            Dim priorWSValid = True
            ' Prior water surface counts only when the group and all three attributes exist and
            ' "Startup Mode" is exactly "Prior WS".
            If Not tws.ExistsAsGroup(IC_group) Then
                priorWSValid = False
            Else
                If Not tws.ExistsAsAttribute(IC_group, "Prior WS Filename") OrElse Not tws.ExistsAsAttribute(IC_group, "Prior WS Profile") OrElse Not tws.ExistsAsAttribute(IC_group, "Startup Mode") Then
                    priorWSValid = False
                Else
                    Dim startupMode = tws.TryReadStringAttributeScalar(IC_group, "Startup Mode", "")
                    If (startupMode <> "Prior WS") Then
                        priorWSValid = False
                    End If
                End If
            End If

            If priorWSValid Then
                Dim pf = tws.TryReadStringAttributeScalar(IC_group, "Prior WS Profile", "")
                Dim pfn = tws.TryReadStringAttributeScalar(IC_group, "Prior WS Filename", "")
                ' A relative file name is joined to the results directory. For example,
                ' "prior.hdf" becomes "<results dir>\prior.hdf".
                If Not IO.Path.IsPathRooted(pfn) Then
                    pfn = $"{IO.Path.GetDirectoryName(Results.SourceFilename)}\{pfn}"
                End If
                Dim rr As New RASResults(pfn)

                ' Takes the profile closest to the stored name, so a profile name that does not
                ' match exactly still resolves to an index.
                Dim pfi As Integer = rr.ClosestProfileIndex(pf)

                prog.ReportMessage("Processing Initial Conditions...", MessageType.Info)
                ' If no state can be computed, the run stops and is marked incomplete.
                Dim ic = InitialConditionState.ComputeFromExistingResult(rr, pfi, Results.Geometry, prog)
                If ic IsNot Nothing Then
                    ic.Save(tws, IC_group)
                Else
                    prog.ReportMessage("Error Setting Flow Distribution From Results, exiting...", MessageType.Info)
                    WriteMetaAttributes(complete:=False)
                    Return False
                End If
            End If

            ' Reached only when the prior water surface does not apply. Of the startup modes, only
            ' "Computed" triggers any work; other modes leave the group untouched.
            If Not priorWSValid AndAlso tws.ExistsAsGroup(IC_group) Then
                Dim startupMode = tws.TryReadStringAttributeScalar(IC_group, "Startup Mode", "")
                Select Case startupMode
                    Case "Computed"
                        Dim str_names = $"{IC_group}/IC Point Names"
                        Dim str_elevs = $"{IC_group}/IC Point Elevations"
                        ' Both datasets must exist; otherwise no 2D elevations are written.
                        If tws.ExistsAsDataset(str_names) And tws.ExistsAsDataset(str_elevs) Then
                            Dim names As String() = Nothing
                            Dim elevs As Single() = Nothing
                            tws.ReadDataset(str_names, names)
                            tws.ReadDataset(str_elevs, elevs)

                            Dim geom = Results.Geometry
                            Dim icPoints = geom.InitialConditionPoints
                            ' For each 2D flow area, this collects the named initial-condition
                            ' points that lie in that area, pairing each point with its cell and
                            ' its elevation.
                            For i = 0 To geom.D2FlowArea.FeatureCount - 1
                                Dim mesh = geom.D2FlowArea.Mesh(i)
                                Dim faName = geom.D2FlowArea.GetFeatureName(i)

                                Dim point_cell_elevs As New List(Of MeshFV2D.PointCellElev)
                                ' names(j) pairs with elevs(j), so the two datasets must share
                                ' order and length. A name that is not found (-1) is skipped.
                                For j = 0 To names.Count - 1
                                    Dim ic_index = icPoints.GetFeatureByName(names(j))
                                    If ic_index <> -1 Then
                                        If icPoints.GetSAD2Name(ic_index) = faName Then
                                            point_cell_elevs.Add(New MeshFV2D.PointCellElev(icPoints.Point(ic_index).PointM, icPoints.GetCellIndex(ic_index), elevs(j)))
                                        End If
                                    End If
                                Next
                                ' An area with no matched points, or one for which no elevations
                                ' are computed, gets no dataset.
                                If point_cell_elevs.Count > 0 Then
                                    Dim elev_ic = mesh.ComputeInitialElevations(geom, point_cell_elevs)
                                    If elev_ic IsNot Nothing Then
                                        tws.WriteArray($"{IC_group}/2D Flow Areas/{faName}", elev_ic)
                                    End If
                                End If
                            Next
                        End If

                End Select

            End If
        End Using

        ' Success is stamped only after every step has passed. The "LAYER=COMPLETE" message and
        ' 100% progress follow it.
        WriteMetaAttributes(complete:=True)
        prog.ReportMessage("LAYER=COMPLETE", MessageType.Info)
        prog.ReportProgress(100)
        Return True
    End Function

    ''' <summary>
    ''' Reads the flag written by WriteMetaAttributes. A missing file or a read exception gives
    ''' False.
    ''' </summary>
    Public Shared Function EventFileComplete(hdfFilename As String) As Boolean
        If Not Paths.FileExistsLong(hdfFilename) Then Return False
        Try
            Dim CompletedBool As String = ""
            Using hdf5_reader As New H5Reader(hdfFilename)
                If hdf5_reader.ExistsAsAttribute(sEventConditions, sEventCompletedAttribute) Then
                    hdf5_reader.ReadAttributeScalar(sEventConditions, sEventCompletedAttribute, CompletedBool)
                End If
            End Using
            Return Utility.General.StringToBoolean(CompletedBool)
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Both attributes are rewritten on every call, so the timestamp also records failed runs.
    ''' </summary>
    Private Sub WriteMetaAttributes(complete As Boolean)
        Using hdf5_writer As New H5Writer(SourceFilename)
            hdf5_writer.WriteAttribute(sEventConditions, sEventCompletedAttribute, Utility.General.BooleanToString(complete))
            hdf5_writer.WriteAttribute(sEventConditions, sEventProcessedTimestamp, System.DateTime.Now.ToString)
        End Using
    End Sub


    ''' <summary>
    ''' Draws nothing itself; the child layers do their own drawing.
    ''' </summary>
    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
    End Sub

    ''' <summary>
    ''' The plan list is rebuilt each time the menu loads. "None" clears the window, and each
    ''' associated plan appears under its title.
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        Dim cms = Me.ContextMenuStrip

        If Not IsResult Then
            Dim cTimeSub = New ToolStripMenuItem("Change Active Time-Window")
            cms.Items.Add(cTimeSub)
            cTimeSub.DropDownItems.Add("None", Nothing, Sub(ob, ev) ChangeActivePlanForVisualization(Nothing))
            For Each ps In GetAssociatedPlans()
                Dim label = ps.Title
                ' The lambda captures this iteration's plan, so each item selects its own plan.
                cTimeSub.DropDownItems.Add(label, Nothing, Sub(ob, ev) ChangeActivePlanForVisualization(ps))
            Next
        End If

    End Sub

    ''' <summary>
    ''' The title is the results name when results are attached, otherwise the layer name. Plot
    ''' items appear only for layers that are checked on.
    ''' </summary>
    Public Overrides Sub RightClickContextMenuStripItems(row As Integer, col As Integer, point As PointM, nearDistance As Double, cms As ContextMenuStrip)
        MyBase.RightClickContextMenuStripItems(row, col, point, nearDistance, cms)

        If IsResult Then
            cms.AddTitle(Results.Name)
        Else
            cms.AddTitle(Name)
        End If
        If PrecipLayer IsNot Nothing Then
            If TryCast(PrecipLayer, Layer).Checked Then
                cms.Items.Add(New ToolStripMenuItem("  Plot Precipitation", Nothing, Sub(ob, ev)
                                                                                         Dim rs = PrecipLayer.Resampler
                                                                                         If rs Is Nothing Then
                                                                                             MessageBox.Show("Resampler not implemented yet.")
                                                                                             Exit Sub
                                                                                         End If
                                                                                         Dim lengthunits As String = SharedData.SmallLengthUnits
                                                                                         Dim pt = Converter.Convert(point)
                                                                                         ' Samples the rate series at the clicked point and
                                                                                         ' converts it to per-period totals. The first entry
                                                                                         ' is dropped before charting.
                                                                                         Dim ts As TimeSeries = rs.SampleRateTimeSeries(pt).ConvertToPeriodCumulative(Nothing)
                                                                                         Dim plotPrecip As New PlotTimeSeries("Precipitation", SharedData.RasMapper)
                                                                                         Dim ts_times = ts.Times.Skip(1).ToList
                                                                                         Dim ts_values = ts.Values.Skip(1).ToList
                                                                                         ' Cleanup any negative or zero values so the log charts will render them correctly
                                                                                         For i = ts_values.Count - 1 To 0 Step -1
                                                                                             If ts_values(i) < 0 Then
                                                                                                 ts_values.RemoveAt(i)
                                                                                                 ts_times.RemoveAt(i)
                                                                                             ElseIf ts_values(i) = 0 Then
                                                                                                 ts_values(i) = 1.0E-13
                                                                                             End If
                                                                                         Next

                                                                                         ' We have to remove the initial 0 depth time as the log axis will cause a break in charting of depths
                                                                                         plotPrecip.SetColumnSeries("Precipitation", "Precipitation", lengthunits, ts_times.ToArray, ts_values.ToArray)
                                                                                         plotPrecip.Show()
                                                                                     End Sub))
            End If

        End If
        If WindLayer IsNot Nothing Then
            If TryCast(WindLayer, Layer).Checked Then
                cms.Items.Add("  Plot Wind", Nothing, Sub(ob, ev)
                                                          Dim v As Single() = Nothing
                                                          Dim w As Single() = Nothing
                                                          Dim t As DateTime() = Nothing
                                                          ' point is the location captured when the menu
                                                          ' opened. v holds magnitudes, w holds directions,
                                                          ' and t holds their shared times.
                                                          If Not WindLayer.GetWindTimeSeries(point, v, w, t) Then
                                                              MessageBox.Show("Could not find wind data at this location.")
                                                              Exit Sub
                                                          End If

                                                          ' -9999 markers become 0 in both series before
                                                          ' plotting.
                                                          ReplaceValue(v, -9999.0F, 0.0F)
                                                          ReplaceValue(w, -9999.0F, 0.0F)

                                                          Dim plotVel As New PlotTimeSeries("Wind Magnitude", SharedData.RasMapper)
                                                          plotVel.SetTimeSeries("Wind Magnitude", "Magnitude", SharedData.ShortVelocityUnits, t, v)
                                                          plotVel.Show()

                                                          Dim plotDir As New PlotTimeSeries("Wind Direction", SharedData.RasMapper)
                                                          plotDir.SetTimeSeries("Wind Direction", "Wind Source Direction: 0 from the North", "Degrees Clockwise from North", t, w)
                                                          plotDir.Show()

                                                      End Sub)
            End If

        End If

    End Sub


#Region "Streamable"
    ''' <summary>
    ''' Only the file name is streamed. StreamIn restores it without loading data or creating
    ''' children.
    ''' </summary>
    Public Sub StreamOut(ByVal bw As IO.BinaryWriter) Implements IStreamableObject.StreamOut
        Pipe.WriteString(bw, SourceFilename)
    End Sub

    Public Sub StreamIn(ByVal br As IO.BinaryReader) Implements IStreamableObject.StreamIn
        SourceFilename = Pipe.ReadString(br)
    End Sub
#End Region

End Class
