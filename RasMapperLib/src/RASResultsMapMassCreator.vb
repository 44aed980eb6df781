''' <summary>
''' Lets the user pick several plan results, then the profiles and map types that all of those plans
''' share, and creates one results map for each plan, profile and map combination. On load the plan
''' list is filled from the results group, and each change of plan selection rebuilds the profile
''' and map-type lists from the selected plans. While those lists are rebuilt, their selection
''' handlers are detached and earlier choices that are still offered are selected again. The
''' handlers copy the list selections into _selectedProfiles and _selectedMapTypes, which the add
''' button reads together with _mapTypeNameToMapType. Problems are collected as messages and
''' reported once at the end, and the form closes only when nothing failed and something was added
''' or computed.
''' </summary>
Public Class RASResultsMapMassCreator
    ''' <summary>
    ''' Keyed by each result node's Text, so Add on load throws if two nodes share the same text.
    ''' </summary>
    Private _planNameToRASResults As New Dictionary(Of String, RASResults)
    ''' <summary>
    ''' Profile names the user has selected, pruned on every plan change to the names still offered.
    ''' </summary>
    Private _selectedProfiles As New List(Of String)
    Private _selectedMapTypes As New List(Of String)
    ''' <summary>
    ''' Maps each offered map name to its map type; it is cleared and refilled on every plan change,
    ''' and when several plans give the same name the last plan's type is kept.
    ''' </summary>
    Private _mapTypeNameToMapType As New Dictionary(Of String, Mapping.MapTypes)

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub RASResultsMapMassCreator_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Each node of the results group is read as RASResults, and the plan list shows their
        ' texts in node order.
        For Each rr As RasMapperLib.RASResults In SharedData.RasMapper.ResultsGroup.Nodes
            _planNameToRASResults.Add(rr.Text, rr)
        Next
        lbPlans.DataSource = _planNameToRASResults.Keys.ToList

    End Sub

    ''' <summary>
    ''' Offers only the profiles and maps found in every selected plan: a name's count must equal
    ''' the number of selected plans. For example, with two plans, "PF 1" in both counts 2 and is
    ''' kept, while "PF 2" in one counts 1 and is dropped. With no plan selected, both lists become
    ''' empty.
    ''' </summary>
    Private Sub lbPlans_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbPlans.SelectedIndexChanged
        'get the selected plan names
        Dim rrs As New List(Of RASResults)
        For Each planIndex In lbPlans.SelectedIndices
            Dim planName = lbPlans.Items(planIndex)
            rrs.Add(_planNameToRASResults(planName))
        Next


        'Get profile names
        Dim profileNameToCount As New Dictionary(Of String, Integer)
        ' Detached so that setting DataSource, ClearSelected and SetSelected below do not rewrite
        ' _selectedProfiles while it is being read; the handler is attached again after the list
        ' is rebuilt.
        RemoveHandler lbProfiles.SelectedIndexChanged, AddressOf lbProfiles_SelectedIndexChanged
        For Each rr In rrs
            ' Unsteady plans get "Max" and "Min" entries, which therefore survive only if every
            ' selected plan is unsteady.
            If rr.UnsteadyHydraulics Then
                If profileNameToCount.ContainsKey("Max") Then
                    profileNameToCount("Max") += 1
                Else
                    profileNameToCount.Add("Max", 1)
                End If
                If profileNameToCount.ContainsKey("Min") Then
                    profileNameToCount("Min") += 1
                Else
                    profileNameToCount.Add("Min", 1)
                End If
            End If
            For i = 0 To rr.ProfileCount - 1
                Dim profileName = rr.ProfileNames(i)
                If profileNameToCount.ContainsKey(profileName) Then
                    profileNameToCount(profileName) += 1
                Else
                    profileNameToCount.Add(profileName, 1)
                End If
            Next
        Next
        Dim profileNames As New List(Of String)
        For Each profileName In profileNameToCount
            If profileName.Value = rrs.Count Then
                profileNames.Add(profileName.Key)
            End If
        Next
        lbProfiles.DataSource = profileNames
        lbProfiles.ClearSelected()
        Dim newSelectedProfiles As New List(Of String)
        ' Selects again each earlier choice that is still listed and drops the others, so the
        ' field matches the new list.
        For Each sp In _selectedProfiles
            Dim profileIndex = profileNames.IndexOf(sp)
            If profileIndex <> -1 Then
                newSelectedProfiles.Add(sp)
                lbProfiles.SetSelected(profileIndex, True)
            End If
        Next
        _selectedProfiles = newSelectedProfiles
        AddHandler lbProfiles.SelectedIndexChanged, AddressOf lbProfiles_SelectedIndexChanged

        'Get map types 
        Dim mapNameToCount As New Dictionary(Of String, List(Of RasMapperLib.Mapping.MapTypes))
        ' These map types are never offered in this form.
        Dim mapTypesToIgnore = {Mapping.MapTypes.ArrivalTime, Mapping.MapTypes.ArrivalTimeMax, Mapping.MapTypes.Recession, Mapping.MapTypes.Duration, Mapping.MapTypes.FractionInundated, Mapping.MapTypes.StreamPower, Mapping.MapTypes.CellWet}
        _mapTypeNameToMapType.Clear()
        RemoveHandler lbMapTypes.SelectedIndexChanged, AddressOf lbMapTypes_SelectedIndexChanged
        For Each rr In rrs
            ' Except gives the plan's map types with the ignored ones removed and each type listed
            ' once.
            Dim allMaps = rr.AvailableMapTypes.Except(mapTypesToIgnore)
            For i = 0 To allMaps.Count - 1
                Dim mapName = allMaps(i).DefaultLayerName
                ' Generic 2D map types are named by their HDF5 dataset, so different datasets
                ' become separate entries.
                If TypeOf (allMaps(i)) Is Mapping.Generic2DMapType Then
                    mapName = CType(allMaps(i), Mapping.Generic2DMapType).HDF5Dataset
                End If
                If Not mapNameToCount.ContainsKey(mapName) Then
                    mapNameToCount.Add(mapName, New List(Of Mapping.MapTypes))
                End If
                ' The length of each list serves as the count of plans that offer this name.
                mapNameToCount(mapName).Add(allMaps(i))
                _mapTypeNameToMapType(mapName) = allMaps(i)
            Next
        Next
        Dim mapNames As New List(Of String)
        For Each mapName In mapNameToCount
            If mapName.Value.Count = rrs.Count Then
                ' When depth is common to all plans, "Inundation Boundary" is listed just before
                ' it. It has no entry in _mapTypeNameToMapType, and btnAddMaps_Click recognizes it
                ' by its text.
                If mapName.Key = Mapping.MapTypes.Depth.DefaultLayerName Then
                    mapNames.Add("Inundation Boundary")
                End If
                mapNames.Add(mapName.Key)
            End If
        Next
        lbMapTypes.DataSource = mapNames
        lbMapTypes.ClearSelected()
        Dim newSelectedMapTypes As New List(Of String)
        For Each sm In _selectedMapTypes
            Dim mapIndex = mapNames.IndexOf(sm)
            If mapIndex <> -1 Then
                newSelectedMapTypes.Add(sm)
                lbMapTypes.SetSelected(mapIndex, True)
            End If
        Next
        _selectedMapTypes = newSelectedMapTypes
        AddHandler lbMapTypes.SelectedIndexChanged, AddressOf lbMapTypes_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Copies the list's current selection into _selectedProfiles; this handler is detached while
    ''' the list is rebuilt.
    ''' </summary>
    Private Sub lbProfiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbProfiles.SelectedIndexChanged
        _selectedProfiles.Clear()
        For Each profileIndex In lbProfiles.SelectedIndices
            _selectedProfiles.Add(lbProfiles.Items(profileIndex))
        Next
    End Sub

    ''' <summary>
    ''' Copies the list's current selection into _selectedMapTypes, in the same way as the profile
    ''' handler.
    ''' </summary>
    Private Sub lbMapTypes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbMapTypes.SelectedIndexChanged
        _selectedMapTypes.Clear()
        For Each mapTypeIndex In lbMapTypes.SelectedIndices
            _selectedMapTypes.Add(lbMapTypes.Items(mapTypeIndex))
        Next
    End Sub

    ''' <summary>
    ''' For each selected plan, chosen profile and chosen map name, builds a RASResultsMap and sets
    ''' its output mode, map type and profile. It then adds the map to the tree and computes it when
    ''' the check boxes say so. Each problem adds a message, and Continue For moves on to the next
    ''' map name.
    ''' </summary>
    Private Sub btnAddMaps_Click(sender As Object, e As EventArgs) Handles btnAddMaps.Click
        Dim exceptions As New List(Of String)
        Dim successfulAddition As Boolean = False

        For Each planIndex In lbPlans.SelectedIndices
            Dim planName = lbPlans.Items(planIndex)
            Dim rr = _planNameToRASResults(planName)
            For Each pn In _selectedProfiles
                For Each mapName In _selectedMapTypes

                    Dim rasResultsMap As RASResultsMap
                    Dim mapType As Mapping.MapTypes = Nothing
                    ' A name can be built if it has a recorded type or is the inundation boundary
                    ' entry, which is built on Depth.
                    If _mapTypeNameToMapType.ContainsKey(mapName) OrElse mapName = "Inundation Boundary" Then
                        If Not _mapTypeNameToMapType.ContainsKey(mapName) AndAlso mapName = "Inundation Boundary" Then
                            rasResultsMap = New RASResultsMap(rr, Mapping.MapTypes.Depth)
                        Else
                            mapType = _mapTypeNameToMapType(mapName)
                            If TypeOf mapType Is Mapping.Generic2DMapType Then
                                rasResultsMap = New RASResultsMap(rr, CType(mapType, Mapping.Generic2DMapType))
                            Else
                                rasResultsMap = New RASResultsMap(rr, mapType)
                            End If
                        End If

                        ' The inundation boundary always uses a stored polygon at a specified
                        ' depth. Other maps use a dynamic surface only for a profile named
                        ' "Dynamic"; otherwise they are stored on the default terrain.
                        If mapName = "Inundation Boundary" Then
                            mapType = Mapping.MapTypes.Depth
                            rasResultsMap.OutputMode = Mapping.OutputModes.StoredPolygonSpecifiedDepth
                        Else
                            mapType = _mapTypeNameToMapType(mapName)
                            If pn = "Dynamic" Then
                                rasResultsMap.OutputMode = Mapping.OutputModes.DynamicSurface
                            Else
                                rasResultsMap.OutputMode = Mapping.OutputModes.StoredDefaultTerrain
                            End If
                        End If
                        rasResultsMap.MapType = mapType
                        ' "Max" and "Min" are the entries added for unsteady plans and need a map
                        ' type that supports static min and max profiles.
                        If pn = "Max" Then
                            If Not mapType.SupportsStaticMinMaxProfile Then
                                exceptions.Add("Could not add map " & mapName & " with Max profile because the map type does not support Max profile.")
                                Continue For
                            Else
                                rasResultsMap.SetToMaxProfile()
                            End If
                        ElseIf pn = "Min" Then
                            If Not mapType.SupportsStaticMinMaxProfile Then
                                exceptions.Add("Could not add map " & mapName & " with Min profile because the map type does not support Min profile.")
                                Continue For
                            Else
                                rasResultsMap.SetToMinProfile()
                            End If
                        Else
                            ' Any other profile is looked up on this plan by name, and -1 means
                            ' the plan has no profile with that name.
                            rasResultsMap.ProfileIndex = rr.ProfileIndex(pn)
                            If rasResultsMap.ProfileIndex = -1 Then
                                exceptions.Add("Could not add map " & mapName & " with profile """ & pn & """  because that is not a valid profile on plan """ + planName + """")
                                Continue For
                            End If
                        End If
                    Else
                        exceptions.Add("Could not add map " & mapName & " with profile """ & pn & """  because a definition of this map is missing.")
                        Continue For
                    End If


                    ' DrawNode runs before the map is added or computed.
                    rasResultsMap.DrawNode(Nothing)
                    If cbAddMaps.Checked Then
                        rr.Nodes.Add(rasResultsMap)
                        rasResultsMap.Checked = True
                        successfulAddition = True
                    End If
                    If cbCompute.Checked Then
                        ' Dynamic-surface maps are not computed here, so they count as success
                        ' only when they are added to the tree.
                        If rasResultsMap.OutputMode <> Mapping.OutputModes.DynamicSurface Then
                            Try
                                rasResultsMap.ComputeUpdateStoredMap(False)
                                ' A finished compute or an addition to the tree counts as
                                ' success. Dynamic maps that are not added leave this False.
                                successfulAddition = True
                            Catch ex As Exception
                                ' A failed compute is recorded and the loop goes on, so one
                                ' failure does not stop the remaining maps.
                                exceptions.Add(ex.Message)
                            End Try
                        End If
                    End If
                Next
            Next
        Next
        If cbAddMaps.Checked Then
            ' The tree is refreshed once after all additions rather than once per map.
            SharedData.RasMapper.tvw.Refresh()
        End If
        ' There are four outcomes: full success, nothing selected, partial success, and total
        ' failure.
        If exceptions.Count = 0 AndAlso successfulAddition Then
            Windows.Forms.MessageBox.Show("Successfully created all maps", "Success", MessageBoxButtons.OK)
        ElseIf exceptions.Count = 0 AndAlso Not successfulAddition Then
            Dim missingInfo = "The following information is missing:"
            ' Reached when nothing failed and nothing was computed or added. Each empty choice is listed.
            If lbPlans.SelectedIndices.Count = 0 Then
                missingInfo += vbCrLf + "No plans were selected, select a plan"
            End If
            If _selectedProfiles.Count = 0 Then
                missingInfo += vbCrLf + "No profiles were selected, select a profile"
            End If
            If _selectedMapTypes.Count = 0 Then
                missingInfo += vbCrLf + "No maps were selected, select a map"
            End If
            Windows.Forms.MessageBox.Show(missingInfo, "Missing Information", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        ElseIf exceptions.Count > 0 AndAlso successfulAddition Then
            Dim errorMessageGood As String = "We were able to create some of your maps, but some maps had some issues: "
            For i = 0 To exceptions.Count - 1
                errorMessageGood += vbCrLf & exceptions(i)
            Next
            Windows.Forms.MessageBox.Show(errorMessageGood, "Could NOT Create All Maps", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Returning leaves the form open, so the user can change the selection and try again.
            Return
        Else
            Dim errorMessage As String = "We were not able to create any maps for the following reasons:"
            For i = 0 To exceptions.Count - 1
                errorMessage += vbCrLf & exceptions(i)
            Next
            Windows.Forms.MessageBox.Show(errorMessage, "Could Not Create Any Map", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Reached only on full success.
        Me.Close()
    End Sub
End Class
