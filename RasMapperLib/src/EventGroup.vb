' Provides the "Event Data" node in the layer tree and builds its right-click menu.
' LoadContextMenuItems adds the base items first and then an "Add New Precipitation Layer" entry.
' When DebugMode is on, it also adds three more entries: one loads a single NetCDF file as a
' raster layer, one scans a directory tree for NetCDF files, and one opens a GDAL raster with
' subdatasets so the user can pick one band set as a layer. New layers go into
' RasMapper.MapLayersGroup through AddIfNotContains.
Imports Utility.Files.Paths

Public Class EventGroup
    Inherits BaseGroup

    ''' <summary>
    ''' Text shown in the tree; the XML name below differs because XML element names cannot contain
    ''' spaces.
    ''' </summary>
    Public Const sEventData As String = "Event Data"
    Public Const sEventDataXML As String = "EventData"

    Private _precipGroup As GroupLayer
    Private _windGroup As GroupLayer
    Private _observedDataGroup As GroupLayer

    Public Overrides ReadOnly Property NodeName As String
        Get
            Return sEventData
        End Get
    End Property

    Public Overrides ReadOnly Property NodeText As String
        Get
            Return sEventData
        End Get
    End Property
    Public Overrides ReadOnly Property XMLNodeName As String
        Get
            Return sEventDataXML
        End Get
    End Property

    ''' <summary>
    ''' Called each time the menu opens, with a cancellable event, so the items are rebuilt on every
    ''' opening.
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        With ContextMenuStrip
            .Items.Add("Add New Precipitation Layer", Nothing, Sub(ob, ev)

                                                               End Sub)

            ' The entries below are offered only in debug mode.
            If DebugMode Then


                .Items.Add("Add NetCDF File", Nothing,
                           Sub(ob, ev)
                               Dim file As String = Utilities.Form.BrowseForFile("NetCDF File", "NetCDF File (*.nc)|*.nc")
                               ' An empty path means the browse dialog was cancelled; otherwise
                               ' the layer is named after the file, so "storm.nc" becomes "storm".
                               If file <> "" Then
                                   Dim newRaster = New NetCDFRasterLayer(IO.Path.GetFileNameWithoutExtension(file), file)
                                   RasMapper.MapLayersGroup.AddIfNotContains(newRaster)
                               End If
                           End Sub)

                .Items.Add("Parse NetCDF Directory (DEBUG)", Nothing,
                           Sub(ob, ev)
                               Dim dirStr As String = InputBox("Root Directory?")
                               ' A cancelled or blank input box, or a path that does not exist,
                               ' does nothing.
                               If IO.Directory.Exists(dirStr) Then
                                   ' Searches every subdirectory and builds one NetCDFDescription
                                   ' per .nc file found.
                                   Dim fileNames = IO.Directory.GetFiles(dirStr, "*.nc", IO.SearchOption.AllDirectories)
                                   Dim sims As New Generic.List(Of NetCDFDescription)
                                   For Each filestr In fileNames

                                       sims.Add(New NetCDFDescription(filestr))

                                   Next
                               End If
                           End Sub)

                .Items.Add("Add MultiBand Raster (DEBUG)", Nothing,
                         Sub(ob, ev)
                             Dim file As String = Utilities.Form.BrowseForFile("Raster File", "All Files|*.*")
                             ' Requires a non-empty path that FileExistsLong confirms before GDAL
                             ' opens it.
                             If Not String.IsNullOrEmpty(file) Then
                                 If FileExistsLong(file) Then
                                     Try
                                         ' The GDAL raster is disposed when the block ends; any
                                         ' exception while opening it or reading its subdatasets
                                         ' ends in the generic message below.
                                         Using gr As New Geospatial.GDALAssist.GDALRaster(file)
                                             Dim sds = gr.GetSubDatasets
                                             ' Only rasters with at least one subdataset open the
                                             ' picker dialog; others add nothing.
                                             If sds.Count < 1 Then

                                             Else
                                                 Using gridFrm As New AddMultiBandRaster(file)
                                                 gridFrm.ShowDialog()

                                                 ' No subdataset selected, for example when the
                                                 ' dialog was closed, means no layer is added.
                                                 If String.IsNullOrEmpty(gridFrm.SelectedSubDataset) Then

                                                 Else
                                                     ' The layer is named after the file and bound to the
                                                     ' chosen subdataset.
                                                     Dim newLayer = New MultiBandInterpolatedLayer(IO.Path.GetFileNameWithoutExtension(file), file, gridFrm.SelectedSubDataset)
                                                     RasMapper.MapLayersGroup.AddIfNotContains(newLayer)
                                                 End If
                                                 End Using
                                             End If

                                         End Using
                                     Catch ex As Exception
                                         MessageBox.Show("Could not parse file as GDAL compatible raster.")
                                     End Try
                                 End If

                             End If

                         End Sub)

            End If

        End With

    End Sub

End Class
