' Builds OxyPlot windows that show values along a polyline or over time: result map values,
' terrain profiles, river and cross-section profiles, face flow, rating curves, accumulated volume
' and structure profiles. Most public entry points follow one pattern. They build a "computer"
' closure that returns OxyPlottables, invoke it once to seed a PlotTimeSeries, then hand the same
' closure to SetUpdater together with subscribe and unsubscribe actions for the animation timestep
' or feature edits. Terrain profiles are cached per TerrainLayer in a Dictionary that
' GetTRIntersections fills through ByRef parameters, so one profile serves every map on the same
' terrain. The flow plots all go through ComputeFlowVolumeTimeSeries_NEW, which returns one list
' entry per result, in result order.
Imports CloneTools
Imports HydraulicPropertyUtility
Imports OxyPlot
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Mapping
Imports RASMapperLib.XSSectionUnderSide
Imports RasMapperLib.CoordinateSystemUtils

Namespace Oxy
    Public Class LinePlotter
        Inherits OxyMethods

        ''' <summary>
        ''' Plots the values of each given results map along the polyline, one series per map, and
        ''' adds terrain profiles when any map is an elevation map. The plot is refreshed through
        ''' lineComputer whenever the animation timestep changes.
        ''' </summary>
        Public Shared Sub PlotGeneric(pline As Polyline, maps As List(Of RASResultsMap), plotTitle As String)
            If maps.IsNullOrEmpty Then
                Return
            End If

            ' Removes points that repeat within 0.01 in X and Y before any stationing is computed,
            ' so zero-length segments do not reach the profile and pixel mapping.
            pline = pline.DedupeXY(0.01F)
            ' The value axis takes its unit from the first map only, so every map in the list
            ' shares that label.
            Dim units As String = maps.First.Units

            Dim trDict As Dictionary(Of TerrainLayer, Profile) = Nothing
            Dim terrainSeries As New List(Of OxyPlot.Series.Series)
            ' trDict starts as Nothing and is created and filled inside GetTRIntersections through
            ' the ByRef chain, so it is only usable after this call returns.
            Dim lineComputer = GetLineComputer(pline, maps, trDict)
            ' The first invocation seeds the plot; later invocations come from the plotter's
            ' updater.
            Dim plm = lineComputer.Invoke

            Dim lines = plm.Series
            ' trDict can still be Nothing if no map's computer got as far as intersecting a
            ' terrain, for example when none of the geometries is a result file with terrain.
            If maps.Any(Function(mp) mp.MapType = MapTypes.Elevation) AndAlso trDict IsNot Nothing Then
                Dim terrainColorUsage = 0

                For Each dkv In trDict
                    Dim terr = dkv.Key
                    Dim prof = dkv.Value
                    ' Wraps the color index back to the start, so with three terrain colors a
                    ' fourth terrain reuses the first color.
                    If terrainColorUsage = TerrainColors.Count Then terrainColorUsage = 0
                    terrainSeries.Add(GetLineSeries("'" & terr.Name & "' Profile", SharedData.LengthUnits, SharedData.LengthUnits, trDict(terr), TerrainColors(terrainColorUsage), False))
                    terrainColorUsage += 1
                Next
            End If
            ' Terrain series are added after the map series, so the map series stay first in the
            ' series order.
            lines.AddRange(terrainSeries)

            Dim plotter As New PlotTimeSeries(plotTitle, SharedData.RasMapper)
            plotter.SetMultiSeries("Station", SharedData.LengthUnits, "Value", units, lines, True)
            ' terrainSeries is passed apart from lineComputer because the computer returns only
            ' map series; the terrain profiles come from the precomputed trDict and are never
            ' recomputed.
            plotter.SetUpdater(lineComputer, RMAnimateSub(), RMAnimateUnSub(), terrainSeries)
            plotter.Show()
        End Sub

        ''' <summary>
        ''' Plots static terrain profiles along the polyline, one series per terrain that gives a
        ''' non-empty profile, with no updater attached.
        ''' </summary>
        Public Shared Sub PlotTerrain(pline As Polyline, terrains As List(Of TerrainLayer), plotTitle As String)
            If terrains.IsNullOrEmpty Then
                Return
            End If

            Dim colorKeys As New List(Of String)
            Dim profs As New List(Of Point2DCollection)

            For Each terr In terrains
                ' Terrains that give an empty profile, for example ones that do not cover the
                ' line, are dropped here so names and profiles stay paired index by index.
                Dim prof = terr.ComputeProfile(pline, 0.001F)
                If prof.Count > 0 Then
                    colorKeys.Add(terr.Name)
                    profs.Add(prof)
                End If
            Next

            ' When no terrain gives a profile, no window is opened at all.
            If profs.Count > 0 Then
                Dim plotter = New PlotTimeSeries(plotTitle, SharedData.RasMapper)
                ' Colors are sampled from TerrainColors, one per profile.
                plotter.SetMultiProfileSeries(colorKeys, "Station", SharedData.LengthUnits, "Elevation", SharedData.LengthUnits, profs, TerrainColors.SampleWithoutReplacement(profs.Count))
                plotter.Show()
            End If
        End Sub

        ''' <summary>
        ''' Opens a plot whose data comes from getData and hands back, through updateDataSource, an
        ''' action the caller can run to make the plotter refresh from getData again.
        ''' </summary>
        Public Shared Function LaunchUpdateablePlotter(getData As Func(Of PlotDataPayload),
                                                       plotTitle As String,
                                                       ByRef updateDataSource As Action,
                                                       Optional ByVal profileColors As List(Of OxyColor) = Nothing,
                                                       Optional ByVal pointColors As List(Of OxyColor) = Nothing) As PlotTimeSeries

            ' A Nothing getData is replaced by a function returning Nothing, so the computer below
            ' returns Nothing and the plot opens without series instead of failing on the invoke.
            If getData Is Nothing Then getData = Function() Nothing

            Dim units = SharedData.LengthUnits
            ' Each invocation reads a fresh payload and turns its named profiles into line series
            ' and its named point lists into point series; profiles and points keep separate color
            ' cycles, both restarting at index 0.
            Dim plotComputer As Func(Of OxyPlottables) =
                Function()

                    Dim plotSeries As New List(Of OxyPlot.Series.Series)
                    Dim data = getData.Invoke

                    '*** Plot Profile Data
                    Dim colorIndex As Integer = 0
                    ' A Nothing payload makes the whole computer return Nothing rather than an
                    ' empty OxyPlottables.
                    If data Is Nothing Then
                        Return Nothing
                    End If
                    ' profileColors is a captured parameter, so the fallback assigned here
                    ' persists for every later invocation of this closure.
                    If profileColors Is Nothing Then
                        profileColors = TerrainColors
                    End If
                    Dim profs = data.Profiles
                    If Not profs.IsNullOrEmpty Then

                        For Each dkv In profs
                            Dim profName = dkv.Key
                            Dim prof = dkv.Value

                            '** Plot!
                            If colorIndex = profileColors.Count Then colorIndex = 0
                            plotSeries.Add(GetLineSeries(profName, SharedData.LengthUnits, SharedData.LengthUnits, prof, profileColors.Item(colorIndex), False))
                            colorIndex += 1
                        Next
                    End If

                    '*** Plot Point Data
                    colorIndex = 0
                    ' An empty point color list falls back to Colors as well as a Nothing one.
                    If pointColors.IsNullOrEmpty Then
                        pointColors = Colors
                    End If
                    Dim points = data.Points
                    If Not points.IsNullOrEmpty Then

                        For Each dkv In points
                            Dim pointListName = dkv.Key
                            Dim pointList = dkv.Value

                            '** Plot!
                            If colorIndex = pointColors.Count Then colorIndex = 0
                            plotSeries.Add(GetPointSeries(pointListName, pointList, pointColors(colorIndex)))
                            colorIndex += 1
                        Next
                    End If

                    Return New OxyPlottables(plotSeries)
                End Function


            ' The null-conditional covers the Nothing payload case, leaving lines as Nothing.
            Dim lines As List(Of OxyPlot.Series.Series) = plotComputer.Invoke?.Series

            Dim plotter = New PlotTimeSeries(plotTitle, SharedData.RasMapper)
            plotter.SetMultiSeries("Station", SharedData.LengthUnits, "Value", units, lines, True)
            ' Axis bounds are not kept on update, so each refresh can rescale to the new data.
            plotter.MaintainAxisBoundsOnUpdate(False)
            plotter.SetUpdater(plotComputer)

            ' Wrapping RefreshDataSource in an Action lets the caller trigger a refresh without
            ' holding the plotter.
            Dim persistUpdater As New Action(
                Sub()
                    plotter.RefreshDataSource()
                End Sub)

            updateDataSource = persistUpdater
            plotter.Show()

            Return plotter
        End Function

        ''' <summary>
        ''' Opens an updatable plot that, on each refresh, profiles every given terrain along each
        ''' named polyline and adds the named profiles and point lists from the other two getters.
        ''' </summary>
        Public Shared Function LaunchTerrainsPolylineUpdateable(getPolylines As Func(Of List(Of KeyValuePair(Of String, Polyline))),
                                                                getProfiles As Func(Of List(Of KeyValuePair(Of String, Profile))),
                                                                getPoints As Func(Of List(Of KeyValuePair(Of String, List(Of PointM)))),
                                                                trs As List(Of TerrainLayer), plotTitle As String) As PlotTimeSeries

            '*** Validate Inputs
            If trs Is Nothing Then trs = New List(Of TerrainLayer)
            ' Missing getters are replaced by functions returning Nothing, which the IsNullOrEmpty
            ' checks below skip.
            If getPolylines Is Nothing Then getPolylines = Function() Nothing
            If getProfiles Is Nothing Then getProfiles = Function() Nothing
            If getPoints Is Nothing Then getPoints = Function() Nothing

            ' Duplicate terrains are removed so each terrain is profiled once per polyline.
            trs = trs.Distinct.ToList

            '*** Plotter Configuration
            Dim units = SharedData.LengthUnits
            ' One color counter, cUse, runs through terrain, profile and point series in that
            ' order, so colors keep cycling across all three groups instead of restarting for
            ' each.
            Dim plotComputer As Func(Of OxyPlottables) =
                Function()

                    Dim terrainSeries As New List(Of OxyPlot.Series.Series)
                    Dim cUse As Integer = 0

                    '*** Add Terrain Series
                    Dim terrainPolys = getPolylines.Invoke
                    If Not terrainPolys.IsNullOrEmpty Then

                        For Each dkv In terrainPolys
                            Dim polyName = dkv.Key
                            Dim poly = dkv.Value
                            ' A new dictionary per polyline and per invocation forces
                            ' GetTRIntersections to compute a fresh profile, so edits to a
                            ' polyline show on the next refresh.
                            Dim trDict As New Dictionary(Of TerrainLayer, Profile)
                            For Each tr In trs
                                GetTRIntersections(tr, poly, trDict)
                            Next

                            For Each trP In trDict
                                Dim tr = trP.Key
                                Dim prof = trP.Value
                                If cUse = TerrainColors.Count Then cUse = 0
                                ' The series name combines the quoted terrain name and the
                                ' polyline key, so one terrain crossed by two polylines gives two
                                ' distinguishable series.
                                terrainSeries.Add(GetLineSeries(tr.Name.InSingleQuotes & " Profile " & polyName, SharedData.LengthUnits, SharedData.LengthUnits, trDict(tr), TerrainColors.Item(cUse), False))
                                cUse += 1
                            Next
                        Next
                    End If

                    '*** Add Profiles
                    Dim profs = getProfiles.Invoke
                    If Not profs.IsNullOrEmpty Then

                        For Each dkv In profs
                            Dim profName = dkv.Key
                            Dim prof = dkv.Value

                            '** Plot!
                            If cUse = TerrainColors.Count Then cUse = 0
                            terrainSeries.Add(GetLineSeries(profName, SharedData.LengthUnits, SharedData.LengthUnits, prof, TerrainColors(cUse), False))
                            cUse += 1
                        Next
                    End If

                    '*** Add Points
                    Dim pointsList = getPoints.Invoke
                    If Not pointsList.IsNullOrEmpty Then

                        For Each skv In pointsList
                            Dim name = skv.Key
                            Dim pts = skv.Value

                            If cUse = TerrainColors.Count Then cUse = 0
                            terrainSeries.Add(GetPointSeries(name, pts, TerrainColors(cUse)))
                            cUse += 1
                        Next
                    End If

                    Return New OxyPlottables(terrainSeries)

                End Function

            ' No null-conditional is needed here because this computer always returns an
            ' OxyPlottables, even an empty one.
            Dim lines As List(Of OxyPlot.Series.Series) = plotComputer.Invoke.Series

            Dim plotter = New PlotTimeSeries(plotTitle, SharedData.RasMapper)
            plotter.SetMultiSeries("Station", SharedData.LengthUnits, "Value", units, lines, True)
            plotter.MaintainAxisBoundsOnUpdate(False)
            plotter.SetUpdater(plotComputer)
            plotter.Show()
            Return plotter
        End Function

#Region "View-Based Show Handler"

        ''' <summary>
        ''' Returns an action that subscribes a handler to FeatureChanged on the editor's active
        ''' layer. When there is no RasMapper, no editor, or the editor is not a FeatureEditor, it
        ''' returns an action that does nothing.
        ''' </summary>
        Private Shared Function FEChangedSub() As Action(Of EventHandler(Of FeatureChangedEventArgs))
            If SharedData.RasMapper Is Nothing OrElse SharedData.RasMapper.Editor Is Nothing OrElse Not TypeOf SharedData.RasMapper.Editor Is FeatureEditor Then
                Return Sub(ev)
                       End Sub
            End If
            Return Sub(ev)
                       ' The active layer is looked up when the action runs, not when it is
                       ' created.
                       Dim fl = SharedData.RasMapper?.Editor?.ActiveLayer
                       If fl Is Nothing Then Return
                       AddHandler fl.FeatureChanged, ev
                   End Sub
        End Function

        ''' <summary>
        ''' Mirror of FEChangedSub, removing the handler from whichever layer is active when the
        ''' action runs.
        ''' </summary>
        Private Shared Function FEChangedUnSub() As Action(Of EventHandler(Of FeatureChangedEventArgs))
            If SharedData.RasMapper Is Nothing OrElse SharedData.RasMapper.Editor Is Nothing OrElse Not TypeOf SharedData.RasMapper.Editor Is FeatureEditor Then
                Return Sub(ev)
                       End Sub
            End If
            Return Sub(ev)
                       Dim fl = SharedData.RasMapper?.Editor?.ActiveLayer
                       If fl Is Nothing Then Return
                       RemoveHandler fl.FeatureChanged, ev
                   End Sub
        End Function

        ''' <summary>
        ''' Hands the plotter a way to hook the RasMapper animation timestep event, which drives
        ''' refreshes of time-dependent plots.
        ''' </summary>
        Private Shared Function RMAnimateSub() As Action(Of EventHandler(Of EventArgs))
            Return Sub(ev) AddHandler SharedData.RasMapper.AnimationTimestepChanged, ev
        End Function

        Private Shared Function RMAnimateUnSub() As Action(Of EventHandler(Of EventArgs))
            Return Sub(ev) RemoveHandler SharedData.RasMapper.AnimationTimestepChanged, ev
        End Function
