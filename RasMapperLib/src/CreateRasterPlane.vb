' Builds a GeoTIFF whose cell values lie on the plane z = a·x + b·y + c. The browse dialog only
' fills tbFilename. Create parses eight text boxes and writes a float TIFF by evaluating a
' per-cell function. It then georeferences the TIFF and records its path in FileCreated before
' closing. FileCreated stays unset if the form closes through Cancel or any error path.
Imports System.Windows.Forms
Imports System.Drawing.Imaging

Public Class CreateRasterPlane

    ''' <summary>
    ''' Assigned only after the file is written and georeferenced, so callers can check it once the
    ''' form has closed.
    ''' </summary>
    Public FileCreated As String

    Private Sub cmdBrowseFile_Click(sender As Object, e As EventArgs) Handles cmdBrowseFile.Click

        Using dlg As New SaveFileDialog

        ' The terrain folder is preferred, then the RasMap folder; if neither exists, the dialog
        ' keeps its default directory.
        If IO.Directory.Exists(SharedData.TerrainDestinationFolder) Then
            dlg.InitialDirectory = SharedData.TerrainDestinationFolder
        ElseIf IO.Directory.Exists(SharedData.RasMapFolder) Then
            dlg.InitialDirectory = SharedData.RasMapFolder
        End If

        dlg.Title = "Enter the filename for the new Raster Layer"
        dlg.Filter = "GeoTif (*.tif)|*.tif"

        If dlg.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return

        Dim s As String = dlg.FileName
        ' The check ignores case, so "plane.TIF" is kept as chosen.
        If Not s.EndsWith(".tif", StringComparison.OrdinalIgnoreCase) Then s = s & ".tif"

        tbFilename.Text = s

        End Using

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        Me.Close()

    End Sub

    Private Sub btnCreate_Click(sender As Object, e As EventArgs) Handles btnCreate.Click
        Dim FilesSelected As New List(Of String)
        Dim aVal As Double
        Dim bVal As Double
        Dim cVal As Double
        Dim leftVal As Double
        Dim topVal As Double
        Dim cellval As Double
        Dim widthpx As Integer
        Dim heightpx As Integer

        Dim bOk As Boolean = True
        bOk = bOk AndAlso Double.TryParse(tbA.Text, aVal)
        bOk = bOk AndAlso Double.TryParse(tbB.Text, bVal)
        bOk = bOk AndAlso Double.TryParse(tbC.Text, cVal)
        bOk = bOk AndAlso Double.TryParse(tbLeft.Text, leftVal)
        bOk = bOk AndAlso Double.TryParse(tbTop.Text, topVal)
        bOk = bOk AndAlso Double.TryParse(tbCellSize.Text, cellval)
        bOk = bOk AndAlso Integer.TryParse(tbWidthPx.Text, widthpx)
        bOk = bOk AndAlso Integer.TryParse(tbHeightPx.Text, heightpx)


        If Not bOk Then
            MessageBox.Show("Could not parse arguments.")
            Return
        End If

        ' A zero cell size would put every cell at the same map point.
        If cellval <= 0 Then
            MessageBox.Show("Bad arguments.")
            Return
        End If

        ' Each value is taken at the cell's top-left corner, and rows run downward from the top.
        ' For example, with left=100, top=500, cell=10, a=0.1, b=0 and c=5, cell (2,3) gives
        ' x=130, y=480 and z=18.
        Dim writeFunc = Function(row As Integer, col As Integer) As Single
                            Dim x As Double = leftVal + cellval * col
                            Dim y As Double = topVal - cellval * row
                            Dim z As Double = aVal * x + bVal * y + cVal
                            Return CType(z, Single)
                        End Function

        Dim OutFilename As String = tbFilename.Text
        ' Deleting the file first makes the existence check below reflect this write, not a file
        ' left from an earlier run.
        If IO.File.Exists(OutFilename) Then IO.File.Delete(OutFilename)
        TiffAssist.FloatTiffWriter.Write(OutFilename, widthpx, heightpx, writeFunc, Nothing)

        If Not IO.File.Exists(OutFilename) Then
            MessageBox.Show("An error occurred - file was not generated.")
            Return
        End If

        ' Uses the same left, top and cell size as writeFunc, so each pixel value matches its map
        ' location.
        InterpolatedLayer.AddGeoreferencing(OutFilename, leftVal, topVal, cellval)

        Me.FileCreated = OutFilename

        Me.Close()
    End Sub
End Class
