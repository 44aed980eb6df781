Imports H5Assist
Imports Geospatial.GDALAssist
Imports TiffAssist
Imports HECTerrain

Namespace Terrain

    ''' <summary>
    ''' Terrain raster information, including descriptive strings, 
    ''' </summary>
    Partial Public Class RasterFileInfo

        ''' <summary>
        ''' File path, relative to the file that is passed into the constructor
        ''' </summary>
        Public Filename As String = ""

        ''' <summary>
        ''' Base TIFF filename
        ''' </summary>
        Public BaseName As String = ""

        ''' <summary>
        ''' Date of last write of Data layer
        ''' </summary>
        Public FileLastWrite As String = ""

        ''' <summary>
        ''' Group Name in the HDF file
        ''' </summary>
        Public Groupname As String = ""

        ''' <summary>
        ''' Specifies how the user has specified the rounding of elevations
        ''' </summary>
        Public Rounding As String = Nothing

        ''' <summary>
        ''' Map extent of the TIFF (native coordinates)
        ''' </summary>
        Public Extent As Extent

        ''' <summary>
        ''' Number of cells along the x direction
        ''' </summary>
        Public Cols As Int32

        ''' <summary>
        ''' Number of cells along the y direction
        ''' </summary>
        Public Rows As Int32

        ''' <summary>
        ''' Number of resolution levels
        ''' </summary>
        Public Levels As Int32

        ''' <summary>
        ''' Cell size at each resolution level (map units)
        ''' </summary>
        Public CellSize As Double() = Nothing

        ''' <summary>
        ''' Width of tiles in cells, at each resolution level
        ''' </summary>
        Public TileSize As Int32() = Nothing

        ''' <summary>
        ''' Tiles
        ''' </summary>
        Public TileRasters As RasterM() = Nothing

        ''' <summary>
        ''' RenderBlocks (avoids duplicate vertices at boundaries)
        ''' </summary>
        Public RenderBlockTiles As RasterM() = Nothing

        ''' <summary>
        ''' The Terrain group name is prefixed with "Terrain/"; if the TIFF file is absent, Extent,
        ''' grids and arrays stay unset and Levels stays 0.
        ''' </summary>
        Public Sub New(hr As H5Reader, basefilename As String, baseTerrain As String, groupname As String)
            Me.Groupname = "Terrain/" & groupname
            Dim relativeFilename As String = ""
            hr.ReadAttributeScalar(Me.Groupname, "File", relativeFilename)
            Me.Filename = basefilename & System.IO.Path.DirectorySeparatorChar & relativeFilename
            ' Strips the baseTerrain prefix plus one separator character, so relativeFilename must
            ' be longer than baseTerrain.
            Me.BaseName = relativeFilename.Substring(baseTerrain.Length + 1)
            Me.BaseName = System.IO.Path.GetFileNameWithoutExtension(BaseName)
            hr.ReadAttributeScalar(Me.Groupname, "File Last-Write", Me.FileLastWrite)

            If System.IO.File.Exists(Me.Filename) Then
                Dim corners As GDALAssist.Corners = GDALAssist.GDALRaster.GetFullNativeExtents(Me.Filename)
                Me.Extent = New Extent(corners.UpperRight.X, corners.LowerLeft.X, corners.UpperRight.Y, corners.LowerLeft.Y)

                Using ftr As New FloatTiffReader(Filename)
                    Me.Cols = ftr.GetImageWidth(0)
                    Me.Rows = ftr.GetImageHeight(0)

                    Dim tiffMetadata = ftr.GetTiffMetadata(0)
                    Me.Rounding = TiffBase.GetDescription(tiffMetadata.Rounding)

                    Me.Levels = ftr.GetNumDirectories()

                    ' One entry per TIFF directory; level 0 is full resolution.
                    ReDim Me.CellSize(Me.Levels - 1)
                    ReDim Me.TileSize(Me.Levels - 1)
                    ReDim Me.TileRasters(Me.Levels - 1)
                    ReDim Me.RenderBlockTiles(Me.Levels - 1)

                    'Map-coordinate extents of the TIFF
                    Dim minx As Double = Me.Extent.DeltaX
                    Dim miny As Double = Me.Extent.DeltaY

                    Dim cs As Double
                    For lvl As Int32 = 0 To Me.Levels - 1
                        If lvl = 0 Then
                            'Cell size in map units
                            Dim csx As Double = minx / ftr.GetImageWidth(lvl)
                            Dim csy As Double = miny / ftr.GetImageHeight(lvl)
                            ' The larger axis size is kept for both directions, e.g. width 1000
                            ' over 500 columns gives 2, height 990 over 500 rows gives 1.98, so 2
                            ' is used.
                            cs = Math.Max(csx, csy)
                        Else
                            'Just double the cell size this time.
                            cs = cs * 2
                        End If
                        ' Each level doubles the one before, so a base of 0.5 gives 0.5, 1, 2, 4.
                        Me.CellSize(lvl) = cs

                        Dim numTilesWide = ftr.GetNumTilesWide(lvl)
                        Dim numTilesTall = ftr.GetNumTilesTall(lvl)
                        Me.TileSize(lvl) = ftr.GetTileWidth(lvl)
                        ' Tile width in map units; 256 cells at cell size 2 gives 512.
                        Dim tileDim As Double = Me.TileSize(lvl) * cs
                        Dim x0 As Double = corners.UpperLeft.X
                        Dim y0 As Double = corners.UpperLeft.Y
                        ' The tile grid covers whole tiles from the upper-left corner, so it can
                        ' extend past the raster's right and bottom edges.
                        Me.TileRasters(lvl) = New RasterM(numTilesTall, numTilesWide,
                                                          x0 + numTilesWide * tileDim, x0, y0, y0 - numTilesTall * tileDim)

                        'Adjust for outer stitches inside every render block
                        x0 = x0 + cs * 0.5
                        y0 = y0 - cs * 0.5
                        ' x0 and y0 now sit at the centre of the first cell, half a cell right and
                        ' down, so render blocks run between cell centres.
                        Me.RenderBlockTiles(lvl) = New RasterM(numTilesTall, numTilesWide,
                                                               x0 + numTilesWide * tileDim, x0, y0, y0 - numTilesTall * tileDim)
                    Next

                    ' Reads the HDF min/max datasets, so it must run after Levels is known.
                    SetAllRasterNoData(hr)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Returns the first level whose cell size is strictly larger than desired; with sizes 1,
        ''' 2, 4, a request of 1 or 1.5 gives level 1 and 10 gives the last level.
        ''' </summary>
        Public Function ComputeLevel(desiredCellSize As Double) As Int32
            For lvl As Int32 = 0 To Me.Levels - 1
                If Me.CellSize(lvl) > desiredCellSize Then
                    Return lvl
                End If
            Next
            Return Me.CellSize.Count - 1
        End Function

        Private Sub SetAllRasterNoData(hr As H5Reader)
            'For each level, read each tile's min/max data and determine whether any 
            'part of the tile actually contains data.
            ReDim Me.TileHasAnyData(Me.Levels - 1)
            Dim minMaxData(0, 0) As Single
            For lvl As Int32 = 0 To Me.Levels - 1
                Dim minMaxName As String = HECTerrain.Terrain.GetMinMaxName(Filename, lvl)
                hr.ReadDataset(minMaxName, minMaxData)
                Me.TileHasAnyData(lvl) = New BitArray(minMaxData.GetLength(0))
                For tileidx As Int32 = 0 To minMaxData.GetLength(0) - 1
                    ' A value of 1 in the third column marks a tile with no data; any other value
                    ' counts as having data.
                    If minMaxData(tileidx, 2) = 1.0! Then
                        Me.TileHasAnyData(lvl)(tileidx) = False
                    Else
                        Me.TileHasAnyData(lvl)(tileidx) = True
                    End If
                Next
            Next
        End Sub

        Public TileHasAnyData As BitArray()
    End Class

End Namespace