#End Region

        ''' <summary>
        ''' Yields a plot of the WSEL of the given result map against another resultsmap
        ''' </summary>
        Public Shared Sub LaunchWSELAgainstOther(pline As Polyline, resMap As RASResultsMap, otherMapType As MapTypes, plotTitle As String)
            ' Deduplicates points within 0.01 for the same reason as PlotGeneric.
            pline = pline.DedupeXY(0.01F)

            Dim units = SharedData.LengthUnits

            '*** Compute main lines
            Dim trDict As Dictionary(Of TerrainLayer, Profile) = Nothing
            Dim terrainSeries As New List(Of OxyPlot.Series.Series)
            ' trDict is filled by this call through GetTRIntersections, which runs before a
            ' computer can be returned, so a non-Nothing lineComputer means trDict is set for the
            ' loop below.
            Dim lineComputer = GetWSELAgainstOtherComputer(pline, resMap, otherMapType, trDict)
            ' Nothing here means the geometry is not a usable result with terrain, or the line
            ' could not be mapped, so no window is opened.
            If lineComputer Is Nothing Then Return
            Dim plm = lineComputer.Invoke

            '*** Add Terrain Plot
            Dim terrainColorUsage = 0
            For Each dkv In trDict
                Dim terr = dkv.Key
                Dim prof = dkv.Value
                If terrainColorUsage = TerrainColors.Count Then terrainColorUsage = 0
                terrainSeries.Add(GetLineSeries("'" & terr.Name & "' Profile", SharedData.LengthUnits, SharedData.LengthUnits, trDict(terr), TerrainColors(terrainColorUsage), False))
                terrainColorUsage += 1
            Next

            '*** Dump Series
            Dim lines As New List(Of OxyPlot.Series.Series)
            lines.AddRange(plm.Series)
            lines.AddRange(terrainSeries)

            '*** Add to Plot
            Dim plotter As New PlotTimeSeries(plotTitle, SharedData.RasMapper)
            plotter.SetMultiSeries("Station", SharedData.LengthUnits, "Value", units, lines, True)
            ' The colored annotations under the WSEL line come from the computer, not from a
            ' separate series.
            plotter.AddAnnotations(plm.Annotations)
            plotter.SetUpdater(lineComputer, RMAnimateSub(), RMAnimateUnSub(), terrainSeries)
            plotter.Show()
        End Sub

        ''' <summary>
        ''' Builds a computer that plots the result's water surface elevation along the line and
        ''' colors the space beneath it by the values of otherMapType at the same stations.
        ''' </summary>
        Private Shared Function GetWSELAgainstOtherComputer(pline As Polyline,
                                                            resMap As RASResultsMap,
                                                            otherMapType As MapTypes,
                                                            ByRef trDict As Dictionary(Of TerrainLayer, Profile)) As Func(Of OxyPlottables)

            Dim res = resMap.Results
            ' Both map types are computed on the same mapped points, so WSEL values and the other
            ' map's values line up index by index.
            Dim computers = ResultMultiLineComputer(res.Geometry, pline, trDict, MapTypes.Elevation, otherMapType)
            If computers Is Nothing OrElse computers.Item1 Is Nothing OrElse computers.Item2 Is Nothing Then Return Nothing

            '*** Use the fill of the other map if it exists
            Dim fill As SurfaceFill = Nothing
            ' The fill is taken once when the computer is built; later changes to the other map's
            ' surface fill do not reach an open plot.
            Dim otherMap = res.FindAllMaps.FirstOrDefault(Function(m) m.MapType = otherMapType)
            If otherMap Is Nothing Then
                ' With no map of the other type in the result, the default fill for Velocity is
                ' used, whatever otherMapType is.
                fill = MapTypes.Velocity.DefaultSurfaceFill
            Else
                fill = otherMap.SurfaceFill
            End If

            Return Function()
                       Dim wselData = computers.Item1.Invoke
                       Dim otherData = computers.Item2.Invoke
                       ' A missing array from either computer, for example when no profile index
                       ' matches, makes this invocation return Nothing.
                       If wselData.MapValues Is Nothing OrElse wselData.Stationing Is Nothing OrElse wselData.TerrainElevations Is Nothing Then Return Nothing
                       If otherData.MapValues Is Nothing Then Return Nothing

                       Dim seriesName = res.PlanShortID & " '" & resMap.ProfileName & "'"
                       Dim annotations As New List(Of OxyPlot.Annotations.Annotation)
                       Dim wselSeries = GetLineSeries(seriesName, SharedData.LengthUnits, SharedData.LengthUnits, wselData.Stationing, wselData.MapValues, OxyColors.Blue, True)
                       ' The annotations are colored by otherData values through the fill and
                       ' bounded below by the terrain elevations at the same stations.
                       annotations.AddRange(GetColorUnderAnnotations(wselSeries, otherData.MapValues, wselData.TerrainElevations, fill))
                       Return New OxyPlottables({wselSeries}.ToList, annotations.ToList)
                   End Function
        End Function

        ''' <summary>
        ''' Builds one computer per map up front and returns a closure that invokes them all and
        ''' returns one line series per map with usable data.
        ''' </summary>
        Private Shared Function GetLineComputer(pline As Polyline,
                                                maps As List(Of RASResultsMap),
                                                ByRef trDict As Dictionary(Of TerrainLayer, Profile)) As Func(Of OxyPlottables)

            ' mapColors, computers and maps are kept index-aligned; a map whose computer is
            ' Nothing still gets a color slot, so its neighbours keep their colors.
            Dim mapColors As New List(Of OxyColor)
            Dim colorIndex As Integer = 0
            Dim computers As New List(Of Func(Of LineComputeData))

            For Each map In maps
                ' All maps share trDict, so maps on the same terrain reuse one profile: three maps
                ' over one terrain leave one dictionary entry.
                computers.Add(ResultLineComputer(map.Results.Geometry, pline, trDict, map))
                mapColors.Add(Colors(colorIndex))
                colorIndex += 1
                ' Colors cycle by map position, so with ten colors the eleventh map takes the
                ' first color again.
                If colorIndex = Colors.Count Then colorIndex = 0
            Next

            Return Function()
                       Dim lines As New List(Of OxyPlot.Series.Series)
                       For mapNum = 0 To maps.Count - 1
                           Dim resMap = maps(mapNum)
                           Dim computer = computers(mapNum)
                           Dim mapColor = mapColors(mapNum)
                           If computer Is Nothing Then Continue For

                           Dim data = computer.Invoke
                           ' Maps with incomplete data, such as a profile name not found in the
                           ' results, are skipped for this refresh only and can reappear on the
                           ' next.
                           If data.MapValues Is Nothing OrElse data.Stationing Is Nothing OrElse data.TerrainElevations Is Nothing Then Continue For

                           Dim seriesName = resMap.Results.PlanShortID
                           ' The profile name is appended only for map types that carry a profile.
                           If resMap.MapType.HasProfile Then
                               seriesName = seriesName & " '" & resMap.ProfileName & "'"
                           End If
                           lines.Add(GetLineSeries(seriesName, SharedData.LengthUnits, resMap.Units, data.Stationing, data.MapValues, mapColor, True))
                       Next
                       Return New OxyPlottables(lines)
                   End Function
        End Function

        ''' <summary>
        ''' Builds a computer for a set of discrete points instead of a polyline, using the points'
        ''' own stations and terrain elevations at those points.
        ''' </summary>
        Private Shared Function ResultPointComputer(geo As RASGeometry, points As PointMs, map As RASResultsMap) As Func(Of LineComputeData)
            If points.IsNullOrEmpty Then Return Nothing

            Dim res As RASResults = Nothing
            Dim tr As TerrainLayer = Nothing
            ' PreparePlotting fills res and tr; a False result means the geometry cannot be
            ' plotted.
            If Not PreparePlotting(geo, res, tr) Then Return Nothing

            Dim computePts As New RASGeometryMapPoints(geo)
            computePts.ComputeForPoints(points, False, Nothing)
            Return ComputeHelper(tr.ComputePointElevations(points), points.ToStations, computePts, res, map)
        End Function

        ''' <summary>
        ''' Maps the polyline onto the geometry's computation points, with extra break points where
        ''' the line meets terrain profile stations, and returns a computer for the given map's
        ''' values at those points.
        ''' </summary>
        Private Shared Function ResultLineComputer(geo As RASGeometry,
                                                   pline As Polyline,
                                                   ByRef terrainProfileDictionary As Dictionary(Of TerrainLayer, Profile),
                                                   map As RASResultsMap) As Func(Of LineComputeData)

            If pline Is Nothing OrElse pline.PointMCount = 0 Then Return Nothing

            Dim res As RASResults = Nothing
            Dim tr As TerrainLayer = Nothing
            If Not PreparePlotting(geo, res, tr) Then Return Nothing

            ' The terrain profile stations become points on the polyline, and MapPixels takes them
            ' as intersections.
            Dim trIntersections = GetTRIntersections(tr, pline, terrainProfileDictionary)
            Dim mappedPoints As List(Of PointOnPolyline) = Nothing
            ' In a geometry with a 2D mesh this limits segment length relative to cell size;
            ' otherwise it is NaN.
            Dim maxSegLength = AdvisedMaxSegLength(geo)
            ' mappedPoints is filled by MapPixels and gives the positions whose stations and
            ' terrain elevations make up the plotted arrays.
            Dim computePts = geo.MapPixels(pline, trIntersections, mappedPoints, maxSegLength)
            ' The code treats an InputCount of -1 as a failed mapping.
            If computePts.InputCount = -1 Then Return Nothing

            ' Stations and terrain elevations are computed once here and captured by the computer,
            ' so only map values are recomputed on refresh.
            Dim pts As New PointMs(mappedPoints.Select(Function(pop) pop.PointM))
            Return ComputeHelper(tr.ComputePointElevations(pts), pts.ToStations, computePts, res, map)
        End Function

        ''' <summary>
        ''' Same mapping as ResultLineComputer, but returns two computers over the same points for
        ''' two map types, so their outputs share stationing.
        ''' </summary>
        Private Shared Function ResultMultiLineComputer(geo As RASGeometry,
                                                        pline As Polyline,
                                                        ByRef terrainProfileDictionary As Dictionary(Of TerrainLayer, Profile),
                                                        mType1 As MapTypes,
                                                        mType2 As MapTypes) As Tuple(Of Func(Of LineComputeData), Func(Of LineComputeData))

            If pline Is Nothing OrElse pline.PointMCount = 0 Then Return Nothing

            Dim res As RASResults = Nothing
            Dim tr As TerrainLayer = Nothing
            If Not PreparePlotting(geo, res, tr) Then Return Nothing

            Dim trIntersections = GetTRIntersections(tr, pline, terrainProfileDictionary)
            Dim mappedPoints As List(Of PointOnPolyline) = Nothing
            Dim maxSegLength = AdvisedMaxSegLength(geo)
            Dim computePts = geo.MapPixels(pline, trIntersections, mappedPoints, maxSegLength)
            If computePts.InputCount = -1 Then Return Nothing

            Dim pts As New PointMs(mappedPoints.Select(Function(pop) pop.PointM))
            ' The terrain elevations are computed twice with the same inputs, once for each
            ' computer.
            Dim computer1 = ComputeHelper(tr.ComputePointElevations(pts), pts.ToStations, computePts, res, mType1)
            Dim computer2 = ComputeHelper(tr.ComputePointElevations(pts), pts.ToStations, computePts, res, mType2)
            Return New Tuple(Of Func(Of LineComputeData), Func(Of LineComputeData))(computer1, computer2)
        End Function

        ''' <summary>
        ''' Succeeds only for a result-file geometry with both results and a terrain; res and tr are
        ''' set as far as the checks got before any failure.
        ''' </summary>
        Private Shared Function PreparePlotting(geo As RASGeometry, ByRef res As RASResults, ByRef tr As TerrainLayer) As Boolean
            If Not geo.IsResultFile Then Return False
            res = geo.Results
            If res Is Nothing Then Return False
            tr = geo.Terrain
            If tr Is Nothing Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Returns the points on the polyline at each station of the terrain's profile, computing
        ''' and caching that profile on the first request for a terrain.
        ''' </summary>
        Private Shared Function GetTRIntersections(tr As TerrainLayer,
                                                   pline As Polyline,
                                                   ByRef terrainProfileDictionary As Dictionary(Of TerrainLayer, Profile)) As List(Of PointOnPolyline)

            ' Creating the dictionary here is what makes a Nothing dictionary passed in by the
            ' callers work.
            If terrainProfileDictionary Is Nothing Then terrainProfileDictionary = New Dictionary(Of TerrainLayer, Profile)

            If Not terrainProfileDictionary.ContainsKey(tr) Then
                Dim prof = tr.ComputeProfile(pline, 0.001F)
                ' Each profile point's X is a distance along the line, so a profile point at X =
                ' 250 becomes the polyline point 250 along the line.
                Dim intersections = prof.Select(Function(p2d) pline.PointAtDistance(p2d.X)).ToList
                terrainProfileDictionary.Add(tr, prof)
                Return intersections
            Else
                ' A cached profile is reused as it stands, so a polyline that changed since the
                ' profile was cached is not re-profiled for that dictionary.
                Return terrainProfileDictionary(tr).Select(Function(p2d) pline.PointAtDistance(p2d.X)).ToList
            End If
        End Function

        ''' <summary>
        ''' Builds a computer for one results map. Each invocation reads the map's profile name,
        ''' finds its index in the results and computes values at the mapped points using the shared
        ''' map cache of those results.
        ''' </summary>
        Private Shared Function ComputeHelper(trElevations As Single(),
                                              stationing As Single(),
                                              mps As RASGeometryMapPoints,
                                              res As RASResults,
                                              map As RASResultsMap) As Func(Of LineComputeData)

            Dim cache = SharedData.GetMapCache(res)
            Return Function()
                       Dim data As New LineComputeData
                       data.Stationing = stationing
                       data.TerrainElevations = trElevations

                       Dim profName = GetAppropriateProfileToPlot(map)
                       ' Returns the stationing and terrain without MapValues, which the callers
                       ' treat as nothing to plot.
                       If String.IsNullOrEmpty(profName) Then Return data

                       Dim pIndex = res.ProfileIndex(profName)
                       If pIndex = -1 Then Return data

                       Dim mapValues As Single() = Nothing
                       ' ComputeSwitch fills mapValues through its out parameter.
                       res.ComputeSwitch(map, mps, pIndex, trElevations, cache, mapValues, True)
                       data.MapValues = mapValues
                       Return data
                   End Function
        End Function

        ''' <summary>
        ''' Overload for a bare map type: it builds its own RASResultsMap and takes the profile from
        ''' the current RasMapper state, so each refresh follows the animation.
        ''' </summary>
        Private Shared Function ComputeHelper(trElevations As Single(),
                                              stationing As Single(),
                                              mps As RASGeometryMapPoints,
                                              res As RASResults,
                                              mt As MapTypes) As Func(Of LineComputeData)

            Dim map As New RASResultsMap(res, mt)
            Dim cache = SharedData.GetMapCache(res)
            Return Function()
                       Dim data As New LineComputeData
                       data.Stationing = stationing
                       data.TerrainElevations = trElevations

                       ' The profile name is read on every invocation, so moving through time
                       ' steps changes which profile is computed.
                       Dim profName = GetAppropriateProfileToPlot(res)
                       If String.IsNullOrEmpty(profName) Then Return data

                       Dim pIndex = res.ProfileIndex(profName)
                       If pIndex = -1 Then Return data

                       Dim mapValues As Single() = Nothing
                       res.ComputeSwitch(map, mps, pIndex, trElevations, cache, mapValues, True)
                       data.MapValues = mapValues
                       Return data
                   End Function
        End Function

#Region "River Profile Plotting"

        ''' <summary>
        ''' Plots a river reach profile: terrain along the centerline, the minimum elevation of the
        ''' cross sections, and a WSEL area for the current profile that refreshes with the
        ''' animation.
        ''' </summary>
        Public Shared Sub PlotRiverProfile(ByVal riv As RASRiver, ByVal rivID As Integer)
            '*** Collect Data from Layer and Prepare Data Containers for Computed Data
            Dim reachLine = riv.GetPolyline(rivID)
            Dim invertProfile As Profile = Nothing
            Dim xsIntersectionPoints As PointMs = Nothing

            Dim geo = riv.Geometry
            If geo Is Nothing Then Return
            ' GetInvertLine fills the cross section intersection points and the invert profile
            ' used by both the invert line and the WSEL computer.
            geo.GetInvertLine(rivID, xsIntersectionPoints, invertProfile)
            Dim lines As New List(Of OxyPlot.Series.Series)

            '*** Add Terrain Profile Line
            Dim tr = geo.Terrain
            ' Terrain is drawn only when all of its source files exist.
            If tr IsNot Nothing AndAlso tr.AllSourceFilesExist Then
                Dim trProf = tr.ComputeProfile(reachLine, 0.01F)
                If trProf IsNot Nothing AndAlso trProf.Count > 0 Then
                    lines.Add(GetLineSeries("'" & tr.Name & "' Centerline Elev.", SharedData.LengthUnits, SharedData.LengthUnits, trProf, OxyColors.Brown, False))
                End If
            End If

            ' Nothing when the geometry has no results, no intersection points or no terrain; the
            ' plot then shows only static lines and has no updater.
            Dim riverComputer = GetRiverWSELProfileComputer(geo, tr, xsIntersectionPoints, invertProfile)

            '*** Add XS Invert Line
            If invertProfile IsNot Nothing AndAlso invertProfile.Count > 0 Then
                Dim xbot As Single() = Nothing
                Dim ybot As Single() = Nothing
                invertProfile.GetXYVals(xbot, ybot)
                lines.Add(GetLineSeries("XS Minimum Elev.", SharedData.LengthUnits, SharedData.LengthUnits, xbot, ybot, OxyColors.Green, False))
            End If

            Dim rlines As New List(Of OxyPlot.Series.Series)

            '*** Add WSEL Profile
            If riverComputer IsNot Nothing Then
                Dim rplm = riverComputer.Invoke
                Dim rls = rplm.Series
                ' The WSEL series goes in only when it carries data, ahead of the static lines.
                If rls.ContainsData Then rlines.AddRange(rls)
            End If
            rlines.AddRange(lines)

            Dim plotter As New PlotTimeSeries("River Profile: " & riv.GetRivReachName(rivID), SharedData.RasMapper)
            plotter.SetStElevSeries(rlines)
            ' Only the static lines are handed to the updater, since the computer regenerates the
            ' WSEL series itself.
            If Not riverComputer Is Nothing Then plotter.SetUpdater(riverComputer, RMAnimateSub(), RMAnimateUnSub(), lines)
            plotter.Show()
        End Sub

        ''' <summary>
        ''' Falls back to "Max" when there is no RasMapper or the geometry has no results.
        ''' </summary>
        Private Shared Function GetAppropriateProfileToPlot(geo As RASGeometry) As String
            If SharedData.RasMapper Is Nothing Then Return "Max"
            Dim res = geo.Results
            If res Is Nothing Then Return "Max"
            Return GetAppropriateProfileToPlot(res)
        End Function

        ''' <summary>
        ''' Chooses the profile to plot: the profile name currently set in RasMapper if there is
        ''' one, otherwise the first profile name for steady hydraulics and "Max" for other results.
        ''' </summary>
        Private Shared Function GetAppropriateProfileToPlot(res As RASResults) As String
            If SharedData.RasMapper Is Nothing Then Return "Max"
            Dim controlMap = SharedData.RasMapper.GetCurrentAnimatingControlMap

            Dim defProfName As String
            If res.SteadyHydraulics Then
                '*** This is a steady run or perhaps that Profile Max thing
                defProfName = res.FirstProfileName
            Else
                defProfName = "Max"
            End If

            '*** If there is no controlMap, we need to look for the current control data
            Dim currentMapProfName = SharedData.RasMapper.GetCurrentProfileName
            ' For example, an unsteady result with no current profile name gives "Max", while a
            ' current name of any kind is used as is.
            If String.IsNullOrEmpty(currentMapProfName) Then
                '*** No current profile name, so fall back to the default profile
                Return defProfName
            Else
                Return currentMapProfName
            End If
        End Function

        ''' <summary>
        ''' A map-based plot always uses the map's own profile name, whatever the animation state.
        ''' </summary>
        Private Shared Function GetAppropriateProfileToPlot(map As RASResultsMap) As String
            Return map.ProfileName
        End Function

        ''' <summary>
        ''' Builds the WSEL computer for a river profile; compute points and terrain elevations at
        ''' the cross section intersections are prepared once and reused on every refresh.
        ''' </summary>
        Private Shared Function GetRiverWSELProfileComputer(geo As RASGeometry,
                                                            tr As TerrainLayer,
                                                            xsIntersectionPoints As PointMs,
                                                            xsInvertProfile As Profile) As Func(Of OxyPlottables)

            Dim res As RASResults = Nothing
            Dim wseMap As RASResultsMap = Nothing
            Dim computePts As RASGeometryMapPoints = Nothing
            Dim trElevations As Single() = Nothing

            '*** Get Result
            If Not geo.IsResultFile Then Return Nothing
            res = geo.Results
            If res Is Nothing Then Return Nothing
            ' Checked after the results so an empty set of intersection points also yields no
            ' computer.
            If xsIntersectionPoints.IsNullOrEmpty Then Return Nothing
            If tr Is Nothing Then Return Nothing

            computePts = New RASGeometryMapPoints(geo)
            Dim riverStations As Single() = Nothing
            Dim invertElevations As Single() = Nothing
            computePts.ComputeForPoints(xsIntersectionPoints, False)

            '*** Terrain Elevations
            trElevations = tr.ComputePointElevations(xsIntersectionPoints.ComputeExtent, xsIntersectionPoints)
            ' The invert profile provides the stations for the plot, so WSEL values are matched to
            ' invert points by index.
            xsInvertProfile.GetXYVals(riverStations, invertElevations)

            wseMap = New RASResultsMap(res, MapTypes.Elevation)
            Dim plotComputer As Func(Of OxyPlottables) =
                Function()
                    Dim wselProfile As Profile = Nothing

                    '*** Determine what to plot - we will default to the control file first if there is one - otherwise, for the time being, hard-code max
                    Dim profToPlot = GetAppropriateProfileToPlot(geo)
                    If String.IsNullOrEmpty(profToPlot) Then Return Nothing

                    '*** Attempt to Plot Generated Results
                    Dim pIndex = res.ProfileIndex(profToPlot)
                    If pIndex <> -1 Then
                        Dim wselValues As Single() = Nothing
                        ' Unlike the line computers, no map cache is passed here.
                        res.ComputeSwitch(wseMap, computePts, pIndex, trElevations, Nothing, wselValues, False)
                        wselProfile = xsIntersectionPoints.ToProfile(wselValues)
                        If wselProfile IsNot Nothing Then
                            For pN = 0 To wselProfile.Count - 1
                                ' Each WSEL point takes the X of the invert point with the same
                                ' index, so both series share river stations.
                                wselProfile(pN) = New Point2D(xsInvertProfile(pN).X, wselProfile(pN).Y)
                            Next
                        End If
                    End If

                    '*** Plot!
                    If wselProfile IsNot Nothing AndAlso wselProfile.Count > 0 Then
                        Dim wselStations As Single() = Nothing
                        Dim wselElevations As Single() = Nothing
                        wselProfile.GetXYVals(wselStations, wselElevations)
                        For pN = 0 To wselElevations.Count - 1
                            ' A WSEL value equal to -9999 is replaced by the invert elevation at
                            ' the same index, so the filled area has zero height there instead of
                            ' dropping to -9999.
                            If wselElevations(pN) = -9999 Then wselElevations(pN) = invertElevations(pN)
                        Next

                        Dim wselSeries As New List(Of OxyPlot.Series.Series)
                        ' The area series fills between the invert elevations and the WSEL
                        ' elevations at their stations.
                        wselSeries.Add(GetAreaSeries("WSEL '" & profToPlot & "' (" & res.Name & ")", riverStations, invertElevations, wselStations, wselElevations, OxyColors.Blue))
                        Return New OxyPlottables(wselSeries)
                    Else
                        ' An empty OxyPlottables, not Nothing, lets the plot show no WSEL without
                        ' breaking the caller.
                        Return New OxyPlottables
                    End If
                End Function

            Return plotComputer
        End Function

