' Loads a land cover layer from its HDF file after checking that every file it needs is present.
' It also reports how current the data is, through a data hash and a last-modified time. Loading
' may ask the user to relocate missing dependency files and rewrite the stored paths, but only
' after the reader is closed. The hash covers the HDF file, the TIFF when the layer has a raster,
' and the override polygons. The modified time covers the HDF file plus either the TIFF or the
' dependencies, so changes to those files show up.
Imports System.Windows.Forms
Imports Geospatial.Rasters
Imports Utility
Imports Utility.Extensions
Imports Utility.Files
Imports System.IO
Imports H5Assist
Imports Geospatial.Vectors
Imports Geospatial.Core.GdalUtils

Partial Public Class LandCoverLayer
    Inherits Layer

#Region " Static "

    ''' <summary>
    ''' Returns False with errMessage for a missing HDF file, a raster map without its .tif, a
    ''' missing dependency the user does not relocate, or a malformed version 1 file. Otherwise it
    ''' creates the layer, named after the file, and returns True. Exceptions are stored in
    ''' errMessage.
    ''' </summary>
    Public Shared Function TryLoadLayer(ByVal hdfFilename As String, ByRef lyr As LandCoverLayer, ByRef errMessage As String, ByVal Optional type As LandCoverType = LandCoverType.LandCover) As Boolean
        If Not FileExistsLong(hdfFilename) Then
            errMessage = hdfFilename.InSingleQuotes & " does not exist."
            Return False
        End If

        '  The file is in HDF format --> try to load it
        Dim layerName As String = Path.GetFileNameWithoutExtension(hdfFilename)


        Try
            Dim afterHrDisposeAction As Action = Nothing
            Using hr = New H5Reader(hdfFilename)
                If (hr.ExistsAsDataset(sRasterDataset)) Then
                    ' The TIFF must sit beside the HDF file with the same base name, so lc.hdf
                    ' needs lc.tif.
                    Dim tiffFN = Path.ChangeExtension(hdfFilename, ".tif")
                    If Not FileExistsLong(tiffFN) Then
                        errMessage = "Required data file " & tiffFN.InSingleQuotes() & " does not exist."
                        Return False
                    End If
                End If
                If hr.ExistsAsAttribute("/", sVirtualDependencies) Then
                    Dim wrapHDF = hdfFilename
                    Dim deps As String() = Nothing
                    hr.ReadAttribute(Of String)("/", sVirtualDependencies, deps)

                    Dim vdTypes As String() = Nothing
                    If hr.ExistsAsAttribute("/", sVirtualDependencyTypes) Then
                        hr.ReadAttribute(Of String)("/", sVirtualDependencyTypes, vdTypes)
                    End If

                    deps = (From fn As String In deps Select Utilities.Path.MakeAbsolute(fn, wrapHDF)).ToArray()
                    ' oldDeps starts as a copy and collects the replacements, so comparing it with
                    ' deps shows whether any path changed.
                    Dim oldDeps = CType(deps.Clone(), String())
                    Dim index As Integer = 0
                    For Each depPath In deps
                        If (Not FileExistsLong(depPath) AndAlso vdTypes IsNot Nothing) Then
                            Dim newFN As String = Nothing
                            ' vdTypes(index) gives the stored type for this path. If the user
                            ' cancels, the whole load ends.
                            If (Not UserReconfigPointers(hr, depPath, vdTypes(index), newFN, errMessage)) Then
                                Return False
                            End If
                            oldDeps(index) = newFN
                        ElseIf (Not FileExistsLong(depPath) AndAlso vdTypes Is Nothing) Then '  This should never run in the delivered EXE, only here for developing older files
                            errMessage = "Required data file " & depPath.InSingleQuotes() & " does not exist." & vbCrLf & "You should probably remake this layer, it's out of date (this message should not appear in production)"
                            Return False
                        End If
                        index += 1
                    Next

                    If Not oldDeps.SequenceEqual(deps) Then
                        ' The rewrite waits until the reader's Using block has ended, so the
                        ' writer does not open the file while the reader still holds it.
                        afterHrDisposeAction = Sub()
                                                   Using hw = New H5Writer(wrapHDF)
                                                       WriteDependencyPathNames(hw, oldDeps)
                                                   End Using
                                               End Sub
                    End If
                End If

                ' Only version 1 files are checked for the Names and IDs datasets.
                If GetVersion(hr).Major = 1 AndAlso Not IsCorrectlyFormatted(hr, errMessage) Then
                    Return False
                End If
            End Using

            If (afterHrDisposeAction IsNot Nothing) Then afterHrDisposeAction()

            lyr = New LandCoverLayer(layerName, hdfFilename, type)
            Return True
        Catch ex As Exception
            errMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Version 1 files need both a Names and an IDs dataset; the first one missing is reported.
    ''' </summary>
    Private Shared Function IsCorrectlyFormatted(hr As H5Reader, ByRef errMessage As String) As Boolean
        If Not hr.ExistsAsDataset(NAMES_HDF) Then
            errMessage = "Dataset Names does not exist."
            Return False
        ElseIf Not hr.ExistsAsDataset(IDS_HDF) Then
            errMessage = "Dataset IDs does not exist."
            Return False
        Else
            Return True
        End If
    End Function


#End Region 'Static

    ''' <summary>
    ''' Hashes last-write times rather than file contents: the TIFF time when the layer has a
    ''' raster, then the HDF time, then each override polygon and its class name. Returns Nothing
    ''' when the HDF file, or a needed TIFF, is missing.
    ''' </summary>
    Public Function ComputeDataHash() As Byte()
        If Not FileExistsLong(Me.HDFFilename) Then
            Return Nothing
        End If

        Dim dataHash = New Utility.Hash()
        If (HasRasterFile) Then
            If FileExistsLong(Me.TiffFilename) Then
                dataHash.Add(File.GetLastWriteTime(Me.TiffFilename))
            Else
                Return Nothing
            End If
        End If
        dataHash.Add(File.GetLastWriteTime(Me.HDFFilename))
        _overridePolygonLayer.HashAppend(dataHash)


        Return dataHash.HashBytes()
    End Function

    Public Overrides Function DateLastModified() As DateTime
        '  If the HDF date is earlier than rasterDate, return rasterDate
        If Not FileExistsLong(Me.HDFFilename) Then Return DateTime.MinValue

        Dim ret = File.GetLastWriteTime(Me.HDFFilename)


        ' In dependency mode the result is the latest of the HDF time and each dependency's own
        ' date, found recursively. Otherwise the TIFF time is used only when the layer has a
        ' raster and the TIFF exists.
        If (VirtualDependencyMode) Then
            Dim dependencies = EvaluateVirtualDependencies()
            ' If the dependencies cannot be resolved, the HDF time alone is returned.
            If (dependencies Is Nothing) Then
                Return ret
            End If
            For Each dep In dependencies
                Dim depLastDate = dep.DateLastModified()
                If (depLastDate > ret) Then ret = depLastDate
            Next
            Return ret
        Else
            Dim rasterDate = DateTime.MinValue
            If (HasRasterFile AndAlso FileExistsLong(Me.TiffFilename)) Then
                rasterDate = File.GetLastWriteTime(Me.TiffFilename)
            End If
            If ret > rasterDate Then Return ret Else Return rasterDate
        End If
    End Function
End Class
