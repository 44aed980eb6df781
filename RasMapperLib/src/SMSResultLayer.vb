' Turns a RAS 2D result into SMS-style output files and displays them on a copy of an SMS mesh.
' The layer's file name picks the mode: fort63.h5 holds water surface elevation and fort64.h5
' holds depth-averaged velocity, and every read and write branches on that name. The Create
' factories build the layer beside the SMS source file and call SaveToSMSResultFile, which renders
' each profile at the mesh nodes, writes the Xmdf HDF5 file and then rewrites it as a fort.63 or
' fort.64 text file. For display, PlotLayer reads the timestep list once through EnsureFileInfo
' and then loads the last timestep's values as the TIN's Z.
Imports System.Globalization
Imports RasMapperLib.Render

''' <summary>
''' A TIN layer holding one feature, the first mesh of an SMS layer, whose node Z values come from a
''' fort63.h5 or fort64.h5 file.
''' </summary>
Public Class SMSResultLayer
    Inherits TinFeatureLayer

    ''' <summary>
    ''' IsWaterSurfaceFile and IsVelocityFile compare only the name without extension, so these full
    ''' names are just the names the factories create.
    ''' </summary>
    Public Const WaterSurfaceFilename As String = "fort63.h5"
    Public Const VelocityFilename As String = "fort64.h5"

    ''' <summary>
    ''' Each quantity has a group with Times, Values, Maxs and Mins datasets; SaveToSMSResultFile
    ''' writes them and ProcessFileInfo and PlotLayer read them back.
    ''' </summary>
    Private Const WaterSurfaceTimesDataset As String = "Datasets/Water Surface Elevation (63)/Times"

    Private Const WaterSurfaceValuesDataset As String = "Datasets/Water Surface Elevation (63)/Values"

    Private Const WaterSurfaceMaxDataset As String = "Datasets/Water Surface Elevation (63)/Maxs"

    Private Const WaterSurfaceMinDataset As String = "Datasets/Water Surface Elevation (63)/Mins"

    ''' <summary>
    ''' The magnitude group stores one scalar per node, while the plain velocity group below stores
    ''' an x/y pair per node.
    ''' </summary>
    Private Const VelocityMagTimesDataset As String = "Datasets/Depth-averaged Velocity (64) mag/Times"

    Private Const VelocityMagValuesDataset As String = "Datasets/Depth-averaged Velocity (64) mag/Values"

    Private Const VelocityMagMaxDataset As String = "Datasets/Depth-averaged Velocity (64) mag/Maxs"

    Private Const VelocityMagMinDataset As String = "Datasets/Depth-averaged Velocity (64) mag/Mins"

    Private Const VelocityTimesDataset As String = "Datasets/Depth-averaged Velocity (64)/Times"

    Private Const VelocityValuesDataset As String = "Datasets/Depth-averaged Velocity (64)/Values"

    Private Const VelocityMaxDataset As String = "Datasets/Depth-averaged Velocity (64)/Maxs"

    Private Const VelocityMinDataset As String = "Datasets/Depth-averaged Velocity (64)/Mins"

    ''' <summary>
    ''' Timestep strings read from the Times dataset; Nothing means not yet read or unreadable, and
    ''' EnsureFileInfo then tries again.
    ''' </summary>
    Private _availableProfiles As List(Of String)

    ''' <summary>
    ''' SMS layer whose first TIN is copied into this layer by LoadFeatureTable.
    ''' </summary>
    Private _smsMeshDefinition As SMSFeatureLayer

    ''' <summary>
    ''' The HDF5 file goes in the SMS source file's folder as fort64.h5; the Boolean from the save
    ''' is not passed back, so callers get the layer either way.
    ''' </summary>
    Public Shared Function CreateVelocityLayer(smsLayer As SMSFeatureLayer, correspondingResult As RASResults, meshIdx As Integer, guid As String) As SMSResultLayer

        Dim fullPathToH5 = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(smsLayer.SourceFilename), VelocityFilename)

        Dim existingH5 = New SMSResultLayer(smsLayer, fullPathToH5)

        existingH5.SaveToSMSResultFile(correspondingResult, meshIdx, guid)

        Return existingH5

    End Function

    ''' <summary>
    ''' Same steps as CreateVelocityLayer, but the file is fort63.h5, which switches every branch to
    ''' water surface output.
    ''' </summary>
    Public Shared Function CreateWaterSurfaceLayer(smsLayer As SMSFeatureLayer, correspondingResult As RASResults, meshIdx As Integer, guid As String) As SMSResultLayer

        Dim fullPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(smsLayer.SourceFilename), WaterSurfaceFilename)

        Dim waterSurfaceLayer = New SMSResultLayer(smsLayer, fullPath)

        waterSurfaceLayer.SaveToSMSResultFile(correspondingResult, meshIdx, guid)

        Return waterSurfaceLayer

    End Function


    ''' <summary>
    ''' The file name decides the layer's behaviour, so it must end in fort63 or fort64 for plotting
    ''' or saving to do anything.
    ''' </summary>
    Public Sub New(smsLayer As SMSFeatureLayer, fortH5Filename As String)

        ' The first base argument is "Water Surface", "Velocity" or "Unknown", worked out from the
        ' file name.
        MyBase.New(WaterSurfaceOrVelocityFile(fortH5Filename), fortH5Filename)

        _smsMeshDefinition = smsLayer

    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()

        MyBase.LoadDefaultAttributeColumns()

        AddAutoNameColumn()

    End Sub

    ''' <summary>
    ''' Uses only feature 0 of the SMS layer, so this layer has at most one feature, which PlotLayer
    ''' and SaveToSMSResultFile both require.
    ''' </summary>
    Protected Overrides Sub LoadFeatureTable()

        ' With no mesh source or an empty SMS layer, the table stays empty and the later
        ' FeatureCount checks make plotting and saving return early.
        If _smsMeshDefinition Is Nothing OrElse _smsMeshDefinition.FeatureCount() = 0 Then
            Return
        End If

        'make a copy of the mesh
        Me.AddFeature(_smsMeshDefinition.Tin(0).Copy())

        ' The mesh name is carried over because WriteTheTextFile puts it in the text file header.
        SetFeatureName(0, _smsMeshDefinition.GetFeatureName(0))


        ' Reads the timestep list now so a bad file shows up in ErrorMessage at load time.
        EnsureFileInfo()

    End Sub

    ''' <summary>
    ''' Runs ProcessFileInfo until it succeeds once; after a failure it runs again on the next call
    ''' and sets ErrorMessage again.
    ''' </summary>
    Private Sub EnsureFileInfo()

        If _availableProfiles Is Nothing Then

            _availableProfiles = ProcessFileInfo()

            ' Nothing here covers a missing file, a missing Times dataset, a name that is neither
            ' fort63 nor fort64, or any read error.
            If _availableProfiles Is Nothing Then
                Me.ErrorMessage = "Could not parse " & Me.SourceFilename
            End If

            Return

        End If

    End Sub

    ''' <summary>
    ''' Returns the stored times as strings, one per timestep, using the current culture; only the
    ''' Count is used by PlotLayer.
    ''' </summary>
    Private Function ProcessFileInfo() As List(Of String)

        ' Checked first so that a missing file gives Nothing without opening the HDF5 reader.
        If Not System.IO.File.Exists(Me.SourceFilename) Then
            Return Nothing
        End If

        'Get the timesteps
        Dim Times As Double() = Nothing
        ' Water surface files are read from the 63 Times dataset and velocity files from the
        ' vector group's Times, which holds the same values as the magnitude group's Times.
        Try

            Using hr = New H5Assist.H5Reader(Me.SourceFilename)
                If IsWaterSurfaceFile(SourceFilename) Then
                    If Not hr.ExistsAsDataset(WaterSurfaceTimesDataset) Then
                        Return Nothing
                    End If
                    hr.ReadDataset(WaterSurfaceTimesDataset, Times)
                ElseIf IsVelocityFile(SourceFilename) Then
                    If Not hr.ExistsAsDataset(VelocityTimesDataset) Then
                        Return Nothing
                    End If
                    hr.ReadDataset(VelocityTimesDataset, Times)
                Else
                    Return Nothing
                End If
            End Using

        Catch ex As Exception
            ' Any HDF5 read failure becomes the same Nothing result as a missing dataset.
            Return Nothing
        End Try

        ' An empty Times array gives an empty list, so PlotLayer then uses profile index -1.
        Dim timesteps = New List(Of String)
        For i = 0 To Times.Count - 1
            timesteps.Add(Times(i).ToString())
        Next

        Return timesteps
    End Function

    ''' <summary>
    ''' Each draw reads one timestep from the HDF5 file into the TIN's Z values and then defers to
    ''' the base TIN rendering.
    ''' </summary>
    Public Overrides Sub PlotLayer(plot As Plot, g As Graphics)

        ' Only the single copied mesh is supported; an empty or multi-feature layer draws nothing.
        If FeatureCount() <> 1 Then
            Return
        End If

        'Now that we know the HDF has everything, make sure we read the correct profile values from the HDF file

        EnsureFileInfo()
        If _availableProfiles Is Nothing Then
            Return
        End If

        ' Always shows the last timestep; with 10 stored times this reads row 9 of the Values
        ' dataset.
        Dim profIdx As Integer = _availableProfiles.Count - 1

        Dim fort63Values As Single() = Nothing
        Dim nullValue As Single

        Using hr = New H5Assist.H5Reader(Me.SourceFilename)
            If IsWaterSurfaceFile(Me.SourceFilename) Then 'try to read a fort 63 file

                ' The null value comes from the file's PROPERTIES group; SaveToSMSResultFile
                ' writes -99999 there.
                Dim wseNullValsDataset = "/Datasets/Water Surface Elevation (63)/PROPERTIES/nullvalue"

                hr.ReadRow(WaterSurfaceValuesDataset, profIdx, fort63Values)

                'READ NODATA from the dataset
                Dim noDataArr As Single() = Nothing

                hr.ReadDataset(wseNullValsDataset, noDataArr)

                ' Only the first element of the nullvalue array is used.
                nullValue = noDataArr(0)

            ElseIf IsVelocityFile(Me.SourceFilename) Then 'try to read a fort 64 file

                ' Velocity files are drawn from the scalar magnitude rows, not from the x/y vector
                ' dataset.
                hr.ReadRow(VelocityMagValuesDataset, profIdx, fort63Values)


                Dim wseNullValsDataset = "/Datasets/Depth-averaged Velocity (64) mag/PROPERTIES/nullvalue"

                'READ NODATA from the dataset
                Dim noDataArr As Single() = Nothing

                hr.ReadDataset(wseNullValsDataset, noDataArr)

                nullValue = noDataArr(0)

            Else
                Return
            End If
        End Using

        ' Maps the file's null to -9999 for the TIN; for example, a node saved as -99999 is turned
        ' back into -9999 before SetZ.
        For i As Integer = 0 To fort63Values.Count - 1
            If fort63Values(i) = nullValue Then
                'SET as a nullvalue 
                fort63Values(i) = -9999
            End If
        Next

        ' The value array is indexed by mesh node, so its length matches the copied mesh's node
        ' count.
        Me.Tin(0).SetZ(fort63Values)

        MyBase.PlotLayer(plot, g)

    End Sub

    ''' <summary>
    ''' Renders every RAS profile at the mesh nodes and writes a new Xmdf file at SourceFilename,
    ''' then the matching text file; returns False when the terrain is missing, the layer does not
    ''' hold exactly one mesh, or the name is neither fort63 nor fort64.
    ''' </summary>
    Public Function SaveToSMSResultFile(correspondingResult As RASResults, meshIdx As Integer, guid As String) As Boolean

        Dim geom = correspondingResult.Geometry

        Dim geomMesh = geom.D2FlowArea

        Dim terrain = correspondingResult.Geometry.Terrain


        ' A terrain is required before anything is written; the velocity branch samples it at the
        ' mesh nodes.
        If terrain Is Nothing OrElse Not terrain.AllSourceFilesExist() Then
            Return False
        End If

        '1. Get the meshes
        If FeatureCount() <> 1 Then
            Return False
        End If


        ' The copied mesh sets the node count used as the width of every Values row.
        Dim theMesh = Me.Tin(0)


        'MUST put the time in seconds since start of sim
        Dim profileTimes As Double() = correspondingResult.ProfileSimulationTimes.ToArray()
        ' Times become seconds from the first profile; for example, 2.25 and 2.5 days become 0 and
        ' 21600 seconds.
        Dim exportTime = profileTimes(0)

        For i As Integer = 0 To profileTimes.Count - 1
            profileTimes(i) = (profileTimes(i) - exportTime) * 24 * 60 * 60 '|/(sec/day)
        Next

        ' The file is deleted and rebuilt from scratch rather than appended to.
        If System.IO.File.Exists(SourceFilename) Then
            System.IO.File.Delete(SourceFilename)
        End If

        ' The root File Type, File Version and Datasets group with its GUID are written for both
        ' quantities before the branch.
        Using hw = New H5Assist.H5Writer(SourceFilename, True, True)

            'Write the H5's most basic properties!
            hw.WriteArray("/File Type", New String() {"Xmdf"})
            hw.WriteArray("/File Version", New Single() {1.9F})

            'write the Datasets group
            Dim dsGroup = "/Datasets"
            hw.CreateGroup(dsGroup)
            hw.WriteAttribute(dsGroup, "Grouptype", New String() {"MULTI DATASETS"})
            hw.WriteArray(dsGroup & "/GUID", New String() {guid})


            ' An unknown name reaches the final Else and returns False after the root entries are
            ' already in the file, and no text file is written.
            If IsWaterSurfaceFile(SourceFilename) Then

                'WRITE THE WATER SURFACE FOLDER
                Dim wseGroup As String = dsGroup & "/Water Surface Elevation (63)"
                hw.CreateGroup(wseGroup)
                hw.WriteAttribute(wseGroup, "Data Type", New Integer() {0})
                hw.WriteAttribute(wseGroup, "DatasetCompression", New Integer() {-1})
                ' Units follow the global unit setting: "m" for SI, otherwise "ft".
                Dim units As String = If(SharedData.Units = SharedData.EnumUnits.SIUnits, "m", "ft")
                hw.WriteAttribute(wseGroup, "DatasetUnits", New String() {units})
                hw.WriteAttribute(wseGroup, "Grouptype", New String() {"DATASET SCALAR"})
                hw.WriteAttribute(wseGroup, "TimeUnits", New String() {"Seconds"})

                'WRITE THE fort63 Properties Group
                Dim wsePropsGroup As String = wseGroup & "/PROPERTIES"
                hw.CreateGroup(wsePropsGroup)
                hw.WriteAttribute(wsePropsGroup, "Grouptype", New String() {"PROPERTIES"})
                hw.WriteArray(wsePropsGroup & "/Object Type", New String() {"MESH2DDATAOBJ"})

                ' PlotLayer reads this null value back, and the loops below write -99999 for dry
                ' or missing nodes.
                hw.WriteArray(wsePropsGroup & "/nullvalue", New Single() {CSng(-99999)})

                hw.WriteArray(WaterSurfaceTimesDataset, profileTimes)

                'VALUES

                'Use the map points to create the fort63 values
                '2. For each time...
                Dim geomMapPoints As New RASGeometryMapPoints(correspondingResult.Geometry)
                ' Maps each mesh node to the RAS geometry so the renderer can sample results at
                ' those points.
                geomMapPoints.ComputeForPoints(theMesh, False, Nothing)

                Dim caches As New H5Assist.Caching.CacheCollection
                ' The renderer is built once and reused for every profile index in the loop.
                Dim renderer = New WaterSurfaceRenderer(correspondingResult, caches, 0.0)
                Dim profileData As Single() = Nothing

                Dim maxs(profileTimes.Length - 1) As Single
                Dim mins(profileTimes.Length - 1) As Single

                ' One row per timestep, each as wide as the mesh's node count, added through
                ' AddRows with the timestep as row index.
                hw.Create2dExtendibleDataset(WaterSurfaceValuesDataset, GetType(Single), 1, theMesh.PointMCount())

                ' A one-row buffer reused for every timestep and sized by the map point count.
                Dim rowOfData As Single(,) = New Single(0, geomMapPoints.InputCount - 1) {}

                For i As Integer = 0 To profileTimes.Count - 1

                    ' Fills profileData with one water surface value per node, using -9999 for
                    ' nodes with no value.
                    renderer.Compute(i, geomMapPoints, profileData, Nothing, Nothing)


                    For pDataIdx As Integer = 0 To profileData.Count - 1
                        ' Both the row written to the file and profileData are switched to -99999,
                        ' so the min/max scan below can skip the same nodes.
                        If profileData(pDataIdx) = -9999 Then
                            profileData(pDataIdx) = -99999
                            rowOfData(0, pDataIdx) = -99999
                        Else
                            rowOfData(0, pDataIdx) = profileData(pDataIdx)
                        End If
                    Next

                    ' Appends this timestep's values as row i of the extendible Values dataset.
                    hw.AddRows(WaterSurfaceValuesDataset, rowOfData, 1, i)

                    ' Sentinels start the search; if every node is -99999 they stay unchanged and
                    ' are replaced below.
                    Dim theMax As Single = Single.MinValue
                    Dim theMin As Single = Single.MaxValue

                    'get maxs and mins
                    For pntIdx = 0 To theMesh.PointMCount() - 1
                        Dim valAtPnt = profileData(pntIdx)
                        ' Null nodes are left out, so a timestep with values 5, -99999 and 7 gives
                        ' a max of 7 and a min of 5.
                        If valAtPnt = CSng(-99999) Then
                            Continue For
                        End If

                        If valAtPnt > theMax Then
                            theMax = valAtPnt
                        End If

                        If valAtPnt < theMin Then
                            theMin = valAtPnt
                        End If
                    Next

                    ' A timestep with no valid nodes records -99999 as both its max and its min.
                    maxs(i) = If(theMax = Single.MinValue, CSng(-99999), theMax)
                    mins(i) = If(theMin = Single.MaxValue, CSng(-99999), theMin)

                Next

                'Write Mins and maxes
                hw.WriteArray(WaterSurfaceMaxDataset, maxs)
                ' One max and one min per timestep, in the same order as the Times dataset.
                hw.WriteArray(WaterSurfaceMinDataset, mins)

            ElseIf IsVelocityFile(SourceFilename) Then

                'WRITE THE VELOCITY FOLDER
                Dim velGroup As String = dsGroup & "/Depth-averaged Velocity (64)"
                ' The vector group and the magnitude group get the same Times, units and
                ' properties and differ only in Grouptype and value layout.
                Dim velMagGroup As String = dsGroup & "/Depth-averaged Velocity (64) mag"


                hw.CreateGroup(velGroup)
                hw.CreateGroup(velMagGroup)

                'Write the time paths
                hw.WriteArray(VelocityTimesDataset, profileTimes)
                ' Both groups use the same time array, in seconds from the first profile.
                hw.WriteArray(VelocityMagTimesDataset, profileTimes)

                hw.WriteAttribute(velGroup, "Data Type", New Integer() {0})
                hw.WriteAttribute(velMagGroup, "Data Type", New Integer() {0})

                hw.WriteAttribute(velGroup, "DatasetCompression", New Integer() {-1})
                hw.WriteAttribute(velMagGroup, "DatasetCompression", New Integer() {-1})

                ' Velocity units follow the same global setting: "m/s" for SI, otherwise "f/s".
                Dim units As String = If(SharedData.Units = SharedData.EnumUnits.SIUnits, "m/s", "f/s")


                hw.WriteAttribute(velGroup, "DatasetUnits", New String() {units})
                hw.WriteAttribute(velMagGroup, "DatasetUnits", New String() {units})

                hw.WriteAttribute(velGroup, "Grouptype", New String() {"DATASET VECTOR"})
                hw.WriteAttribute(velMagGroup, "Grouptype", New String() {"DATASET SCALAR"})


                hw.WriteAttribute(velGroup, "TimeUnits", New String() {"Seconds"})
                hw.WriteAttribute(velMagGroup, "TimeUnits", New String() {"Seconds"})

                'WRITE THE fort64 Properties Group
                'Write velocities and magnitude properties groups and values
                Dim velPropsGroup As String = velGroup & "/PROPERTIES"
                Dim velMagPropsGroup As String = velMagGroup & "/PROPERTIES"


                hw.CreateGroup(velPropsGroup)
                hw.CreateGroup(velMagPropsGroup)

                hw.WriteAttribute(velPropsGroup, "Grouptype", New String() {"PROPERTIES"})
                hw.WriteAttribute(velMagPropsGroup, "Grouptype", New String() {"PROPERTIES"})

                hw.WriteArray(velPropsGroup & "/Object Type", New String() {"MESH2DDATAOBJ"})
                hw.WriteArray(velMagPropsGroup & "/Object Type", New String() {"MESH2DDATAOBJ"})


                ' The velocity groups write the -99999 null too, but the loop below zero-fills
                ' missing values, so -99999 never appears in the velocity data.
                hw.WriteArray(velPropsGroup & "/nullvalue", New Single() {CSng(-99999)})
                hw.WriteArray(velMagPropsGroup & "/nullvalue", New Single() {CSng(-99999)})


                'VALUES

                'Use the map points to create the fort64 values
                '2. For each time...
                Dim geomMapPoints As New RASGeometryMapPoints(correspondingResult.Geometry)
                geomMapPoints.ComputeForPoints(theMesh, False, Nothing)

                Dim caches As New H5Assist.Caching.CacheCollection
                ' Unlike the water surface renderer, this one also needs terrain elevations at the
                ' points, computed below.
                Dim renderer = New VelocityRenderer(correspondingResult, caches)
                Dim magData As Single() = Nothing
                Dim xComponentData As Single() = Nothing
                Dim yComponentData As Single() = Nothing

                Dim maxs(profileTimes.Length - 1) As Single
                Dim mins(profileTimes.Length - 1) As Single

                ' Only the magnitude values are added row by row; the x/y values are gathered in
                ' memory and written at the end.
                hw.Create2dExtendibleDataset(VelocityMagValuesDataset, GetType(Single), 1, theMesh.PointMCount())


                ' Indexed as [timestep, node, component], with component 0 for x and 1 for y.
                Dim velStackedData = New Single(profileTimes.Length - 1, theMesh.PointMCount() - 1, 1) {}


                'grab the terrain elevations at the mesh points
                Dim pntElevations = terrain.ComputePointElevations(theMesh)

                ' A reusable one-row buffer for the magnitude values, as in the water surface
                ' branch.
                Dim rowOfData As Single(,) = New Single(0, geomMapPoints.InputCount - 1) {}

                For i As Integer = 0 To profileTimes.Count - 1

                    ' Fills the x, y and magnitude arrays for profile i, one value per mapped
                    ' point.
                    renderer.Compute(i, geomMapPoints, pntElevations, xComponentData, yComponentData, magData, Nothing)

                    ' Any -9999 from the renderer becomes 0, so dry nodes are stored as zero
                    ' velocity rather than as nulls.
                    For pDataIdx As Integer = 0 To magData.Count - 1
                        If magData(pDataIdx) = -9999 Then
                            magData(pDataIdx) = 0 'ZERO FILL
                        End If
                        If xComponentData(pDataIdx) = -9999 Then
                            xComponentData(pDataIdx) = 0 'ZERO FILL
                        End If
                        If yComponentData(pDataIdx) = -9999 Then
                            yComponentData(pDataIdx) = 0 'ZERO FILL
                        End If

                        If magData(pDataIdx) = -9999 Then
                            rowOfData(0, pDataIdx) = CSng(0.0)
                        Else
                            rowOfData(0, pDataIdx) = magData(pDataIdx)
                        End If
                    Next

                    ' Appends the magnitude row for timestep i to the extendible dataset.
                    hw.AddRows(VelocityMagValuesDataset, rowOfData, 1, i)

                    Dim theMax As Single = Single.MinValue
                    Dim theMin As Single = Single.MaxValue


                    'get maxs and mins
                    For pntIdx = 0 To theMesh.PointMCount() - 1
                        ' The x and y components go into the stacked array for this timestep as
                        ' each node is visited.
                        velStackedData(i, pntIdx, 0) = xComponentData(pntIdx)
                        velStackedData(i, pntIdx, 1) = yComponentData(pntIdx)

                        Dim valAtPnt = magData(pntIdx)
                        If valAtPnt > theMax Then
                            theMax = valAtPnt
                        End If

                        If valAtPnt < theMin Then
                            theMin = valAtPnt
                        End If
                    Next

                    ' The zero-filled nodes are included, so a timestep with a dry node and other
                    ' speeds of 1.2 and 0.4 gets a min of 0 and a max of 1.2.
                    maxs(i) = theMax
                    mins(i) = theMin

                Next

                'Create the dataset
                hw.WriteArray(VelocityValuesDataset, velStackedData)


                'Write Mins and maxes
                hw.WriteArray(VelocityMagMaxDataset, maxs)
                ' The magnitude maxima and minima are written to both groups, so the vector
                ' group's Maxs and Mins hold speeds, not components.
                hw.WriteArray(VelocityMaxDataset, maxs)
                hw.WriteArray(VelocityMagMinDataset, mins)
                hw.WriteArray(VelocityMinDataset, mins)
            Else
                ' The velocity branch's Else: the file keeps only its root entries and the text
                ' file step is skipped.
                Return False 'AN ERROR
            End If
        End Using

        ' The text file is built by reading back the HDF5 file just closed, so it matches what was
        ' stored.
        WriteTheTextFile()

        Return True

    End Function

    ''' <summary>
    ''' Writes fort.63 or fort.64 next to the HDF5 file: a header, then for each timestep a line
    ''' with its time and index followed by one numbered line per node.
    ''' </summary>
    Private Sub WriteTheTextFile()

        Using hr = New H5Assist.H5Reader(SourceFilename)

            Dim theText = New System.Text.StringBuilder()

            'CREATE THE TEXT FILE
            Dim meshName As String = GetFeatureName(0)

            ' A layer with no name gets a default, so the header always has some text.
            If String.IsNullOrEmpty(meshName) Then
                meshName = "HEC-RAS Mesh"
            End If

            ' The name is cut to 24 characters; for example, a 30-character name keeps its first
            ' 24.
            meshName = meshName.Substring(0, Math.Min(24, meshName.Length))

            ' Fixed-width header: the name right-aligned in 32 columns, then "HEC-RAS" and the
            ' name again right-aligned in 24 columns each.
            theText.Append(meshName.PadLeft(32))
            theText.Append("HEC-RAS".PadLeft(24))
            theText.Append(meshName.PadLeft(24))
            theText.AppendLine()

            If IsWaterSurfaceFile(SourceFilename) Then

                Dim profileTimesFort63 As Double() = Nothing
                hr.ReadDataset(Of Double)(WaterSurfaceTimesDataset, profileTimesFort63)

                ' The header's time step comes from the first two stored times. With a single
                ' time step it is written as 0.
                Dim dt As Double = If(profileTimesFort63.Length > 1, profileTimesFort63(1) - profileTimesFort63(0), 0)

                Dim valuesfort63 As Single(,) = Nothing

                hr.ReadDataset(WaterSurfaceValuesDataset, valuesfort63)

                ' The second header line lists the timestep count and the node count (the Values
                ' width); the last field is 1 here and 2 in fort.64, matching the one or two
                ' values on each node line.
                theText.AppendLine(vbTab & vbTab & profileTimesFort63.Count.ToString() & vbTab & vbTab & valuesfort63.GetLength(1).ToString() & " 1800 " & vbTab & dt.ToString(CultureInfo.InvariantCulture) & vbTab & "1")

                ' Each timestep line gives the time in seconds and a zero-based index, followed by
                ' that row's node values.
                For i As Integer = 0 To profileTimesFort63.Length - 1
                    theText.AppendLine(vbTab & profileTimesFort63(i).ToString(CultureInfo.InvariantCulture) & vbTab & i.ToString)

                    For j As Integer = 0 To valuesfort63.GetLength(1) - 1

                        ' Nodes are numbered from 1, and values are written with the invariant
                        ' culture so a decimal point is used whatever the locale.
                        theText.AppendLine(vbTab & vbTab & (j + 1).ToString() & vbTab & valuesfort63(i, j).ToString(CultureInfo.InvariantCulture))

                    Next
                Next

                ' Any existing fort.63 in the folder is replaced.
                Dim pathtoTxt As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(SourceFilename), "fort.63")
                If System.IO.File.Exists(pathtoTxt) Then
                    System.IO.File.Delete(pathtoTxt)
                End If
                System.IO.File.WriteAllText(pathtoTxt, theText.ToString())

            ElseIf IsVelocityFile(SourceFilename) Then
                Dim profileTimesFort64 As Double() = Nothing
                hr.ReadDataset(Of Double)(VelocityTimesDataset, profileTimesFort64)

                ' As for fort.63, dt comes from the first two stored times and is 0 for a single
                ' time step.
                Dim dt As Double = If(profileTimesFort64.Length > 1, profileTimesFort64(1) - profileTimesFort64(0), 0)

                Dim valuesfort64 As Single(,,) = Nothing

                hr.ReadDataset(VelocityValuesDataset, valuesfort64)

                ' The node count comes from the second dimension of the [time, node, component]
                ' velocity array.
                theText.AppendLine(vbTab & vbTab & profileTimesFort64.Count.ToString() & vbTab & vbTab & valuesfort64.GetLength(1).ToString() & " 1800 " & vbTab & dt.ToString(CultureInfo.InvariantCulture) & vbTab & "2")

                For i As Integer = 0 To profileTimesFort64.Length - 1
                    theText.AppendLine(vbTab & profileTimesFort64(i).ToString(CultureInfo.InvariantCulture) & vbTab & i.ToString)
                    For j As Integer = 0 To valuesfort64.GetLength(1) - 1
                        ' Each node line has the x and then the y component; the magnitude is not
                        ' written to the text file.
                        theText.AppendLine(vbTab & vbTab & (j + 1).ToString() & vbTab & valuesfort64(i, j, 0).ToString(CultureInfo.InvariantCulture) & vbTab & valuesfort64(i, j, 1).ToString(CultureInfo.InvariantCulture))
                    Next
                Next

                ' Any existing fort.64 in the folder is replaced, like fort.63.
                Dim pathToTxt As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(SourceFilename), "fort.64")

                If System.IO.File.Exists(pathToTxt) Then
                    System.IO.File.Delete(pathToTxt)
                End If
                System.IO.File.WriteAllText(pathToTxt, theText.ToString())

            End If

        End Using

    End Sub

    ''' <summary>
    ''' Gives the label passed to the base constructor, worked out from the file name; names that
    ''' are neither fort63 nor fort64 give "Unknown".
    ''' </summary>
    Shared Function WaterSurfaceOrVelocityFile(filename As String) As String

        If IsWaterSurfaceFile(filename) Then
            Return "Water Surface"
        Else
            If IsVelocityFile(filename) Then
                Return "Velocity"
            Else
                Return "Unknown"
            End If
        End If

    End Function

    ''' <summary>
    ''' Same labels chosen by a flag, so this overload never returns "Unknown".
    ''' </summary>
    Shared Function WaterSurfaceOrVelocityFile(isWaterSurface As Boolean) As String

        If isWaterSurface Then
            Return "Water Surface"
        Else
            Return "Velocity"
        End If

    End Function

    ''' <summary>
    ''' Ignores the folder and extension and compares case-insensitively, so both "FORT63.H5" and
    ''' "fort63.txt" count as water surface files.
    ''' </summary>
    Shared Function IsWaterSurfaceFile(filename As String) As Boolean
        If System.String.Equals(System.IO.Path.GetFileNameWithoutExtension(filename), "fort63", StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the same rule as IsWaterSurfaceFile with "fort64", so no name can pass both checks.
    ''' </summary>
    Shared Function IsVelocityFile(filename As String) As Boolean
        If System.String.Equals(System.IO.Path.GetFileNameWithoutExtension(filename), "fort64", StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
