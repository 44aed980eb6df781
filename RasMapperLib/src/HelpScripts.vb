' Builds starter scripts for the raster calculator from the plan results and terrains currently
' held in SharedData.RasMapper. Load picks one of three generators by display name, using the same
' names that AvailableScripts lists. Each generator first calls its own data check, which shows a
' message box and returns False when the data is unusable. It then finds the given result in the
' shared results list, builds dynamic raster map definitions, and concatenates the script text.
' The text has a header of comments, a body between #BEGINSCRIPT and #ENDSCRIPT markers, and
' trailing #VARIABLE and #TERRAIN lines that record the serialized map definitions and raw terrain
' names.
Imports System.Windows.Forms
Imports RasMapperLib.Mapping
Imports Utility.Extensions

''' <summary>
''' Holds only shared functions and no fields, so every call reads the current results and terrains
''' from SharedData.RasMapper again.
''' </summary>
Public Class HelpScripts

    ''' <summary>
    ''' Returns a new list on each call; these strings are the keys that Load's Select Case matches,
    ''' so a name added here also needs a matching case there.
    ''' </summary>
    Public Shared Function AvailableScripts() As List(Of String)

        Dim DefaultScripts As New List(Of String)

        DefaultScripts.Add("Compare WSE")
        DefaultScripts.Add("Depth * Velocity")
        DefaultScripts.Add("Hazard")

        Return DefaultScripts

    End Function

    ''' <summary>
    ''' Load the Default Scripts for the Combo Box
    ''' </summary>
    Public Shared Function Load(scriptname As String, result As RASResults) As String

        ' Unknown names return an empty string, while a known script whose data check fails
        ' returns "No code to show", so callers can tell the two outcomes apart.
        Dim HelpScriptoutput As String = ""

        Select Case scriptname
            Case "Compare WSE"
                HelpScriptoutput = CompareWSE(result)

            Case "Hazard"
                HelpScriptoutput = Hazard(result)

            Case "Depth * Velocity"
                HelpScriptoutput = DepthTimesVelocity(result)
            Case Else
                Return ""
        End Select

        Return HelpScriptoutput

    End Function

    ''' <summary>
    ''' Check if we have the right data to perform the CompareWSE script
    ''' </summary>
    Public Shared Function CompareWSE_DataCheck() As Boolean

        ' HaveError starts True and is set to False by the first failing check, so a True return
        ' means the data is usable.
        Dim MSG As String = "Cannot create a script!"
        Dim HaveError As Boolean = True

        ' The checks below use list positions 0 and 1, so the order of FindAllResults decides
        ' which two plans are tested.
        Dim AllResults As List(Of RASResults) = SharedData.RasMapper.ResultsGroup.FindAllResults

        ' The ElseIf chain stops at the first failure, so the message names only one problem even
        ' when several exist.
        If SharedData.RasMapper.TerrainsGroup.FindAllTerrains.Count < 1 Then
            MSG &= vbCrLf
            MSG &= vbCrLf & "No Terrain available."
            HaveError = False
        ElseIf AllResults.Count < 2 Then
            MSG &= vbCrLf
            MSG &= vbCrLf & "You should have 2 Plans/Results to dynamically compare."
            HaveError = False
        ElseIf Not AllResults(0).RanSuccessfully Then
            MSG &= vbCrLf
            MSG &= vbCrLf & "Results not available for Plan: " & AllResults(0).Name
            HaveError = False
        ElseIf Not AllResults(1).RanSuccessfully Then
            MSG &= vbCrLf
            MSG &= vbCrLf & "Results not available for Plan: " & AllResults(1).Name
            HaveError = False
        ElseIf AllResults(0).Geometry.Terrain Is Nothing Then
            MSG &= vbCrLf
            MSG &= vbCrLf & vbCrLf & "Terrain is not Defined for Plan: " & AllResults(0).Name
            HaveError = False
        ElseIf AllResults(1).Geometry.Terrain Is Nothing Then
            MSG &= vbCrLf
            MSG &= vbCrLf & "Terrain is not Defined for Plan: " & AllResults(1).Name
            HaveError = False
        End If

        ' The message box is the only feedback to the user; the caller just receives False and
        ' returns its fallback text.
        If Not HaveError Then
            MessageBox.Show(MSG, "Error loading script", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Return HaveError

    End Function

    ''' <summary>
    ''' Create comparing script to use in the Raster Calculator
    ''' </summary>
    Public Shared Function CompareWSE(ByVal defaultResult As RASResults) As String

        'Make sure we have the right data
        If Not CompareWSE_DataCheck() Then Return "No code to show"

        ' The list is fetched again after the check, and the index search below depends on it
        ' matching the check's view.
        Dim AllResults As List(Of RASResults) = SharedData.RasMapper.ResultsGroup.FindAllResults

        'define default default rasmappresult
        Dim resultOneIndex As Integer = 0
        'define 2nd rasmapresult
        Dim resultTwoIndex As Integer = 0

        'The index of defaultresult
        For i = 0 To AllResults.Count - 1

            ' If defaultResult is not in the list, resultOneIndex stays 0 and the first result is
            ' used instead.
            If defaultResult.Equals(AllResults(i)) Then
                resultOneIndex = i
                Exit For
            End If

        Next

        'The user is doing a slice, and the default result is not the current one
        If resultOneIndex <> 0 Then
            ' Pairing rule: a default found at index k > 0 is compared with index 0, and a default
            ' at index 0 is compared with index 1. For example, with three results and the default
            ' at 2 the script compares 2 against 0. The clamp that follows keeps index 1 inside a
            ' one-item list, although the data check already requires two results.
            resultTwoIndex = 0
        Else
            'The user is doing a slice, comparing with the current plan or an other plan
            resultTwoIndex = resultOneIndex + 1
        End If

        'Don't compare old slices
        If resultTwoIndex > AllResults.Count - 1 Then resultTwoIndex = AllResults.Count - 1

        '----------------------------------------------

        'Define the rasmaps
        Dim pRasMap As RASResults = AllResults(resultOneIndex)
        Dim pRasMap2 As RASResults = AllResults(resultTwoIndex)

        ' The first argument ("WSE1", "WSE2") is the variable name that the script body refers to.
        ' Serialize on these definitions fills both the header descriptions and the trailing
        ' #VARIABLE lines.
        Dim WSEMapDef1 As New RasterMapDefinition("WSE1", pRasMap, MapTypes.Elevation, -1, RasterMapBehavior.Dynamic)
        Dim WSEMapDef2 As New RasterMapDefinition("WSE2", pRasMap2, MapTypes.Elevation, -1, RasterMapBehavior.Dynamic)

        'Define the terrains
        Dim Terrain1 As TerrainLayer = AllResults(resultOneIndex).Geometry.Terrain
        ' Terrain2 comes from the second plan's geometry, so the two plans may use different
        ' terrains.
        Dim Terrain2 As TerrainLayer = AllResults(resultTwoIndex).Geometry.Terrain

        ' Needed because resultOneIndex can point past the first two entries that
        ' CompareWSE_DataCheck examined.
        If Not pRasMap.RanSuccessfully OrElse Terrain1 Is Nothing Then
            MessageBox.Show("Cannot create a script!" & vbCrLf & vbCrLf & "Results or Terrain not available for Plan: " & pRasMap.Name, "Error loading script", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return "No code to show"
        End If

        'Define the vars
        Dim varName As String = RasterCalculator.RGXValues.Replace(Terrain1.Name, "")
        ' Removes every match of RasterCalculator.RGXValues from the terrain names. The stripped
        ' names go into the script body, while the unmodified names go into the header and
        ' #TERRAIN lines. If both plans share one terrain, varName and var2Name are the same.
        Dim var2Name As String = RasterCalculator.RGXValues.Replace(Terrain2.Name, "")

        'Create the code
        Dim code As String

        ' Each line ends with vbCrLf, so the returned string is multi-line script text and not a
        ' single expression.
        code = "' #BEGINSCRIPT:" & vbCrLf
        code = code & "'  Compare WSE Example: compares Water Surface Elevations from two Plans" & vbCrLf
        code = code & "'  Requirements: Water surfaces, 'WSE1' and 'WSE2'" & vbCrLf
        code = code & "'                Terrains, " & Terrain1.Name.InSingleQuotes & ", " & Terrain2.Name.InSingleQuotes & vbCrLf
        code = code & "' #VARIABLES:" & vbCrLf
        code = code & "'  'WSE1' is the cell value from " & WSEMapDef1.Serialize.InSingleQuotes & vbCrLf
        code = code & "'  'WSE2' is the cell value from " & WSEMapDef2.Serialize.InSingleQuotes & vbCrLf
        code = code & "'  " & varName.InSingleQuotes & " is the cell value from " & Terrain1.Name.InSingleQuotes & vbCrLf
        code = code & "'  " & var2Name.InSingleQuotes & " is the cell value from " & Terrain2.Name.InSingleQuotes & vbCrLf
        code = code & "'-------------------------------------------------------" & vbCrLf
        ' A cell that is dry in only one plan takes that plan's terrain elevation as its water
        ' surface. For example, WSE1 = 105, WSE2 = NoData and terrain 2 = 100 give Output = 5.
        code = code & "If WSE1 = NoData AndAlso WSE2 = NoData Then" & vbCrLf
        code = code & "  ' The grid cell is not wet for either plan" & vbCrLf
        code = code & "  Output = NoData" & vbCrLf
        code = code & "Else" & vbCrLf
        code = code & "  '  Compare the Water Surface Elevations" & vbCrLf
        code = code & "  '  One plan may have a wet cell, while the other does not." & vbCrLf
        code = code & "  If WSE1 = NoData Then WSE1 = " & varName & vbCrLf
        code = code & "  If WSE2 = NoData Then WSE2 = " & var2Name & vbCrLf
        code = code & "  Output = WSE1 - WSE2" & vbCrLf
        code = code & "End If" & vbCrLf
        code = code & "' #ENDSCRIPT:" & vbCrLf
        ' The trailer repeats the serialized definitions and raw terrain names under fixed labels
        ' and spacing; editing these strings changes every generated script.
        code = code & "' #VARIABLE: " & WSEMapDef1.Serialize & vbCrLf
        code = code & "' #VARIABLE:  " & WSEMapDef2.Serialize & vbCrLf
        code = code & "' #TERRAIN:  tlVarName = " & Terrain1.Name & vbCrLf
        code = code & "' #TERRAIN:  t2VarName = " & Terrain2.Name & vbCrLf

        Return code

    End Function

    ''' <summary>
    ''' Check if we have the right data to perform the HazardFunction script
    ''' </summary>
    Public Shared Function Hazard_DataCheck(defaultResult As RASResults) As Boolean

        ' Unlike the CompareWSE check, this one tests the result passed in rather than list
        ' positions, and it does not check that result's terrain; Hazard checks the terrain itself
        ' after this returns.
        Dim MSG As String = "Cannot create a script!"
        Dim HaveError As Boolean = True

        Dim AllResults As List(Of RASResults) = SharedData.RasMapper.ResultsGroup.FindAllResults

        If SharedData.RasMapper.TerrainsGroup.FindAllTerrains.Count < 1 Then
            MSG &= vbCrLf
            MSG &= vbCrLf & "No Terrain available."
            HaveError = False
        ElseIf AllResults.Count < 1 Then
            MSG &= vbCrLf
            MSG &= vbCrLf & "No Plan available."
            HaveError = False
        ElseIf Not defaultResult.RanSuccessfully Then
            MSG &= vbCrLf
            MSG &= vbCrLf & "Results not available for Plan: " & defaultResult.Name
            HaveError = False
        End If

        If Not HaveError Then
            MessageBox.Show(MSG, "Error loading script", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Return HaveError

    End Function

    ''' <summary>
    ''' Create Default Script for the Hazard Function
    ''' </summary>
    Public Shared Function Hazard(ByVal defaultResult As RasMapperLib.RASResults) As String

        'Make sure we have the right data
        If Not Hazard_DataCheck(defaultResult) Then Return "No code to show"

        ' If defaultResult is not found, index 0 is used, even though the check above tested
        ' defaultResult itself.
        Dim AllResults As List(Of RASResults) = SharedData.RasMapper.ResultsGroup.FindAllResults

        'define default default rasmappresult
        Dim DefaultResultIndex As Integer = 0

        'The index of defaultresult
        For i = 0 To AllResults.Count - 1

            If defaultResult.Equals(AllResults(i)) Then
                DefaultResultIndex = i
                Exit For
            End If

        Next

        '----------------------------------------------

        'Define the rasmaps
        Dim pRasMap As RASResults = AllResults(DefaultResultIndex)

        ' Both definitions come from the same plan, so the script pairs water surface and velocity
        ' for the same cells.
        Dim WSEMapDef As New RasterMapDefinition("wse", pRasMap, MapTypes.Elevation, -1, RasterMapBehavior.Dynamic)
        Dim VMapDef As New RasterMapDefinition("v", pRasMap, MapTypes.Velocity, -1, RasterMapBehavior.Dynamic)

        'Define the terrains
        Dim Terrain As TerrainLayer = AllResults(DefaultResultIndex).Geometry.Terrain
        ' This is the only terrain test for the chosen plan; without it, Terrain.Name below would
        ' throw.
        If Terrain Is Nothing Then
            MessageBox.Show("Cannot create a script!" & vbCrLf & vbCrLf & "Terrain is not Defined for Plan: " & pRasMap.Name, "Error loading script", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return "No code to show"
        End If

        'Define the vars
        Dim varName As String = RasterCalculator.RGXValues.Replace(Terrain.Name, "")

        'Create the code
        Dim code As String

        code = "' #BEGINSCRIPT:" & vbCrLf
        code = code & "'  Hazard Example: use depth and velocity criteria to determine human survivability" & vbCrLf
        code = code & "'                  for a given Profile (do NOT use for Max D*V)" & vbCrLf
        code = code & "'  Requirements: Water Surface Elevation, 'WSE' and Velocity, 'v'" & vbCrLf
        code = code & "'                Terrain, " & Terrain.Name.InSingleQuotes & vbCrLf
        code = code & "' #VARIABLES:" & vbCrLf
        code = code & "'  'wse' is the cell value from " & WSEMapDef.Serialize.InSingleQuotes & vbCrLf
        code = code & "'  'v' is the cell value from " & VMapDef.Serialize.InSingleQuotes & vbCrLf
        code = code & "'  " & varName.InSingleQuotes & " is the cell value from " & Terrain.Name.InSingleQuotes & vbCrLf
        code = code & "'-------------------------------------------------------" & vbCrLf
        ' Output is a class code (0, 1 or 2) rather than a measured quantity, so a legend or
        ' symbology is needed to read it.
        code = code & "  Const GREEN As Single = 0" & vbCrLf
        code = code & "  Const YELLOW As Single = 1" & vbCrLf
        code = code & "  Const RED As Single = 2" & vbCrLf
        code = code & "" & vbCrLf
        code = code & "  Dim d as Single" & vbCrLf
        code = code & "  If WSE = NoData OrElse v = NoData Then" & vbCrLf
        code = code & "    Output = NoData" & vbCrLf
        code = code & "  Else" & vbCrLf
        code = code & "    d = WSE - " & varName & vbCrLf
        code = code & "    '  Conversion from feet to meters for evaluation criteria" & vbCrLf
        ' Depth and velocity are scaled by 0.3048 before the tests, so the thresholds below are in
        ' metres and metres per second.
        code = code & "    d = d * 0.3048" & vbCrLf
        code = code & "    v = v * 0.3048" & vbCrLf
        code = code & "    '  Evaluation of early exits for bounds" & vbCrLf
        ' The tests run in order: deep or fast water is RED first, then shallow or slow water is
        ' GREEN, and only the remaining cells use the depth times velocity product. For example, d
        ' = 0.5 m and v = 2.0 m/s pass all four bounds, and the product 1.0 falls in (0.6, 1.2],
        ' giving YELLOW.
        code = code & "    If d > 1.2 Then" & vbCrLf
        code = code & "      '  Extreme Hazard upper Depth bound" & vbCrLf
        code = code & "      Output = RED" & vbCrLf
        code = code & "    ElseIf v > 3.0 Then" & vbCrLf
        code = code & "      '  Extreme Hazard upper Velocity bound" & vbCrLf
        code = code & "      Output = RED" & vbCrLf
        code = code & "    ElseIf d < 0.2 Then" & vbCrLf
        code = code & "      '  Safe/lower bound" & vbCrLf
        code = code & "      Output = GREEN" & vbCrLf
        code = code & "    ElseIf v < 0.5 Then" & vbCrLf
        code = code & "      '  Safe/lower bound" & vbCrLf
        code = code & "      Output = GREEN" & vbCrLf
        code = code & "    Else" & vbCrLf
        code = code & "      '  Evaluate potential hazard" & vbCrLf
        ' Each test is reached only when 0.2 <= d <= 1.2 and 0.5 <= v <= 3.0, so the product here
        ' lies between 0.1 and 3.6.
        code = code & "      If d * v <= 0.6 Then" & vbCrLf
        code = code & "        Output = GREEN" & vbCrLf
        code = code & "      ElseIf d * v <= 1.2 Then" & vbCrLf
        code = code & "        Output = YELLOW" & vbCrLf
        code = code & "      Else" & vbCrLf
        code = code & "        Output = RED" & vbCrLf
        code = code & "      End If" & vbCrLf
        code = code & "    End If" & vbCrLf
        code = code & "  End If" & vbCrLf
        code = code & "' #ENDSCRIPT:" & vbCrLf
        ' The trailer has the same layout as the CompareWSE trailer but only one terrain line,
        ' because a single plan is involved.
        code = code & "' #VARIABLE: " & WSEMapDef.Serialize & vbCrLf
        code = code & "' #VARIABLE:  " & VMapDef.Serialize & vbCrLf
        code = code & "' #TERRAIN:  tlVarName = " & Terrain.Name & vbCrLf

        Return code

    End Function

    ''' <summary>
    ''' Check if we have the right data to perform the MultiplyRasters script
    ''' </summary>
    Public Shared Function DepthTimesVelocity_DataCheck(defaultResult As RASResults) As Boolean

        ' Performs the same checks in the same order as Hazard_DataCheck, including no terrain
        ' test for the chosen plan.
        Dim MSG As String = "Cannot create a script!"
        Dim HaveError As Boolean = True

        Dim AllResults As List(Of RASResults) = SharedData.RasMapper.ResultsGroup.FindAllResults

        If SharedData.RasMapper.TerrainsGroup.FindAllTerrains.Count < 1 Then
            MSG &= vbCrLf
            MSG &= vbCrLf & "No Terrain available."
            HaveError = False
        ElseIf AllResults.Count < 1 Then
            MSG &= vbCrLf
            MSG &= vbCrLf & "No Plan available."
            HaveError = False
        ElseIf Not defaultResult.RanSuccessfully Then
            MSG &= vbCrLf
            MSG &= vbCrLf & "Results not available for Plan: " & defaultResult.Name
            HaveError = False
        End If

        If Not HaveError Then
            MessageBox.Show(MSG, "Error loading script", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Return HaveError

    End Function

    ''' <summary>
    ''' Create default script calculating the depth times velocity
    ''' </summary>
    Public Shared Function DepthTimesVelocity(ByVal defaultResult As RasMapperLib.RASResults) As String

        'Make sure we have the right data
        If Not DepthTimesVelocity_DataCheck(defaultResult) Then Return "No code to show"

        ' The lookup mirrors Hazard: the first Equals match wins, and index 0 is used when nothing
        ' matches.
        Dim AllResults As List(Of RASResults) = SharedData.RasMapper.ResultsGroup.FindAllResults

        'define default default rasmappresult
        Dim DefaultResultIndex As Integer = 0

        'The index of defaultresult
        For i = 0 To AllResults.Count - 1

            If defaultResult.Equals(AllResults(i)) Then
                DefaultResultIndex = i
                Exit For
            End If

        Next

        '----------------------------------------------

        'Define the rasmaps
        Dim pRasMap As RASResults = AllResults(DefaultResultIndex)

        ' The variable names "wse" and "v" must match the identifiers used in the body below.
        Dim WSEMapDef As New RasterMapDefinition("wse", pRasMap, MapTypes.Elevation, -1, RasterMapBehavior.Dynamic)
        Dim VMapDef As New RasterMapDefinition("v", pRasMap, MapTypes.Velocity, -1, RasterMapBehavior.Dynamic)

        'Define the terrains
        Dim Terrain As TerrainLayer = AllResults(DefaultResultIndex).Geometry.Terrain
        ' Without this test, Terrain.Name in the variable name and header would throw for a plan
        ' with no terrain.
        If Terrain Is Nothing Then
            MessageBox.Show("Cannot create a script!" & vbCrLf & vbCrLf & "Terrain is not Defined for Plan: " & pRasMap.Name, "Error loading script", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return "No code to show"
        End If

        'Define the vars
        Dim varName As String = RasterCalculator.RGXValues.Replace(Terrain.Name, "")

        'Create the code
        Dim code As String

        code = "' #BEGINSCRIPT:" & vbCrLf
        code = code & "'  Depth * Velocity Example: computes depth times velocity for the specified profile" & vbCrLf
        code = code & "'                  (Should not be used for Max D*V as the result will be MaxD*MaxV)" & vbCrLf
        code = code & "'  Requirements: Water Surface Elevation, 'wse' and Velocity, 'v'" & vbCrLf
        code = code & "'                Terrain, " & Terrain.Name.InSingleQuotes & vbCrLf
        code = code & "' #VARIABLES:" & vbCrLf
        code = code & "'  'wse' is the cell value from " & WSEMapDef.Serialize.InSingleQuotes & vbCrLf
        code = code & "'  'v' is the cell value from " & VMapDef.Serialize.InSingleQuotes & vbCrLf
        code = code & "'  " & varName.InSingleQuotes & " is the cell value from " & Terrain.Name.InSingleQuotes & vbCrLf
        code = code & "'  'FACTOR' is a constant multiplier" & vbCrLf
        code = code & "'-------------------------------------------------------" & vbCrLf
        ' FACTOR is emitted as 1.0, so the output is plain d * v until the user edits the
        ' constant. For example, wse = 105, terrain = 100 and v = 2 give 10.
        code = code & "  Const FACTOR As Single = 1.0" & vbCrLf
        code = code & "" & vbCrLf
        code = code & "  Dim d as Single" & vbCrLf
        code = code & "  If wse = NoData OrElse v = NoData Then" & vbCrLf
        code = code & "    Output = NoData" & vbCrLf
        code = code & "  Else" & vbCrLf
        ' Unlike the Hazard script, there is no unit conversion here, so the output stays in the
        ' result's own units.
        code = code & "    d = wse - " & varName & vbCrLf
        code = code & "    Output = d * v * FACTOR" & vbCrLf
        code = code & "  End If" & vbCrLf
        code = code & "' #ENDSCRIPT:" & vbCrLf
        code = code & "' #VARIABLE: " & WSEMapDef.Serialize & vbCrLf
        code = code & "' #VARIABLE:  " & VMapDef.Serialize & vbCrLf
        code = code & "' #TERRAIN:  tlVarName = " & Terrain.Name & vbCrLf

        ' The returned text has the same three-part layout as the other generators, so a consumer
        ' that reads the markers can handle all three scripts.
        Return code

    End Function

End Class