#End Region

#Region "Cross Section Profile Plotting"

        ''' <summary>
        ''' Plots one cross section: terrain along its line, the station-elevation profile shifted
        ''' to start at zero, deck lids, bank points, and a WSEL area that refreshes with the
        ''' animation.
        ''' </summary>
        Public Shared Sub PlotXSProfile(xs As RASXS, xsID As Integer)
            '*** Platform Data
            Dim reachLine = xs.GetPolyline(xsID)

            '*** Get Geo and Terrain
            Dim geo = xs.Geometry
            If geo Is Nothing Then Return
            Dim lines As New List(Of OxyPlot.Series.Series)

            '*** Add Terrain Profile Line
            Dim tr = geo.Terrain
            If tr IsNot Nothing AndAlso tr.AllSourceFilesExist Then
                Dim trProf = tr.ComputeProfile(reachLine, 0.01F)
                If trProf IsNot Nothing AndAlso trProf.Count > 0 Then
                    ' Terrain values are rounded to the configured horizontal and vertical decimal
                    ' places before plotting.
                    trProf.RoundData(SharedData.HorizontalDecimalPlaces, SharedData.VerticalDecimalPlaces)
                    lines.Add(GetLineSeries("'" & tr.Name & "' Elevations", SharedData.LengthUnits, SharedData.LengthUnits, trProf, OxyColors.Brown, False))
                End If
            End If

            Dim xsProf = xs.GetProfile(xsID)
            Dim deckProf = xs.GetDeckHighProperties(xsID)?.GetProfile
            Dim deckProf2 = xs.GetDeckLowProperties(xsID)?.GetProfile

            '*** Get XS Data
            Dim hasData As Boolean
            Dim wStations As Single() = Nothing
            Dim wElevations As Single() = Nothing
            If xsProf IsNot Nothing AndAlso xsProf.Count > 0 Then
                hasData = True
                ' The first station is saved before zeroing, so deck profiles and bank stations
                ' can get the same shift. For example, a profile starting at station 100 moves a
                ' left bank at 150 to 50.
                Dim shift = xsProf.First.X
                xsProf.AdjustToZeroStationing()
                xsProf.GetXYVals(wStations, wElevations)
                lines.Add(GetLineSeries("XS " & xs.GetRiverStationName(xsID), SharedData.LengthUnits, SharedData.LengthUnits, wStations, wElevations, OxyColors.Green, False))

                If deckProf.IsNullOrEmpty = False Then
                    ' Deck profiles are shifted by the same amount as the section so they line up
                    ' with it.
                    deckProf.AdjustStationing(-shift)
                    lines.Add(GetLineSeries("Deck Lid (High)", SharedData.LengthUnits, SharedData.LengthUnits, deckProf, OxyColors.Black, True))
                End If
                If deckProf2.IsNullOrEmpty = False Then
                    deckProf2.AdjustStationing(-shift)
                    lines.Add(GetLineSeries("Deck Lid (Low)", SharedData.LengthUnits, SharedData.LengthUnits, deckProf2, OxyColors.Black, True))
                End If

                '*** Add Bank Points
                Dim bankPts As New List(Of PointM)
                Dim lbStation = xs.GetLeftBankStation(xsID)
                Dim rbStation = xs.GetRightBankStation(xsID)

                If Not Single.IsNaN(lbStation) Then
                    lbStation -= shift
                    ' Bank stations outside the profile's range by more than 1 unit are left out;
                    ' inside that margin their elevation is interpolated from the profile.
                    If lbStation >= xsProf.MinX - 1 AndAlso lbStation <= xsProf.MaxX + 1 Then
                        bankPts.Add(New PointM(lbStation, xsProf.InterpolateY(lbStation)))
                    End If
                End If

                If Not Single.IsNaN(rbStation) Then
                    rbStation -= shift
                    If rbStation >= xsProf.MinX - 1 AndAlso rbStation <= xsProf.MaxX + 1 Then
                        bankPts.Add(New PointM(rbStation, xsProf.InterpolateY(rbStation)))
                    End If
                End If

                If bankPts.Count > 0 Then
                    lines.Add(GetPointSeries("Bank Points", bankPts, OxyColors.Red))
                End If
            Else
                hasData = False
            End If

            '*** Add Current WSEL
            Dim plotComputer As Func(Of OxyPlottables) =
                Function()
                    ' Results are read from the geometry on every invocation, not captured once.
                    Dim res = geo.Results
                    If res Is Nothing Then Return New OxyPlottables
                    ' With no cross section data the captured arrays stay Nothing and no WSEL is
                    ' drawn.
                    If wStations Is Nothing OrElse wElevations Is Nothing Then Return New OxyPlottables

                    Dim wselSeries As New List(Of OxyPlot.Series.Series)
                    Dim leftExtent As Single = Single.NaN
                    Dim rightExtent As Single = Single.NaN
                    Dim profToPlot = GetAppropriateProfileToPlot(geo)
                    ' TryGetWSEL gives NaN when no WSEL is available, and fills the left and right
                    ' extents that bound the filled area.
                    Dim wsel = xs.TryGetWSEL(xsID, profToPlot, True, leftExtent, rightExtent)
                    If Single.IsNaN(wsel) Then Return New OxyPlottables(wselSeries)

                    ' The fill is blue with alpha 128, so the section line shows through.
                    wselSeries.Add(GetWSELAreaSeries("WSEL '" & profToPlot & "' (" & res.Name & ")", wStations, wElevations, OxyColor.FromAColor(CByte(128), OxyColors.Blue), wsel, leftExtent, rightExtent))
                    Return New OxyPlottables(wselSeries)
                End Function
            Dim plm = plotComputer.Invoke
            Dim rls = plm.Series
            rls.AddRange(lines)

            Dim xsPlotTitle = "XS Profile: " & xs.GetRiverStationName(xsID)
            ' The title is marked when the cross section has no station-elevation data.
            If Not hasData Then xsPlotTitle &= " [NO DATA]"

            Dim plotter As New PlotTimeSeries(xsPlotTitle, SharedData.RasMapper)
            plotter.SetMultiSeries("Station", SharedData.LengthUnits, "Elevation", SharedData.LengthUnits, rls, True)
            plotter.SetUpdater(plotComputer, RMAnimateSub(), RMAnimateUnSub(), lines)
            plotter.Show()
        End Sub

        ''' <summary>
        ''' Gives the maximum segment length for pixel mapping: NaN when the geometry has no 2D
        ''' mesh, else the square root of the first mesh's CellAverageSize divided by five. A value
        ''' of 10000 gives 100 / 5 = 20.
        ''' </summary>
        Private Shared Function AdvisedMaxSegLength(geo As RASGeometry) As Double
            Dim maxLength As Double = Double.NaN

            '*** Address 2D plotting as well
            Dim d2fa = geo.D2FlowArea
            If d2fa Is Nothing OrElse d2fa.Meshes().Count = 0 Then
                maxLength = Double.NaN
            Else
                maxLength = Math.Sqrt(d2fa.Meshes.First.CellAverageSize) / 5
            End If
            Return maxLength
        End Function

