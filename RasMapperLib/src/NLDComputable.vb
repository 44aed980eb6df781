' Downloads levee data one table at a time and merges the results into three map layers. Run calls
' NLD.GetNLDLeveesSerial for each table name and loads the returned shapefiles. It keeps only
' layers that have features, sorting them into centerline, floodwall and leveed-area lists.
' Complete combines each list into one shapefile in the download directory, adds it to the map's
' layer group, checks it, and deletes the per-table source files. Initialize must come first,
' because Run and Complete both write to the progress display it stores, and Complete reads the
' lists Run fills.
Imports Geospatial.GDALAssist

Public Class NLDComputable
    Implements RasMapperLib.Progress.IAmComputable

    Private _cw As Progress.IDisplayProgress
    Private _tableNames As List(Of String)
    Private _downloadDir As String
    Private _layerNamePrefix As String

    ''' <summary>
    ''' Filled across all tables in Run and read in Complete; each list holds only layers that
    ''' loaded with at least one feature and cast to the list's layer type.
    ''' </summary>
    Private _clineLayers As New List(Of PolylineFeatureLayer)
    Private _fwallLayers As New List(Of PolylineFeatureLayer)
    Private _leveeAreaLayers As New List(Of PolygonFeatureLayer)

    Public Sub New(ByVal tablenames As List(Of String), ByVal downloadDirectory As String, ByVal layerNamePrefix As String)
        _tableNames = tablenames
        _downloadDir = downloadDirectory
        _layerNamePrefix = layerNamePrefix
    End Sub

    Public Sub Initialize(ByVal cw As Progress.IDisplayProgress) Implements Progress.IAmComputable.Initialize
        _cw = cw
        _cw.SetHeaderText("Compute Window - Downloading NLD Data")
    End Sub

    Public Sub Run(ProgressReport As Action(Of Integer), CheckPendingCancellation As Func(Of Boolean)) Implements Progress.IAmComputable.Run

        Dim fileNames As New List(Of String)
        Dim _timer As New Stopwatch()

        _cw.AddLine("Querying " & _tableNames.Count.ToString & " tables...")
        _cw.AddBarrier()

        For i As Integer = 0 To _tableNames.Count - 1
            ' VB "/" divides as floating point before CInt rounds, so with 3 tables this reports
            ' 0, 33 and 67 before each table, and 100 is reported after the loop.
            ProgressReport(CInt(100 * i / _tableNames.Count))
            Dim tableName = _tableNames(i)
            Try
                _cw.StepStart(_timer, tableName & " (" & (i + 1).ToString & " of " & _tableNames.Count.ToString & ")...")
                Dim clineFilenames() As String = Nothing
                Dim fwFilenames() As String = Nothing
                Dim leveeAreaFilenames() As String = Nothing
                ' A one-element array downloads a single table per call, so an error or an empty
                ' result affects only that table; the three filename arrays start as Nothing and
                ' are read back after the call.
                NLD.GetNLDLeveesSerial({tableName}, SharedData.SRSFilename, _downloadDir, clineFilenames, fwFilenames, leveeAreaFilenames, ProgressReport, CheckPendingCancellation, AddressOf _cw.SetActiveProcess)
                ' On cancellation the method leaves at once, without StepStop or the final 100
                ' report; layers gathered from earlier tables stay in the lists.
                If CheckPendingCancellation() Then Return
                _cw.StepStop(_timer)

                'Check to make sure something was downloaded.
                If clineFilenames Is Nothing OrElse clineFilenames.Count = 0 OrElse _
                        fwFilenames Is Nothing OrElse fwFilenames.Count = 0 OrElse _
                        leveeAreaFilenames Is Nothing OrElse leveeAreaFilenames.Count = 0 Then
                    ' The table is skipped if any one of the three kinds returned no files, even
                    ' when the other two kinds did.
                    _cw.AddLine(vbTab & "--Unknown Error--", Color.Red)
                    Continue For
                End If

                Dim foundLayers As Integer = 0
                ' The lambda captures foundLayers, so its three calls below add up the layers
                ' found for this table. A file that fails to load or has no features is deleted
                ' and left out of the list.
                Dim buildList = Function(layerFilenames As String()) As List(Of FeatureLayer)
                                    Dim newList As New List(Of FeatureLayer)
                                    For Each fname In layerFilenames
                                        Dim lname = IO.Path.GetFileNameWithoutExtension(fname)
                                        Dim lyr = ShapefileStorage.LoadFeatureLayerShell(fname)
                                        If lyr Is Nothing OrElse lyr.FeatureCount = 0 Then
                                            ShapefileStorage.Delete(fname)
                                            Continue For
                                        End If
                                        ' The layer takes the file name without its folder or
                                        ' extension, so "dir\abc.shp" becomes "abc".
                                        lyr.Name = lname
                                        _cw.AddLine(vbTab & "Table found: " & lname, Color.ForestGreen)
                                        newList.Add(lyr)
                                        foundLayers += 1
                                    Next
                                    Return newList
                                End Function
                For Each lyr In buildList(clineFilenames)
                    ' A layer that isn't a polyline layer is dropped here, though buildList has
                    ' already counted it in foundLayers.
                    Dim X = TryCast(lyr, PolylineFeatureLayer)
                    If X IsNot Nothing Then _clineLayers.Add(X)
                Next
                For Each lyr In buildList(fwFilenames)
                    Dim X = TryCast(lyr, PolylineFeatureLayer)
                    If X IsNot Nothing Then _fwallLayers.Add(X)
                Next
                For Each lyr In buildList(leveeAreaFilenames)
                    Dim X = TryCast(lyr, PolygonFeatureLayer)
                    If X IsNot Nothing Then _leveeAreaLayers.Add(X)
                Next
                If foundLayers = 0 Then _cw.AddLine(vbTab & "No data found.", Color.Red)
            Catch ex As Exception
                ' The exception ends only the current table; the loop goes on with the next one.
                _cw.AddLine("Error during download:" & vbCr & ex.Message, Color.Red)
            End Try
        Next
        ProgressReport(100)
    End Sub


    Public Sub Complete() Implements Progress.IAmComputable.Complete
        Dim lname, fpath As String
        'Centerlines
        lname = _layerNamePrefix & "_Centerlines"
        ' No extension is added here; CombineSaveLayers adds ".shp", so prefix "P" and folder
        ' "D:\out" give "D:\out\P_Centerlines.shp".
        fpath = _downloadDir & System.IO.Path.DirectorySeparatorChar & lname
        ' The combined layer is created, saved and added even when the list is empty, so the layer
        ' appears in the map whether or not any table returned data.
        Dim newlyr = CombineSaveLayers(_clineLayers, lname, fpath)
        SharedData.RasMapper.MapLayersGroup.Nodes.Add(newlyr)
        newlyr.Checked = True
        ' The per-table files are deleted only after their features have been copied into the
        ' saved combined layer.
        For Each x In _clineLayers
            x.DeleteSourceFiles()
        Next

        'Flood Barriers
        lname = _layerNamePrefix & "_Floodwalls"
        fpath = _downloadDir & System.IO.Path.DirectorySeparatorChar & lname
        Dim newlyr2 = CombineSaveLayers(_fwallLayers, lname, fpath)
        SharedData.RasMapper.MapLayersGroup.Nodes.Add(newlyr2)
        newlyr2.Checked = True
        For Each x In _fwallLayers
            x.DeleteSourceFiles()
        Next

        'Leveed Areas
        lname = _layerNamePrefix & "_LeveedAreas"
        fpath = _downloadDir & System.IO.Path.DirectorySeparatorChar & lname
        Dim newlyr3 = CombineSaveLayers(_leveeAreaLayers, lname, fpath)
        SharedData.RasMapper.MapLayersGroup.Nodes.Add(newlyr3)
        newlyr3.Checked = True
        For Each x In _leveeAreaLayers
            x.DeleteSourceFiles()
        Next

        _cw.AddBarrier()
        _cw.AddLine("NLD Download complete.", Color.ForestGreen)
        ' Redraws once, after all three layers have been added.
        SharedData.RASMapperReplot(Nothing)
    End Sub

    ''' <summary>
    ''' These overloads pick the new layer type from the list's element type, then hand off to the
    ''' generic version.
    ''' </summary>
    Private Function CombineSaveLayers(inputLayers As List(Of PolylineFeatureLayer), layerName As String, outputFilenamePrefix As String) As PolylineFeatureLayer
        Return CombineSaveLayers(Of PolylineFeatureLayer)(New PolylineFeatureLayer(layerName), inputLayers, outputFilenamePrefix)
    End Function

    Private Function CombineSaveLayers(inputLayers As List(Of PolygonFeatureLayer), layerName As String, outputFilenamePrefix As String) As PolygonFeatureLayer
        Return CombineSaveLayers(Of PolygonFeatureLayer)(New PolygonFeatureLayer(layerName), inputLayers, outputFilenamePrefix)
    End Function

    ''' <summary>
    ''' Features are copied in list order, which follows the table order in Run. ChangeExtension
    ''' adds ".shp" or replaces any existing extension.
    ''' </summary>
    Private Function CombineSaveLayers(Of T As FeatureLayer)(combined As T, inputLayers As List(Of T), outputFilenamePrefix As String) As T
        For Each lay In inputLayers
            combined.CopyFeaturesAndAttributes(lay)
        Next
        Dim fname = IO.Path.ChangeExtension(outputFilenamePrefix, ".shp")
        combined.SourceFilename = fname
        combined.Save()
        Return combined
    End Function
End Class
