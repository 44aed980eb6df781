' Writes the layer to a tiled float TIFF and lets the user locate dependency files that cannot be
' found. Export walks the writer's tiles row by row and builds a 256 by 256 raster over each
' tile's ground footprint. A caller-supplied function fills the cell values, and georeferencing is
' added after the writer closes. The locating routine repeats a file dialog until the chosen file
' has the required type and matching classifications, or until the user gives up.
Imports Geospatial.Vectors
Imports Utility.Extensions
Imports Utility.Extensions.StringExtensions
Imports Utility.Files
Imports Geospatial.Rasters.Classifications
Imports Geospatial.Core
Imports System.IO
Imports System.Windows.Forms
Imports H5Assist
Imports TiffAssist

Partial Public Class LandCoverLayer
    Inherits Layer

    ''' <summary>
    ''' Cell counts are the extent size divided by cellSize, rounded by CInt. For example, a width
    ''' of 1000 with cellSize 2 gives 500 columns, which the writer covers with 256-cell tiles.
    ''' </summary>
    Public Sub Export(ByVal tiffExportFilename As String, ByVal cellSize As Double, getTileValues As Func(Of Single(), RasterM, Single()))
        Dim ext As Extent = Me.Extent

        Dim numXCells = CInt(ext.Width / cellSize)
        Dim numYCells = CInt(ext.Height / cellSize)

        Dim metadata As New TiffMetadata(Of Single)(VariableNoData, RoundTo.None)
        Using writer As New FloatTiffWriter(tiffExportFilename, numXCells, numYCells, True, metadata, "", True)

            Dim xTiles = writer.GetNumTilesWide()
            Dim yTiles = writer.GetNumTilesTall()
            For tileRow = 0 To yTiles - 1
                For tileCol = 0 To xTiles - 1
                    ' Tiles are numbered row by row: with 2 tiles across, the tile in row 1,
                    ' column 0 gets index 2.
                    Dim tileInd = (tileRow * xTiles) + tileCol
                    Dim tileXOffset = tileCol * 256
                    Dim tileYOffset = tileRow * 256
                    ' Tiles start at the top-left corner and step right and down. With cellSize 2,
                    ' tile column 1 starts 512 units right of the left edge, and Y decreases
                    ' downward from the top.
                    Dim tileXCoord As Double = ext.Left + (tileXOffset * cellSize)
                    Dim tileYCoord As Double = ext.Top - (tileYOffset * cellSize)
                    Dim tileXCoordSecond As Double = tileXCoord + 256 * cellSize
                    Dim tileYCoordSecond As Double = tileYCoord - 256 * cellSize

                    Dim denseRaster As New RasterM(256, 256, tileXCoordSecond, tileXCoord, tileYCoord, tileYCoordSecond)
                    ' Every cell starts as VariableNoData, so cells the callback does not set stay
                    ' as no data.
                    Dim tileValues(65535) As Single '  256x256
                    Utility.Math.ArraySetAll(tileValues, VariableNoData)
                    tileValues = getTileValues(tileValues, denseRaster)
                    writer.WriteTile(tileInd, tileValues)
                Next
            Next
        End Using

        ' Georeferencing is added after the writer is disposed, using the extent's top-left corner
        ' and the same cell size.
        InterpolatedLayer.AddSRSGeorefAddo(tiffExportFilename, numXCells, numYCells, ext.Left, ext.Top, cellSize, False, Nothing, Nothing, Nothing)
    End Sub

#Region " Static "


    ''' <summary>
    ''' Asks whether a missing dependency exists elsewhere and, on Yes, repeats a file dialog. A
    ''' candidate must be .h5 or .hdf and its type attribute must equal virtualDepType; a file
    ''' without the attribute counts as LandCover. It must also pass
    ''' ValidateLayerIsVirtualDependency against hr, and only then is newFN set and True returned.
    ''' Cancelling the dialog or declining a retry gives "Import cancelled". Answering No at the
    ''' first prompt reports the file as missing, and a path that exists returns False with newFN
    ''' Nothing.
    ''' </summary>
    Private Shared Function UserReconfigPointers(hr As H5Reader, depPath As String, virtualDepType As String, ByRef newFN As String, ByRef errMessage As String) As Boolean
        newFN = Nothing
        If (Not FileExistsLong(depPath)) Then
            Dim result = MessageBox.Show("Could not find required data file " & depPath.InSingleQuotes() & ", does this file exist somewhere else?", "Could not find required data file", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If (result = DialogResult.Yes) Then
                While True
                    Using ofd = New OpenFileDialog()
                    Dim pathToCheck = ""
                    If Not Directory.Exists(pathToCheck) Then pathToCheck = SharedData.RasMapFolder
                    If Directory.Exists(pathToCheck) Then ofd.InitialDirectory = pathToCheck
                    ofd.Title = "Locate " & Path.GetFileName(depPath)
                    ofd.Filter = shdfFilterSuffix
                    If (ofd.ShowDialog() <> DialogResult.OK) Then Exit While
                    Dim mismatchMsg As String = ""
                    ' A file with any other extension produces no mismatch message, so the dialog
                    ' reopens without asking.
                    If (ofd.FileName.EndsWith(".h5", StringComparison.OrdinalIgnoreCase) OrElse ofd.FileName.EndsWith(".hdf", StringComparison.OrdinalIgnoreCase)) Then
                        Try
                            Dim fileType As String
                            Using typeReader = New H5Reader(ofd.FileName)
                                If typeReader.ExistsAsAttribute("/", sType) Then
                                    fileType = typeReader.TryReadStringAttributeScalar("/", sType, "")
                                Else
                                    fileType = LandCoverType.LandCover.ToString()
                                End If
                            End Using
                            If (fileType = virtualDepType) Then
                                ' The candidate is loaded as a layer so that its classification
                                ' can be compared with the recorded dependency columns.
                                Dim lcl = New LandCoverLayer(ofd.FileName)
                                If (ValidateLayerIsVirtualDependency(hr, lcl, virtualDepType)) Then '  ok, it's all good.
                                    newFN = ofd.FileName
                                    Return True
                                End If
                                mismatchMsg = "The classifications of the landcover file you selected do not match the dependency's classifications."
                            Else
                                mismatchMsg = "The landcover file that you selected did not match the dependency's type." & vbCrLf &
                                    "You selected a landcover file with type of " & fileType & ", but this dependency requires type " & virtualDepType

                            End If
                        Catch ex As Exception
                            ' A read error on the candidate becomes the retry message instead of
                            ' ending the search.
                            mismatchMsg = ex.Message
                        End Try
                    End If
                    If (Not String.IsNullOrEmpty(mismatchMsg)) Then
                        If MessageBox.Show(mismatchMsg & vbCrLf &
                                           "Try looking for " & System.IO.Path.GetFileName(depPath) & " again?", "Please Try Again", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.No Then
                            Exit While
                        End If
                    End If
                    End Using
                End While

                errMessage = "Import cancelled"
                Return False
            Else
                If (result = DialogResult.No) Then
                    errMessage = "Required data file " & depPath.InSingleQuotes() & " does not exist."
                    Return False
                ElseIf (result = DialogResult.Cancel) Then
                    errMessage = "Import cancelled"
                    Return False
                End If
            End If
        End If
        Return False
    End Function

#End Region 'Static

End Class