#End Region

#Region "Flow Plotting"

        ''' <summary>
        ''' Plots flow over time across the polyline for each result, from post-processed data plus
        ''' 1D contributions, and adds a compute engine series when that one has any non-zero value.
        ''' </summary>
        Public Shared Sub PlotFlowTimeSeries(pline As Polyline, results As List(Of RASResults), plotTitle As String)
            Dim resultNames As New List(Of String)
            Dim resultTimes As New List(Of IList(Of Date))
            Dim resFlows As List(Of Single()) = Nothing
            Dim polylinesUsed As List(Of Polyline) = Nothing

            ' First pass: post-processed face flows plus 1D river flows; this pass also gives
            ' polylinesUsed for highlighting.
            ComputeFlowVolumeTimeSeries_NEW(pline, results, resFlows, , , polylinesUsed, True, False)
            Dim hasComputeEngineFlow = False
            Dim resFlowsComputeEngine As List(Of Single()) = Nothing
            ' Second pass: compute engine face flows for 2D only; hasComputeEngineFlow records
            ' whether any face flow came back.
            ComputeFlowVolumeTimeSeries_NEW(pline, results, resFlowsComputeEngine, , , , False, True, hasComputeEngineFlow)

            '*** Build Contributors
            Dim sumFlowCollec As New List(Of Single())

            For colNum = 0 To results.Count - 1
                Dim res = results(colNum)
                ' Both lists hold one entry per result in result order, so colNum indexes them
                ' directly.
                Dim resSingleFlow = resFlows(colNum) '*** Flows computed upon post Processed Data
                Dim resSingleFlowComputeEngine = resFlowsComputeEngine(colNum) '*** Flows computed by the compute engine at run time.
                ' A result without a post-processed series is skipped entirely, including its
                ' compute engine series.
                If resSingleFlow Is Nothing Then Continue For

                sumFlowCollec.Add(resSingleFlow)
                resultNames.Add(res.Name & " [Post Processed]")
                resultTimes.Add(res.ProfileDateTimes)

                ' The compute engine series is dropped when it is empty or all zeros, so results
                ' without engine face flows show only one line.
                If hasComputeEngineFlow AndAlso Not resSingleFlowComputeEngine Is Nothing AndAlso resSingleFlowComputeEngine.Length > 0 AndAlso resSingleFlowComputeEngine.Any(Function(v) v <> 0) Then
                    sumFlowCollec.Add(resSingleFlowComputeEngine)
                    resultNames.Add(res.Name & " [Compute Engine]")
                    resultTimes.Add(res.ProfileDateTimes)
                End If
            Next

            Dim plotter As New PlotTimeSeries(plotTitle, SharedData.RasMapper)
            plotter.SetMultiTimeSeries(resultNames, "Flow", SharedData.FlowUnits, resultTimes, sumFlowCollec)
            ' Activating the plot window highlights the faces and cross sections used in the flow
            ' sum.
            AddHandler plotter.Activated, Sub(ob, ev) SharedData.RASMapperHighlight(polylinesUsed)
            plotter.Show()
        End Sub

        ''' <summary>
        ''' Plots stage against flow for each result, using post-processed 2D face flows and face
        ''' water surface values.
        ''' </summary>
        Public Shared Sub PlotRatingCurveTimeSeries(pline As Polyline, results As List(Of RASResults), plotTitle As String)
            Dim resultNames As New List(Of String)
            Dim plotFlows As New List(Of Single())
            Dim plotStages As New List(Of Single())
            Dim resFlows As List(Of Single()) = Nothing
            Dim resElevs As List(Of Single()) = Nothing
            Dim polylinesUsed As List(Of Polyline) = Nothing

            ' resElevs receives the face water surface series, used as the stage.
            ComputeFlowVolumeTimeSeries_NEW(pline, results, resFlows, , resElevs, polylinesUsed, True, True)

            Dim sVal As Single = 1

            Dim flowUnits As String
            ' Only the flow axis label depends on the unit system here.
            If SharedData.Units = SharedData.EnumUnits.SIUnits Then flowUnits = "m^3/s" Else flowUnits = "CFS"

            '*** Build Contributors
            For rN = 0 To results.Count - 1
                Dim res = results(rN)
                Dim resFlow = resFlows(rN)
                Dim resStage = resElevs(rN)
                If resFlow Is Nothing OrElse resStage Is Nothing Then Continue For

                Dim fVals As New List(Of Single)
                Dim sVals As New List(Of Single)

                For pN = 0 To resFlow.Count - 1
                    Dim fVal = resFlow(pN)
                    Dim sVal2 = resStage(pN)
                    ' Pairs whose stage equals -9999 are dropped, so flow and stage arrays keep
                    ' the same length.
                    If sVal2 = -9999 Then Continue For

                    fVals.Add(fVal / sVal)
                    sVals.Add(sVal2)
                Next

                resFlow = fVals.ToArray
                resStage = sVals.ToArray
                plotFlows.Add(resFlow)
                plotStages.Add(resStage)
                resultNames.Add(res.Name)
            Next

            Dim plotter As New PlotTimeSeries(plotTitle, SharedData.RasMapper)
            plotter.SetMultiProfileSeries(resultNames, "Flow", flowUnits, "Stage", SharedData.LengthUnits, plotFlows, plotStages, Nothing)
            AddHandler plotter.Activated, Sub(ob, ev) SharedData.RASMapperHighlight(polylinesUsed)
            plotter.Show()
        End Sub

        ''' <summary>
        ''' Plots accumulated volume over time for each result, scaled into the displayed volume
        ''' unit, with the same post-processed and compute engine pairing as the flow plot.
        ''' </summary>
        Public Shared Sub PlotVolumeAccumulationTimeSeries(pline As Polyline, results As List(Of RASResults), plotTitle As String)
            Dim resultNames As New List(Of String)
            Dim resultTimes As New List(Of IList(Of Date))
            Dim resVolsAccum As List(Of Single()) = Nothing
            Dim resVolsAccum_ComputeAllocated As List(Of Single()) = Nothing
            Dim polylinesUsed As List(Of Polyline) = Nothing

            '*** Build Legend Label and Factor
            Dim sVal As Single
            Dim volLabel As String
            If SharedData.Units = SharedData.EnumUnits.SIUnits Then
                ' Values are divided by this factor; with the non-SI factor, 87120 plots as 2.
                sVal = 1000
                volLabel = "1000 m^3"
            Else
                sVal = 43560
                volLabel = "acre-ft"
            End If

            ' The post-processed pass includes 1D volumes; the compute engine pass below covers 2D
            ' only.
            ComputeFlowVolumeTimeSeries_NEW(pline, results, Nothing, resVolsAccum_ComputeAllocated, , polylinesUsed, True, False)
            Dim hasComputeEngineFlow = False
            ComputeFlowVolumeTimeSeries_NEW(pline, results, Nothing, resVolsAccum, , , False, True, hasComputeEngineFlow)

            '*** Build Contributors
            Dim sumFlowCollec As New List(Of Single())
            For rNum = 0 To results.Count - 1
                Dim res = results(rNum)
                Dim resVolAccum_ComputeAllocated = resVolsAccum_ComputeAllocated(rNum)
                Dim resVolAccumEngine = resVolsAccum(rNum)

                If resVolAccum_ComputeAllocated Is Nothing Then Continue For

                For pN = 0 To resVolAccum_ComputeAllocated.Count - 1
                    ' Scaling is done in place on the arrays returned by the compute call.
                    resVolAccum_ComputeAllocated(pN) /= sVal
                Next

                sumFlowCollec.Add(resVolAccum_ComputeAllocated)
                resultNames.Add(res.Name & " [Post Processed]")
                resultTimes.Add(res.ProfileDateTimes)

                ' As in the flow plot, an engine series that is empty or all zeros is left out.
                If hasComputeEngineFlow AndAlso Not resVolAccumEngine Is Nothing AndAlso resVolAccumEngine.Length > 0 AndAlso resVolAccumEngine.Any(Function(v) v <> 0) Then
                    For pN = 0 To resVolAccumEngine.Count - 1
                        resVolAccumEngine(pN) /= sVal
                    Next
                    sumFlowCollec.Add(resVolAccumEngine)
                    resultNames.Add(res.Name & " [Compute Engine]")
                    resultTimes.Add(res.ProfileDateTimes)
                End If
            Next

            Dim plotter As New PlotTimeSeries(plotTitle, SharedData.RasMapper)
            plotter.SetMultiTimeSeries(resultNames, "Volume", volLabel, resultTimes, sumFlowCollec)
            AddHandler plotter.Activated, Sub(ob, ev) SharedData.RASMapperHighlight(polylinesUsed)
            plotter.Show()
        End Sub

        ''' <summary>
        ''' Computes flow and volume time series for lines crossing 2D flow areas.
        ''' </summary>
        ''' <param name="pline">Polyline to traverse</param>
        ''' <param name="results">Results for which to compute.</param>
        ''' <param name="perResultInstFlowTimeSeries">Resulting flow time series, one per result.</param>
        ''' <param name="perResultVolumeAccumTimeSeries">Resulting volume time series, one per result.</param>
        ''' <param name="perResultFaceWaterSurfaceAvg">Resulting face water surface time series, one per result.</param>
        ''' <param name="polylinesUsed">Polylines of faces and XS considered.  Useful if you wish to highlight them.</param>
        ''' <param name="usePostProcessFaceMethod">Whether to compute face flows from post processed data or from the compute engine values.</param>
        ''' <param name="use2DOnly">Whether to skip the 1D river contributions.</param>
        ''' <param name="has2DContributions">Set when any 2D face flow was found.</param>
        Public Shared Sub ComputeFlowVolumeTimeSeries_NEW(pline As Polyline,
                                                           results As List(Of RASResults),
                                                           ByRef perResultInstFlowTimeSeries As List(Of Single()),
                                                           Optional ByRef perResultVolumeAccumTimeSeries As List(Of Single()) = Nothing,
                                                           Optional ByRef perResultFaceWaterSurfaceAvg As List(Of Single()) = Nothing,
                                                           Optional ByRef polylinesUsed As List(Of Polyline) = Nothing,
                                                           Optional ByVal usePostProcessFaceMethod As Boolean = True,
                                                           Optional ByVal use2DOnly As Boolean = False,
                                                           Optional ByRef has2DContributions As Boolean = False)

            ' Every output list is replaced with a new one, so earlier contents passed in by the
            ' caller are discarded.
            polylinesUsed = New List(Of Polyline)

            perResultInstFlowTimeSeries = New List(Of Single())
            perResultVolumeAccumTimeSeries = New List(Of Single())
            perResultFaceWaterSurfaceAvg = New List(Of Single())

            For Each res In results
                '*** Get RAS2DFlowArea
                Dim pFlowArea = res.Geometry.D2FlowArea

                ' A result with one profile or fewer, or with no 2D mesh, still gets a Nothing
                ' entry in the flow, volume and water surface lists, so those lists stay
                ' index-aligned with results; callers read them by result index and skip the
                ' Nothing entries.
                If res.ProfileCount <= 1 OrElse pFlowArea Is Nothing OrElse pFlowArea.MeshCount = 0 Then
                    perResultInstFlowTimeSeries.Add(Nothing)
                    perResultVolumeAccumTimeSeries.Add(Nothing)
                    perResultFaceWaterSurfaceAvg.Add(Nothing)
                    Continue For
                End If

                ' VB arrays are sized by upper bound, so five profiles give upper bound 4 and
                ' indices 0 to 4, one slot per profile.
                Dim resLen As Integer = res.ProfileCount - 1
                Dim perTSTotalFlow(resLen) As Single
                Dim perTSVolAccum(resLen) As Single
                Dim perTSFaceWaterSurfElevSum(resLen) As Single

                Dim faceWaterSurfWeightTotal = 0.0#
                ' Marks where the current mesh's face polylines start in polylinesUsed, so each
                ' mesh's face length total counts only its own faces.
                Dim iLastIndexUsed As Integer = 0

                '*** Use Faces
                For meshNum = 0 To pFlowArea.MeshCount - 1

                    Dim m = pFlowArea.Meshes.ElementAtOrDefault(meshNum)
                    ' Meshes that are missing or not complete add nothing.
                    If m Is Nothing OrElse m.IsComplete = False Then Continue For

                    ' Each entry pairs a face index with a flag telling whether the whole face
                    ' lies along the clipped line; both go to the summing methods.
                    Dim faceIndexAndWholeness = m.FacesAlongPolyline_Clipped(pline)
                    If faceIndexAndWholeness.IsNullOrEmpty Then Continue For

                    Dim faceIndicies As New List(Of Integer)
                    Dim areFacesWhole As New List(Of Boolean)

                    For Each faceIndexAndLocation In faceIndexAndWholeness
                        faceIndicies.Add(faceIndexAndLocation.Item1)
                        areFacesWhole.Add(faceIndexAndLocation.Item2)
                    Next

                    For Each faceIndex In faceIndicies
                        polylinesUsed.Add(m.FacePolyline(faceIndex))
                    Next

                    '*** Compute Total Face Length for Meshes
                    Dim faceLenTotal = 0.0#
                    For cPosIndex = iLastIndexUsed To polylinesUsed.Count - 1
                        faceLenTotal += polylinesUsed(cPosIndex).Length
                    Next
                    iLastIndexUsed = polylinesUsed.Count

                    '*** Compute Face Flow
                    Dim flowSeries() As Single = Nothing
                    Dim volSeries() As Single = Nothing
                    Dim faceWetSurfElevSeries As Single() = Nothing

                    ' The post-processed method also receives the water surface sum array; the
                    ' compute engine method only returns flow and volume.
                    If usePostProcessFaceMethod Then flowSeries = pFlowArea.GetSummedFaceFlowTimeSeries_PostProcessed(meshNum, faceIndicies, areFacesWhole, volSeries, perTSFaceWaterSurfElevSum) Else flowSeries = pFlowArea.GetSummedFaceFlowTimeSeries_ComputeEngine(meshNum, faceIndicies, areFacesWhole, volSeries)
                    If flowSeries IsNot Nothing Then
                        ' Set as soon as any mesh returns a flow series, and never cleared within
                        ' the call.
                        has2DContributions = True
                        ' Flows are summed over meshes per profile, so two meshes giving 10 and 5
                        ' at one time step add up to 15.
                        For pN = 0 To res.ProfileCount - 1
                            perTSTotalFlow(pN) += flowSeries(pN)
                        Next
                    End If

                    If volSeries IsNot Nothing Then
                        For pN = 0 To res.ProfileCount - 1
                            perTSVolAccum(pN) += volSeries(pN)
                        Next
                    End If

                    If faceWetSurfElevSeries IsNot Nothing Then
                        faceWaterSurfWeightTotal += faceLenTotal
                        For pN = 0 To res.ProfileCount - 1
                            perTSFaceWaterSurfElevSum(pN) += CSng(faceLenTotal * faceWetSurfElevSeries(pN))
                        Next

                    End If
                Next

                ' Turns the length-weighted sums into averages only when some weight was added;
                ' with zero weight the values stay as they are.
                If faceWaterSurfWeightTotal > 0 Then
                    For pN = 0 To res.ProfileCount - 1
                        perTSFaceWaterSurfElevSum(pN) /= CSng(faceWaterSurfWeightTotal)
                    Next
                End If

                '*** Use 1D Approach unless only 2D contributions are wanted
                If Not use2DOnly Then
                    Dim rivStationsToUse As List(Of Integer) = Nothing
                    Dim prefTSPerPProfile As Single() = Nothing
                    ' River flows crossing the line are summed per profile; rivStationsToUse gives
                    ' the cross sections involved and prefTSPerPProfile the matching volume
                    ' values.
                    Dim prefTSCombined = res.Geometry.River.GetSummedFlowTimeSeries(pline, prefTSPerPProfile, rivStationsToUse)
                    If prefTSCombined IsNot Nothing Then
                        For pN = 0 To res.ProfileCount - 1
                            Dim val = prefTSCombined(pN)
                            perTSTotalFlow(pN) += val
                        Next

                        '*** Add River Section to Grouping
                        For Each rs In rivStationsToUse
                            ' The cross section polylines join the face polylines so the highlight
                            ' shows 1D and 2D contributors together.
                            polylinesUsed.Add(res.Geometry.XS.GetPolyline(rs))
                        Next
                    End If
                    '*** Perform the same vol time series 
                    If prefTSPerPProfile IsNot Nothing Then
                        For pN = 0 To res.ProfileCount - 1
                            Dim val = prefTSPerPProfile(pN)
                            perTSVolAccum(pN) += val
                        Next
                    End If
                End If
                ' The three series are added together, keeping each list aligned with results.
                perResultInstFlowTimeSeries.Add(perTSTotalFlow)
                perResultVolumeAccumTimeSeries.Add(perTSVolAccum)
                perResultFaceWaterSurfaceAvg.Add(perTSFaceWaterSurfElevSum)
            Next
        End Sub

#End Region

        ''' <summary>
        ''' Output of one line computer; callers use it only when all three arrays are set, and then
        ''' the arrays line up index by index.
        ''' </summary>
        Private Structure LineComputeData
            Public MapValues As Single()
            Public TerrainElevations As Single()
            Public Stationing As Single()
        End Structure

#Region "Structure Profiles"
        ''' <summary>
        ''' One computer that gives the series and annotations of all the given computers, in
        ''' their order. A computer that is Nothing or returns Nothing adds nothing.
        ''' </summary>
        Public Shared Function CombineComputers(ParamArray computers As Func(Of OxyPlottables)()) As Func(Of OxyPlottables)
            ' The computers are invoked again on each call, so the combined plottables follow the
            ' current state of each.
            Return Function()
                       Dim combined As New OxyPlottables
                       For Each comp In computers
                           Dim p = comp?.Invoke
                           If p Is Nothing Then Continue For
                           If p.Series IsNot Nothing Then combined.Series.AddRange(p.Series)
                           If p.Annotations IsNot Nothing Then combined.Annotations.AddRange(p.Annotations)
                       Next
                       Return combined
                   End Function
        End Function

        ''' <summary>
        ''' The computer's plottables with the given annotations added after its own.
        ''' </summary>
        Public Shared Function AppendAnnotationsToComputer(computer As Func(Of OxyPlottables), annotations As IEnumerable(Of OxyPlot.Annotations.Annotation)) As Func(Of OxyPlottables)
            ' Nothing entries are removed once, when the computer is built, and a Nothing list
            ' counts as empty.
            Dim annos = If(annotations Is Nothing, New List(Of OxyPlot.Annotations.Annotation), annotations.Where(Function(a) a IsNot Nothing).ToList)
            Return Function()
                       ' A Nothing computer, or one returning Nothing, gives plottables holding
                       ' only the appended annotations.
                       Dim p = If(computer?.Invoke, New OxyPlottables)
                       Return New OxyPlottables(p.Series, p.Annotations.Concat(annos))
                   End Function
        End Function

        ''' <summary>
        ''' Plots the payload profiles of feature fid, then what computer gives (may be Nothing).
        ''' The plot is rebuilt when the edited layer's features change.
        ''' </summary>
        Public Shared Sub PlotProfiles(Of T As {PolylineFeatureLayer, IGeometryLayer})(layer As T, fid As Integer, profiles As List(Of ProfileWithTerrainPayload), plotTitle As String, computer As Func(Of OxyPlottables))
            PlotStructureProfiles(layer, fid, profiles, plotTitle, computer, False)
        End Sub

        ''' <summary>
        ''' As PlotProfiles, with the profile of the geometry's terrain along the feature first.
        ''' </summary>
        Public Shared Sub PlotProfilesWithTerrain(Of T As {PolylineFeatureLayer, IGeometryLayer})(layer As T, fid As Integer, profiles As List(Of ProfileWithTerrainPayload), plotTitle As String, computer As Func(Of OxyPlottables))
            PlotStructureProfiles(layer, fid, profiles, plotTitle, computer, True)
        End Sub

        ''' <summary>
        ''' Shared body of PlotProfiles and PlotProfilesWithTerrain. Each invocation rebuilds the
        ''' terrain profile, the payload profiles for fid and the extra computer's output, so
        ''' feature edits show on refresh.
        ''' </summary>
        Private Shared Sub PlotStructureProfiles(layer As PolylineFeatureLayer, fid As Integer, profiles As List(Of ProfileWithTerrainPayload), plotTitle As String, computer As Func(Of OxyPlottables), withTerrain As Boolean)
            ' The cast holds for both public entry points because their type parameter must
            ' implement IGeometryLayer.
            Dim tr As TerrainLayer = If(withTerrain, CType(layer, IGeometryLayer).Geometry?.Terrain, Nothing)
            Dim plotComputer As Func(Of OxyPlottables) =
                Function()
                    Dim series As New List(Of OxyPlot.Series.Series)
                    If tr IsNot Nothing Then
                        ' A new dictionary each time makes GetTRIntersections profile the
                        ' feature's current polyline rather than a cached one.
                        Dim trDict As New Dictionary(Of TerrainLayer, Profile)
                        GetTRIntersections(tr, layer.GetPolyline(fid), trDict)
                        ' The terrain profile always uses the first terrain color.
                        series.Add(GetLineSeries("'" & tr.Name & "' Profile", SharedData.LengthUnits, SharedData.LengthUnits, trDict(tr), TerrainColors(0), False))
                    End If
                    If profiles IsNot Nothing Then
                        For Each payload In profiles
                            Dim prof = payload.GetProfileFunc?.Invoke(fid)
                            ' Payloads whose function is Nothing or gives an empty profile add no
                            ' series.
                            If prof Is Nothing OrElse prof.Count = 0 Then Continue For
                            Dim ls = GetLineSeries(payload.SeriesName, SharedData.LengthUnits, SharedData.LengthUnits, prof, payload.SeriesColor, False)
                            ' Stroke thickness comes from the payload, overriding what
                            ' GetLineSeries set.
                            ls.StrokeThickness = payload.StrokeThickness
                            series.Add(ls)
                        Next
                    End If
                    Dim extra = computer?.Invoke
                    If extra Is Nothing Then Return New OxyPlottables(series)
                    ' The extra series follow the profile series, and only the extra computer
                    ' gives annotations.
                    Return New OxyPlottables(series.Concat(extra.Series), extra.Annotations)
                End Function

            Dim plottables = plotComputer.Invoke
            Dim plotter = New PlotTimeSeries(plotTitle, SharedData.RasMapper)
            plotter.SetMultiSeries("Station", SharedData.LengthUnits, "Elevation", SharedData.LengthUnits, plottables.Series, True)
            plotter.AddAnnotations(plottables.Annotations)
            ' Refreshes are driven by FeatureChanged on the active edit layer rather than by the
            ' animation timestep.
            plotter.SetUpdater(plotComputer, FEChangedSub(), FEChangedUnSub())
            plotter.Show()
        End Sub
#End Region
    End Class
End Namespace
