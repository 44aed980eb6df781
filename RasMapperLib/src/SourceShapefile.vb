''' <summary>
''' Reads and writes shapefiles for the mapping library through the ISource interface. Either
''' constructor ends in LoadExtent, which reads the bounds from the 100-byte .shp header and caches
''' them for Extent(). ImportFeatures uses the .shx index to find each record in the .shp bytes,
''' turns point, polyline, polygon and multipatch records into Feature objects on a Layer, then
''' hands the sibling .dbf to ImportAttributes, which matches dbf records to feature-table rows by
''' position. ExportFeatures writes one .shp/.shx pair for each feature kind in the layer and
''' back-fills record headers and file lengths once the content size is known. It then calls
''' ExportAttributes with a per-row flag array, so the .dbf holds only rows that produced a shape
''' record.
''' </summary>
Public Class SourceShapefile
    Implements ISource


    ''' <summary>
    ''' Path of the .shp file; the .shx, .dbf and .prj names used on import are derived from it by
    ''' changing the extension.
    ''' </summary>
    Private _filename As String
    ''' <summary>
    ''' Bounds cached from the .shp header by LoadExtent; stays Nothing if the file does not exist
    ''' when LoadExtent runs.
    ''' </summary>
    Private _extent As RasMapperLib.Extent

    ''' <summary>
    ''' Stores the path and reads the header bounds straight away, so Extent() is ready as soon as
    ''' construction finishes.
    ''' </summary>
    Sub New(filename As String)
        _filename = filename
        LoadExtent()
    End Sub

    ''' <summary>
    ''' Restores the path from a saved project element; XMLLoad also reloads the extent, so this
    ''' path ends in the same state as the filename constructor.
    ''' </summary>
    Sub New(sourceElement As Xml.XmlElement)
        XMLLoad(sourceElement)
    End Sub

    ReadOnly Property Filename As String
        Get
            Return _filename
        End Get
    End Property

    ''' <summary>
    ''' Fixed display name for this source kind; Description appends the file path to it.
    ''' </summary>
    Function Name() As String Implements ISource.Name
        Return "Shapefile"
    End Function

    ''' <summary>
    ''' Gives, for example, "Shapefile [C:\data\roads.shp]" when _filename is C:\data\roads.shp.
    ''' </summary>
    Function Description() As String Implements ISource.Description
        Return Name() & " [" & _filename & "]"
    End Function

    ''' <summary>
    ''' Returns the cached header bounds without touching the file, so changes made on disk after
    ''' loading are not picked up until LoadExtent runs again.
    ''' </summary>
    Function Extent() As Extent Implements ISource.Extent
        Return _extent
    End Function

    ''' <summary>
    ''' Reads the "Filename" attribute written by XMLSave and re-reads the header extent from that
    ''' path.
    ''' </summary>
    Sub XMLLoad(sourceElement As Xml.XmlElement) Implements ISource.XMLLoad
        _filename = utilXML.StringAttribute(sourceElement, "Filename")
        LoadExtent()
    End Sub

    ''' <summary>
    ''' Tells the caller whether this source has anything to persist; it returns False when no
    ''' filename has been set.
    ''' </summary>
    Function XMLSaveSource() As Boolean Implements ISource.XMLSaveSource
        Return (_filename <> "")
    End Function

    ''' <summary>
    ''' Writes the same "Filename" attribute that XMLLoad reads, so a save followed by a load
    ''' round-trips the path.
    ''' </summary>
    Sub XMLSave(sourceElement As Xml.XmlElement) Implements ISource.XMLSave
        sourceElement.SetAttribute("Filename", _filename)
    End Sub

    ''' <summary>
    ''' Reads only the first 100 bytes of the .shp, which is the fixed-size main header, and builds
    ''' an Extent from the bounding values stored there.
    ''' </summary>
    Private Sub LoadExtent()
        ' When the file is missing, nothing is read and no message is shown, so _extent keeps its
        ' previous value.
        If System.IO.File.Exists(_filename) Then
            Try
                Dim file As New IO.FileStream(_filename, IO.FileMode.Open, IO.FileAccess.Read)
                Dim buffer(99) As Byte
                Dim intFileCode As Integer
                Dim dblX1 As Double, dblY1 As Double, dblX2 As Double, dblY2 As Double, dblZ1 As Double, dblZ2 As Double, dblM1 As Double, dblM2 As Double

                ' The stream is closed right after the header read, because every later value
                ' comes from the in-memory buffer.
                file.Read(buffer, 0, 100)
                file.Close()

                ' read the shapefile code
                intFileCode = BitConverter.ToInt32(buffer, 32)

                ' get the bounds
                dblX1 = BitConverter.ToDouble(buffer, 36)
                dblY1 = BitConverter.ToDouble(buffer, 44)
                dblX2 = BitConverter.ToDouble(buffer, 52)
                dblY2 = BitConverter.ToDouble(buffer, 60)
                dblZ1 = BitConverter.ToDouble(buffer, 68)
                dblZ2 = BitConverter.ToDouble(buffer, 76)
                dblM1 = BitConverter.ToDouble(buffer, 84)
                dblM2 = BitConverter.ToDouble(buffer, 92)

                ' The header bounds are eight consecutive doubles at bytes 36 to 99, as min/max
                ' pairs for X, Y, Z and M; each pair is passed to Extent with the second value
                ' read first.
                _extent = New RasMapperLib.Extent(dblX2, dblX1, dblY2, dblY1, dblZ2, dblZ1, dblM2, dblM1)
            Catch ex As Exception
                ' Any read or parse error is reported to the user here and not rethrown, so
                ' construction still succeeds and _extent keeps its earlier value.
                MessageBox.Show("Error reading shapefile extents in file: " & _filename & vbCr & vbCr & ex.Message, "RASMapper", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the number of records turned into feature rows, or 0 after any exception. Rows added
    ''' before a failure stay in the layer even though 0 is returned. Both .shp and .shx must exist;
    ''' otherwise nothing is read and 0 is returned.
    ''' </summary>
    Public Function ImportFeatures(layer As Layer, sourceID As Integer) As Integer Implements ISource.ImportFeatures
        Try
            Dim dbfFilename As String, intNumFeatures As Integer, shxFilename As String, prjFilename As String
            Dim file As IO.FileStream, buffer() As Byte, intFileSize As Integer, bufferSHX() As Byte
            Dim intFileLength As Integer, intNumRecords As Integer, intRecordPointer As Integer, intRecordOffset As Integer, intRecordLength As Integer
            Dim feature As Feature, intShapeType As Integer, dblX As Double, dblY As Double, dblM As Double, dblZ As Double
            Dim r As DataRow, intFeatureID As Integer, intSRID As Integer
            Dim intNumParts As Integer, intNumPoints As Integer, intCurrentPoint As Integer
            Dim intParts() As Integer, dblXPts() As Double, dblYPts() As Double, dblMPts() As Double, dblZPts() As Double
            Dim intCurrentPart As Integer
            Dim intCurrentCollectionPart As Integer, intCollectionPointCount As Integer

            intNumFeatures = 0
            ' Companion files are found by swapping the extension on the .shp path, so they must
            ' share its base name and folder.
            shxFilename = System.IO.Path.ChangeExtension(_filename, "shx")
            dbfFilename = System.IO.Path.ChangeExtension(_filename, "dbf")
            prjFilename = System.IO.Path.ChangeExtension(_filename, "prj")

            ' The .shx is required because record offsets are taken only from it; the .dbf is not
            ' checked here, and a missing .dbf only shows an error inside ImportAttributes.
            If IO.File.Exists(_filename) And IO.File.Exists(shxFilename) Then
                ' One spatial reference id is obtained per import and stamped on every feature row
                ' added below.
                intSRID = layer.AddSRS()

                bufferSHX = IO.File.ReadAllBytes(shxFilename)
                ' The .shx file length at byte 24 is big-endian and counted in 16-bit words, so
                ' the swap helper is needed to read it.
                intFileLength = utilMath.BitConverterSwapBytesToInteger(bufferSHX, 24)
                ' The 100-byte header is 50 words and each index entry is 8 bytes, which is 4
                ' words; a .shx of 70 words therefore holds (70 - 50) / 4 = 5 records.
                intNumRecords = CInt((intFileLength - 50) / 4) 'Why divide by 4 rather than 8, I have no idea?

                buffer = IO.File.ReadAllBytes(_filename)
                intFileSize = BitConverter.ToInt32(buffer, 32)
                ' Index entries start right after the 100-byte .shx header.
                intRecordPointer = 100
                ' Feature ids run from 1 and follow the .shx entry order, which is also the order
                ' the rows are added to the layer.
                For intFeatureID = 1 To intNumRecords

                    ' Each index entry holds a big-endian offset in 16-bit words, so doubling it
                    ' gives the byte offset into the .shp; an offset of 50 words points to byte
                    ' 100, just past the main header.
                    intRecordOffset = utilMath.BitConverterSwapBytesToInteger(bufferSHX, intRecordPointer) * 2
                    intRecordPointer += 8    'Move the pointer to the next record listing

                    'Retreive the record information
                    intFileLength = utilMath.BitConverterSwapBytesToInteger(buffer, intRecordOffset)
                    ' The 8-byte record header is big-endian: the record number, then the content
                    ' length in words.
                    intRecordLength = utilMath.BitConverterSwapBytesToInteger(buffer, intRecordOffset + 4)
                    ' The offset is moved past the record header, so below +0 is the little-endian
                    ' shape type and the geometry follows from +4.
                    intRecordOffset += 8

                    'Lets read in the shape type
                    intShapeType = BitConverter.ToInt32(buffer, intRecordOffset)

                    feature = Nothing
                    ' Shape types not listed here, including null shapes, leave feature as
                    ' Nothing, but a row is still added for them below, so row count keeps
                    ' matching the .dbf record count.
                    Select Case intShapeType
                        Case 1, 11, 21  'Point shape
                            ' X and Y are the first two doubles after the 4-byte shape type; types
                            ' 1, 11 and 21 differ only in which extra doubles are read after them.
                            dblX = BitConverter.ToDouble(buffer, intRecordOffset + 4)
                            dblY = BitConverter.ToDouble(buffer, intRecordOffset + 12)

                            If intShapeType = 1 Then                    '2-dimensional point
                                dblM = Double.NaN
                                dblZ = Double.NaN
                            ElseIf intShapeType = 11 Then              '3-dimensional point
                                dblM = BitConverter.ToDouble(buffer, intRecordOffset + 20)
                                dblZ = BitConverter.ToDouble(buffer, intRecordOffset + 28)
                            ElseIf intShapeType = 21 Then              '2d Point with measure
                                dblM = Double.NaN
                                dblZ = BitConverter.ToDouble(buffer, intRecordOffset + 20)
                            End If
                            ' Dimensions the record type does not carry are passed as NaN, so a
                            ' type 1 record produces a Point with both M and Z set to NaN.
                            feature = New Point(dblX, dblY, dblM, dblZ)
                        ' Polyline records begin with a 32-byte bounding box at +4, which is
                        ' skipped; the part count is at +36, the point count at +40, and the part
                        ' index array starts at +44.
                        Case 3, 13, 23  'Polyline (possibly multi part)
                            'The polyline/polyline M/ polyline Z/ polygon/ polygon M/ polygon Z shape data
                            intNumParts = BitConverter.ToInt32(buffer, intRecordOffset + 36)
                            intNumPoints = BitConverter.ToInt32(buffer, intRecordOffset + 40)
                            intRecordOffset += 44
                            ' Rejects negative counts, or counts whose part indices and X/Y pairs
                            ' would run past the end of the buffer, before any array is sized from
                            ' them; the exception is caught by this method's handler.
                            CheckRecordCounts(buffer, intRecordOffset, intNumParts, intNumPoints, 4)

                            'The part number buffer
                            ReDim intParts(intNumParts - 1)
                            ' Each entry is the index of the first point of a part in the shared
                            ' point arrays, so entries are expected to increase, starting at 0.
                            For intCurrentPart = 0 To intNumParts - 1
                                intParts(intCurrentPart) = BitConverter.ToInt32(buffer, intRecordOffset)
                                intRecordOffset += 4
                            Next

                            'The point buffer
                            ReDim dblXPts(intNumPoints - 1)
                            ReDim dblYPts(intNumPoints - 1)
                            ' Points are stored as interleaved X,Y doubles, 16 bytes per point.
                            For intCurrentPoint = 0 To intNumPoints - 1
                                dblXPts(intCurrentPoint) = BitConverter.ToDouble(buffer, intRecordOffset)
                                intRecordOffset += 8
                                dblYPts(intCurrentPoint) = BitConverter.ToDouble(buffer, intRecordOffset)
                                intRecordOffset += 8
                            Next

                            'The Z range buffer
                            dblZPts = Nothing
                            dblMPts = Nothing
                            ' Only type 13 reads a Z block and only type 23 reads an M block; for
                            ' type 3 both arrays stay Nothing and are passed to Polyline that way.
                            If intShapeType = 13 Then
                                intRecordOffset += 16 'skip over the z range
                                ReDim dblZPts(intNumPoints - 1)
                                For intCurrentPoint = 0 To intNumPoints - 1
                                    dblZPts(intCurrentPoint) = BitConverter.ToDouble(buffer, intRecordOffset)
                                    intRecordOffset += 8
                                Next
                            End If

                            'The M range buffer
                            If intShapeType = 23 Then
                                ' Like the Z block, the M values follow a 16-byte min/max pair
                                ' that is skipped, so per-record ranges are not kept.
                                intRecordOffset += 16 'skip over the m range
                                ReDim dblMPts(intNumPoints - 1)
                                For intCurrentPoint = 0 To intNumPoints - 1
                                    dblMPts(intCurrentPoint) = BitConverter.ToDouble(buffer, intRecordOffset)
                                    intRecordOffset += 8
                                Next
                            End If


                            'Loads the multi-part collection (most will not be this type)
                            If intNumParts = 1 Then
                                ' A single part starts at point 0 and covers every point; a record
                                ' with zero parts matches neither branch and leaves feature as
                                ' Nothing.
                                feature = New Polyline(0, intNumPoints, dblXPts, dblYPts, dblZPts, dblMPts)
                            ElseIf intNumParts > 1 Then
                                Dim lstPolylines As New List(Of Polyline)

                                ' All parts share the same point arrays and differ only in start
                                ' index and count.
                                For intCurrentCollectionPart = 0 To intNumParts - 1
                                    'Determines the number of points in this collection
                                    If intCurrentCollectionPart = intNumParts - 1 Then
                                        ' Each part runs to the next part's start, and the last
                                        ' part runs to the end: parts [0,4,9] with 12 points give
                                        ' counts 4, 5 and 3.
                                        intCollectionPointCount = intNumPoints - intParts(intCurrentCollectionPart)
                                    Else
                                        intCollectionPointCount = intParts(intCurrentCollectionPart + 1) - intParts(intCurrentCollectionPart)
                                    End If

                                    lstPolylines.Add(New Polyline(intParts(intCurrentCollectionPart), intCollectionPointCount, dblXPts, dblYPts, dblZPts, dblMPts))
                                Next
                                feature = New Polylines(lstPolylines)
                            End If
                        ' Polygon records share the polyline layout exactly; only the feature
                        ' classes built at the end differ.
                        Case 5, 15, 25  'Polygon (possible multipart)
                            intNumParts = BitConverter.ToInt32(buffer, intRecordOffset + 36)
                            intNumPoints = BitConverter.ToInt32(buffer, intRecordOffset + 40)
                            intRecordOffset += 44
                            ' The same bounds check as for polylines: 4 bytes per part index plus
                            ' 16 bytes per X/Y pair must fit in the remaining buffer.
                            CheckRecordCounts(buffer, intRecordOffset, intNumParts, intNumPoints, 4)

                            'The part number buffer
                            ReDim intParts(intNumParts - 1)
                            For intCurrentPart = 0 To intNumParts - 1
                                intParts(intCurrentPart) = BitConverter.ToInt32(buffer, intRecordOffset)
                                intRecordOffset += 4
                            Next

                            'The point buffer
                            ReDim dblXPts(intNumPoints - 1)
                            ReDim dblYPts(intNumPoints - 1)
                            For intCurrentPoint = 0 To intNumPoints - 1
                                dblXPts(intCurrentPoint) = BitConverter.ToDouble(buffer, intRecordOffset)
                                intRecordOffset += 8
                                dblYPts(intCurrentPoint) = BitConverter.ToDouble(buffer, intRecordOffset)
                                intRecordOffset += 8
                            Next

                            'The Z range buffer
                            dblZPts = Nothing
                            dblMPts = Nothing
                            If intShapeType = 15 Then
                                intRecordOffset += 16 'skip over the z range
                                ReDim dblZPts(intNumPoints - 1)
                                For intCurrentPoint = 0 To intNumPoints - 1
                                    dblZPts(intCurrentPoint) = BitConverter.ToDouble(buffer, intRecordOffset)
                                    intRecordOffset += 8
                                Next
                            End If

                            'The M range buffer
                            If intShapeType = 25 Then
                                intRecordOffset += 16 'skip over the m range
                                ReDim dblMPts(intNumPoints - 1)
                                For intCurrentPoint = 0 To intNumPoints - 1
                                    dblMPts(intCurrentPoint) = BitConverter.ToDouble(buffer, intRecordOffset)
                                    intRecordOffset += 8
                                Next
                            End If


                            'Loads the multi-part collection (most will not be this type)
                            If intNumParts = 1 Then
                                feature = New Polygon(0, intNumPoints, dblXPts, dblYPts, dblZPts, dblMPts)
                            ElseIf intNumParts > 1 Then
                                Dim lstPolygons As New List(Of Polygon)

                                For intCurrentCollectionPart = 0 To intNumParts - 1
                                    'Determines the number of points in this collection
                                    If intCurrentCollectionPart = intNumParts - 1 Then
                                        intCollectionPointCount = intNumPoints - intParts(intCurrentCollectionPart)
                                    Else
                                        intCollectionPointCount = intParts(intCurrentCollectionPart + 1) - intParts(intCurrentCollectionPart)
                                    End If
                                    lstPolygons.Add(New Polygon(intParts(intCurrentCollectionPart), intCollectionPointCount, dblXPts, dblYPts, dblZPts, dblMPts))
                                Next
                                feature = New Polygons(lstPolygons)
                            End If
                        ' Multipatch records carry a part-type array after the part-start array,
                        ' and always carry Z and M blocks after the X/Y points.
                        Case 31 'MultiPatch (TIN: not sure we handle patch geometry defined)
                            intNumParts = BitConverter.ToInt32(buffer, intRecordOffset + 36)
                            intNumPoints = BitConverter.ToInt32(buffer, intRecordOffset + 40)
                            intRecordOffset += 44
                            ' Uses 8 bytes per part because both the part-start array and the
                            ' part-type array hold one 4-byte integer per part.
                            CheckRecordCounts(buffer, intRecordOffset, intNumParts, intNumPoints, 8)

                            'The part number buffer
                            Dim intParts1() As Integer
                            Dim intParts2() As Integer
                            Dim UsesTIN As Boolean

                            ' intParts1 holds the start index of each part in the point arrays.
                            ReDim intParts1(intNumParts - 1)
                            For intCurrentPart = 0 To intNumParts - 1
                                intParts1(intCurrentPart) = BitConverter.ToInt32(buffer, intRecordOffset)
                                intRecordOffset += 4
                            Next

                            'The part number buffer
                            ReDim intParts2(intNumParts - 1)
                            ' intParts2 becomes the point count of each part, worked out from
                            ' consecutive starts; the last part's count is set after the loop from
                            ' the total.
                            For intCurrentPart = 0 To intNumParts - 2
                                intParts2(intCurrentPart) = intParts1(intCurrentPart + 1) - intParts1(intCurrentPart) 'Last element is the triangle count in this part
                            Next
                            ' The last part takes the remaining points, so with starts [0,5] and 9
                            ' points its count is 4.
                            intParts2(intNumParts - 1) = intNumPoints - intParts1(intNumParts - 1) 'last part

                            'part partToTrianglePart map
                            Dim intParts3() As Integer
                            ReDim intParts3(intNumParts - 1)
                            UsesTIN = False
                            ' Reads each part type; if any part is type 0 or 1, the whole record
                            ' is built as a TIN.
                            For intCurrentPart = 0 To intNumParts - 1
                                intParts3(intCurrentPart) = BitConverter.ToInt32(buffer, intRecordOffset)
                                If intParts3(intCurrentPart) = 0 Or intParts3(intCurrentPart) = 1 Then
                                    UsesTIN = True
                                End If
                                intRecordOffset += 4
                            Next

                            'The point buffer
                            Dim dblXPts1() As Double
                            Dim dblYPts1() As Double
                            Dim dblZPts1() As Double
                            Dim dblMPts1() As Double

                            ' All four coordinate arrays are sized up front; the Z and M arrays
                            ' are sized again further down before being filled.
                            ReDim dblXPts1(intNumPoints - 1)
                            ReDim dblYPts1(intNumPoints - 1)
                            ReDim dblZPts1(intNumPoints - 1)
                            ReDim dblMPts1(intNumPoints - 1)
                            For intCurrentPoint = 0 To intNumPoints - 1
                                dblXPts1(intCurrentPoint) = BitConverter.ToDouble(buffer, intRecordOffset)
                                intRecordOffset += 8
                                dblYPts1(intCurrentPoint) = BitConverter.ToDouble(buffer, intRecordOffset)
                                intRecordOffset += 8
                            Next

                            'skip zRange
                            intRecordOffset += 16

                            'The Z range buffer
                            ReDim dblZPts1(intNumPoints - 1)
                            ' Z values are always read for multipatch, whatever the header type
                            ' says, after the 16-byte Z range has been skipped.
                            For intCurrentPoint = 0 To intNumPoints - 1
                                dblZPts1(intCurrentPoint) = BitConverter.ToDouble(buffer, intRecordOffset)
                                intRecordOffset += 8
                            Next

                            'skip mRange
                            intRecordOffset += 16

                            'The M range buffer
                            ReDim dblMPts1(intNumPoints - 1)
                            ' M values are read the same way, after the M range, so the offset
                            ' ends at the end of the record.
                            For intCurrentPoint = 0 To intNumPoints - 1
                                dblMPts1(intCurrentPoint) = BitConverter.ToDouble(buffer, intRecordOffset)
                                intRecordOffset += 8
                            Next

                            ' When any part is a strip or fan, triangles are built over the shared
                            ' point arrays; otherwise the parts are loaded as polygons using the
                            ' part starts and counts worked out above.
                            If UsesTIN Then
                                'compute triangle count
                                Dim triCount As Integer = 0
                                Dim triArray() As TIN.TriangleStruct
                                Dim index As Integer

                                ' A strip or fan of n points yields n - 2 triangles, so a 5-point
                                ' part adds 3 to the total.
                                For intCurrentPart = 0 To intNumParts - 1
                                    If intParts3(intCurrentPart) = 0 Or intParts3(intCurrentPart) = 1 Then
                                        triCount += intParts2(intCurrentPart) - 2
                                    End If
                                Next

                                'now assign to array
                                ReDim triArray(triCount - 1)

                                ' index walks the shared point arrays, and triCount is reused as
                                ' the write position in triArray.
                                index = 0
                                triCount = 0
                                ' cp keeps the part's first point, which is the shared apex of a
                                ' fan.
                                For intCurrentPart = 0 To intNumParts - 1
                                    Dim cp As Integer = index
                                    ' The first two points of a part only seed the first triangle;
                                    ' after a part of n points, index has advanced 2 + (n - 2) = n
                                    ' and so sits at the next part's start.
                                    index += 2   'start of part
                                    ' Runs n - 2 times for a part of n points, emitting one
                                    ' triangle per point after the second.
                                    For iPoint As Integer = 2 To intParts2(intCurrentPart) - 1
                                        Select Case intParts3(intCurrentPart)
                                            Case 0   'Trianglestrip
                                                ' A strip uses each new point with the two before
                                                ' it: 5 points from 0 give (2,1,0), (3,2,1),
                                                ' (4,3,2).
                                                triArray(triCount).AssignPoints(index, index - 1, index - 2)
                                            Case 1  'Trianglefan
                                                ' A fan joins each new point and the one before it
                                                ' to the part's first point: 5 points from 0 give
                                                ' (2,1,0), (3,2,0), (4,3,0).
                                                triArray(triCount).AssignPoints(index, index - 1, cp)

                                        End Select
                                        triCount += 1
                                        index += 1
                                    Next
                                Next
                                ' The whole record becomes one TIN over all points, with the
                                ' triangle list indexing into the shared arrays.
                                feature = New TIN(0, intNumPoints, dblXPts1, dblYPts1, dblZPts1, dblMPts1, triArray)
                            ElseIf intNumParts = 1 Then
                                feature = New Polygon(0, intNumPoints, dblXPts1, dblYPts1, dblZPts1, dblMPts1)
                            ElseIf intNumParts > 1 Then
                                Dim lstPolygons As New List(Of Polygon)

                                For intCurrentCollectionPart = 0 To intNumParts - 1
                                    'Determines the number of points in this collection
                                    If intCurrentCollectionPart = intNumParts - 1 Then
                                        intCollectionPointCount = intNumPoints - intParts1(intCurrentCollectionPart)
                                    Else
                                        intCollectionPointCount = intParts1(intCurrentCollectionPart + 1) - intParts1(intCurrentCollectionPart)
                                    End If
                                    ' Each ring is built from the shared arrays using its start
                                    ' index from intParts1 and its point count from intParts2.
                                    lstPolygons.Add(New Polygon(intParts1(intCurrentCollectionPart), intParts2(intCurrentCollectionPart), dblXPts1, dblYPts1, dblZPts1, dblMPts1))
                                Next
                                feature = New Polygons(lstPolygons)
                            End If

                    End Select

                    ' A row is added for every index entry, even when feature is Nothing, so the
                    ' table row order stays aligned with .shx and .dbf record order.
                    r = layer.AddFeatureRow(feature, sourceID, intSRID)
                    intNumFeatures += 1
                Next intFeatureID

                ' Attributes are read only after all geometry rows exist, because ImportAttributes
                ' matches dbf records to rows by position and requires equal counts.
                Call ImportAttributes(dbfFilename, layer.FeatureTable)

                If System.IO.File.Exists(prjFilename) Then
                End If
            End If

            'Success
            Return intNumFeatures
        Catch ex As Exception
            ' Any failure, including the InvalidDataException from CheckRecordCounts or an index
            ' past the buffer end, is reported here and gives 0.
            MsgBox("Error reading in shapefile: " & _filename & vbCrLf & ex.Message, vbExclamation)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Guards the array sizing in ImportFeatures: it throws when either count is negative, or when
    ''' numParts * bytesPerPart + numPoints * 16 bytes would exceed what is left after offset.
    ''' </summary>
    Private Shared Sub CheckRecordCounts(ByVal buffer() As Byte, ByVal offset As Integer, ByVal numParts As Integer, ByVal numPoints As Integer, ByVal bytesPerPart As Integer)
        ' Long arithmetic keeps a huge count from overflowing Integer and slipping under the
        ' limit.
        Dim remaining As Long = CLng(buffer.Length) - CLng(offset)
        ' Example: 100 bytes remaining, 1 part and 6 points need 4 + 96 = 100 and pass; 7 points
        ' need 116 and throw.
        If numParts < 0 OrElse numPoints < 0 OrElse CLng(numParts) * bytesPerPart + CLng(numPoints) * 16 > remaining Then
            Throw New IO.InvalidDataException("Invalid part or point count in shapefile record.")
        End If
    End Sub

    ''' <summary>
    ''' Reads a .dbf into existing columns of dt, or into new ones, filling rows in table order. It
    ''' returns True only when the dbf record count equals dt's row count; a count mismatch skips
    ''' everything and returns False.
    ''' </summary>
    Private Function ImportAttributes(ByVal dbfFilename As String, ByVal dt As DataTable) As Boolean
        Dim buffer() As Byte, bytVersion As Byte, bytYear As Byte, bytMonth As Byte, bytDay As Byte
        Dim intNumRecords As Integer, intHeaderLength As Integer, intRecordLength As Integer, intNumFields As Integer
        Dim bytFlags As Byte, bytCodePage As Byte
        Dim dbfFields() As dbfField, intPointer As Integer, intField As Integer
        Dim intFieldAddress As Integer, bytReserved As Byte, intWorkArea As Integer, bytSetFields As Byte
        Dim bAddColumn As Boolean, dr As DataRow, strText As String, intFieldIndex As Integer

        Try
            ' The whole .dbf is read into memory; a missing file throws and is reported by the
            ' handler below.
            buffer = IO.File.ReadAllBytes(dbfFilename)

            'Read the file header
            bytVersion = buffer(0)
            bytYear = buffer(1)
            bytMonth = buffer(2)
            bytDay = buffer(3)
            ' Record count at byte 4, then header length and record length as 16-bit values at
            ' bytes 8 and 10.
            intNumRecords = BitConverter.ToInt32(buffer, 4)
            intHeaderLength = BitConverter.ToInt16(buffer, 8)
            intRecordLength = BitConverter.ToInt16(buffer, 10)
            ' The header is a 32-byte block, then 32 bytes per field descriptor, then one
            ' terminator byte, so a header length of 97 gives (97 - 33) \ 32 = 2 fields.
            intNumFields = (intHeaderLength - 32 - 1) \ 32
            bytFlags = buffer(28)
            bytCodePage = buffer(29)

            ' Records are assigned to rows by position, so this count check is the only thing that
            ' ties dbf record i to feature row i.
            If dt.Rows.Count = intNumRecords Then
                'Read the field descriptors
                ReDim dbfFields(intNumFields)
                ' The array is indexed from 1 to intNumFields, leaving element 0 unused; field
                ' descriptors start after the 32-byte file header.
                intPointer = 32
                For intField = 1 To intNumFields
                    ' The field name takes up to 11 bytes at the start of each descriptor and is
                    ' padded with zero bytes, which the next line strips.
                    dbfFields(intField).Name = System.Text.Encoding.ASCII.GetString(buffer, intPointer, 11)
                    dbfFields(intField).Name = dbfFields(intField).Name.Trim(Chr(0))
                    dbfFields(intField).TypeID = System.Text.Encoding.ASCII.GetString(buffer, intPointer + 11, 1)
                    intFieldAddress = BitConverter.ToInt32(buffer, intPointer + 12)
                    dbfFields(intField).Length = buffer(intPointer + 16)
                    dbfFields(intField).NumDecimal = buffer(intPointer + 17)
                    bytReserved = CByte(BitConverter.ToInt32(buffer, intPointer + 18))
                    intWorkArea = BitConverter.ToInt32(buffer, intPointer + 19)
                    bytSetFields = CByte(BitConverter.ToInt32(buffer, intPointer + 23))

                    'Find the matching column type
                    Select Case dbfFields(intField).TypeID
                        Case "I"
                            dbfFields(intField).Type = GetType(Integer)
                        Case "N"
                            ' Numeric fields with decimals map to Double and those without to
                            ' Integer; unknown type letters fall back to String.
                            If dbfFields(intField).NumDecimal > 0 Then
                                dbfFields(intField).Type = GetType(Double)
                            Else
                                dbfFields(intField).Type = GetType(Integer)
                            End If
                        Case "F", "B"
                            dbfFields(intField).Type = GetType(Double)
                        Case "L"
                            dbfFields(intField).Type = GetType(Boolean)
                        Case "C"
                            dbfFields(intField).Type = GetType(String)
                        Case Else
                            dbfFields(intField).Type = GetType(String)
                    End Select

                    'Reuse a matching column, otherwise add a column with a unique name
                    bAddColumn = True
                    ' An existing column with the same name and type is reused, so importing a
                    ' second source into the same table fills its rows instead of adding duplicate
                    ' columns.
                    If dt.Columns.Contains(dbfFields(intField).Name) Then
                        If dt.Columns(dbfFields(intField).Name).DataType Is dbfFields(intField).Type Then
                            bAddColumn = False
                        Else
                            ' On a type clash the type letter is appended until the name is free:
                            ' an existing String column "AREA" met by an N field with decimals
                            ' gives "AREAN", then "AREANN" if that is also taken.
                            Do
                                dbfFields(intField).Name = dbfFields(intField).Name & dbfFields(intField).TypeID
                            Loop While dt.Columns.Contains(dbfFields(intField).Name)
                        End If
                    End If
                    If bAddColumn Then
                        dt.Columns.Add(New DataColumn(dbfFields(intField).Name, dbfFields(intField).Type))
                    End If
                    ' Descriptor fields not used above, such as the field address and work area,
                    ' are skipped by stepping a whole 32 bytes.
                    intPointer += 32
                Next
                ' Records are read from just after the terminator byte, not from the stored header
                ' length, so the two must agree for the fields to line up.
                intPointer += 1 'terminator

                'Read each record
                For Each dr In dt.Rows
                    ' Each record starts with a one-byte deletion flag, which is skipped and not
                    ' checked, so deleted records are still loaded.
                    intPointer += 1 'delete flag
                    For intFieldIndex = 1 To intNumFields
                        ' Fields are fixed width; the raw text, padding included, is handed to the
                        ' utilMath converters for numeric types.
                        strText = System.Text.Encoding.ASCII.GetString(buffer, intPointer, dbfFields(intFieldIndex).Length)
                        If dbfFields(intFieldIndex).Type Is GetType(Integer) Then
                            dr(dbfFields(intFieldIndex).Name) = utilMath.String2Integer(strText)
                        ElseIf dbfFields(intFieldIndex).Type Is GetType(Double) Then
                            dr(dbfFields(intFieldIndex).Name) = utilMath.String2Double(strText)
                        ElseIf dbfFields(intFieldIndex).Type Is GetType(Boolean) Then
                            ' Logical values accept T or Y as True and F or N as False, ignoring
                            ' case and padding; anything else, such as "?", becomes DBNull.
                            strText = strText.Trim().ToUpperInvariant()
                            If strText = "T" OrElse strText = "Y" Then
                                dr(dbfFields(intFieldIndex).Name) = True
                            ElseIf strText = "F" OrElse strText = "N" Then
                                dr(dbfFields(intFieldIndex).Name) = False
                            Else
                                dr(dbfFields(intFieldIndex).Name) = DBNull.Value
                            End If
                        Else
                            dr(dbfFields(intFieldIndex).Name) = strText.Trim()
                        End If
                        ' The pointer moves by the field width from the descriptor, so the records
                        ' are expected to be packed with no gaps between them.
                        intPointer += dbfFields(intFieldIndex).Length
                    Next
                Next

                'Success
                Return True
            End If
        Catch ex As Exception
            ' Errors are shown to the user and reported as False; ImportFeatures ignores the
            ' result, so geometry stays loaded without attributes.
            MsgBox("An error reading in the shapefile attributes file: " & dbfFilename & vbCrLf & ex.Message, vbExclamation)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Describes one .dbf column for both import and export: Type is the .NET column type, TypeID
    ''' the one-letter dbf type, and Length the fixed byte width.
    ''' </summary>
    Private Structure dbfField
        Dim Name As String
        Dim TypeID As String
        Dim Type As Type
        Dim Length As Integer
        Dim NumDecimal As Integer
        ''' <summary>
        ''' Set only on export; False marks a column whose .NET type has no dbf mapping, which is
        ''' then left out of both the header and the records.
        ''' </summary>
        Dim WriteField As Boolean
    End Structure

#Region " Export Functions "

    ''' <summary>
    ''' Writes the layer to one or more shapefiles and returns False only when an attribute write
    ''' fails. Each feature kind present gets its own .shp, .shx and .dbf. Features that do not
    ''' match the kind being written add a line to summary and are skipped.
    ''' </summary>
    Public Shared Function ExportFeatures(ByVal layer As Layer, ByVal shpFilename As String, ByRef summary As String) As Boolean
        Dim bw As IO.BinaryWriter, shxFilename As String, dbfFilename As String, prjFilename As String
        Dim lstTypes As New List(Of String), strType As String
        Dim fileLength As Integer, buffer() As Byte, lengthBytes() As Byte
        Dim fsTemp As IO.Stream, brTemp As IO.BinaryWriter
        Dim featureType As Integer
        Dim shpStartPosition As Integer
        Dim baseFilename As String = shpFilename

        ' NoDataValue fills reserved header fields and the record-header placeholders;
        ' NoDataBoundsValue fills the Z and M header ranges when the layer has no such dimension.
        Dim NoDataValue As Integer = 0
        Dim NoDataBoundsValue As Double = 0

        ' Single and multi-part lines (and likewise polygons) share one output kind, because both
        ' are written as multi-part records.
        If layer.ContainsFeatureType(GetType(Point)) Then
            lstTypes.Add("Point")
        End If

        If layer.ContainsFeatureType(GetType(Points)) Then
            lstTypes.Add("MultiPoint")
        End If

        If layer.ContainsFeatureType(GetType(Polyline)) Or layer.ContainsFeatureType(GetType(Polylines)) Then
            lstTypes.Add("Polyline")
        End If

        If layer.ContainsFeatureType(GetType(Polygon)) Or layer.ContainsFeatureType(GetType(Polygons)) Then
            lstTypes.Add("Polygon")
        End If

        If layer.ContainsFeatureType(GetType(TIN)) Then
            lstTypes.Add("MultiPatch")
        End If

        'This is designed to split on feature types mixing in a single shapefile is not recommended, but that is what, this loop sets up, this will work with single sets
        For j As Integer = 0 To lstTypes.Count - 1
            ' With more than one kind, each file gets the kind as a suffix: roads.shp holding
            ' lines and polygons becomes roads_Polyline.shp and roads_Polygon.shp in the same
            ' folder.
            If lstTypes.Count > 1 Then
                shpFilename = IO.Path.Combine(If(IO.Path.GetDirectoryName(baseFilename), ""), IO.Path.GetFileNameWithoutExtension(baseFilename) & "_" & lstTypes(j) & ".shp")
            Else
                shpFilename = shpFilename
            End If
            ' Companion files always share the .shp base name, which is how readers find them.
            shxFilename = System.IO.Path.ChangeExtension(shpFilename, "shx")
            dbfFilename = System.IO.Path.ChangeExtension(shpFilename, "dbf")
            prjFilename = System.IO.Path.ChangeExtension(shpFilename, "prj")

            ' FileMode.Create truncates any existing files of the same name.
            bw = New IO.BinaryWriter(New IO.FileStream(shpFilename, IO.FileMode.Create))
            brTemp = New IO.BinaryWriter(New IO.FileStream(shxFilename, IO.FileMode.Create))

            strType = lstTypes(j)
            ' The record type comes from the layer extent, not from each feature: Z wins over M,
            ' so a layer with both gets the Z variant; multipatch is always type 31.
            Select Case strType
                Case "Point"
                    If layer.Extent.HasZ Then
                        featureType = 11
                    ElseIf layer.Extent.HasM Then
                        featureType = 21
                    Else
                        featureType = 1
                    End If
                Case "MultiPoint"
                    If layer.Extent.HasZ Then
                        featureType = 18
                    ElseIf layer.Extent.HasM Then
                        featureType = 28
                    Else
                        featureType = 8
                    End If
                Case "Polyline"
                    If layer.Extent.HasZ Then
                        featureType = 13
                    ElseIf layer.Extent.HasM Then
                        featureType = 23
                    Else
                        featureType = 3
                    End If
                Case "Polygon"
                    If layer.Extent.HasZ Then
                        featureType = 15
                    ElseIf layer.Extent.HasM Then
                        featureType = 25
                    Else
                        featureType = 5
                    End If
                Case "MultiPatch"
                    featureType = 31

            End Select

            ' The main header is 100 bytes: file code, six reserved big-endian integers (the last
            ' of which, at byte 24, is patched with the file length later), then the little-endian
            ' version and type at 28 and 32, and eight bound doubles.
            NoDataValue = 0
            NoDataBoundsValue = 0.0#

            ''Write File Code (Big Endian)
            bw.Write(utilMath.BitConverterSwapBytesGetBytes(9994))

            ''Write Unused (Big Endian)
            For iIL As Integer = 1 To 6
                ' Six 4-byte values cover bytes 4 to 27, including the file-length slot that is
                ' filled after the records are written.
                bw.Write(utilMath.BitConverterSwapBytesGetBytes(NoDataValue))
            Next

            ''Write version
            bw.Write(BitConverter.GetBytes(1000))

            ' The shape type is little-endian, unlike the file code just before it.
            bw.Write(BitConverter.GetBytes(featureType))

            ''Write extents
            bw.Write(layer.Extent.MinX)
            ' BinaryWriter writes the bound doubles little-endian, which is the byte order the
            ' reader above expects.
            bw.Write(layer.Extent.MinY)
            bw.Write(layer.Extent.MaxX)
            bw.Write(layer.Extent.MaxY)

            ''Writes the Z range
            If layer.Extent.HasZ Then
                ' Z and M ranges are always written so the header stays exactly 100 bytes; absent
                ' dimensions get 0.
                bw.Write(layer.Extent.MinZ)
                bw.Write(layer.Extent.MaxZ)
            Else
                bw.Write(NoDataBoundsValue)
                bw.Write(NoDataBoundsValue)
            End If

            ''Writes the M range
            If layer.Extent.HasM Then
                bw.Write(layer.Extent.MinM)
                bw.Write(layer.Extent.MaxM)
            Else
                bw.Write(NoDataBoundsValue)
                bw.Write(NoDataBoundsValue)
            End If

            ' The .shx header starts as 100 zero bytes; its real content is copied from the .shp
            ' header after the records are written.
            ReDim buffer(99) '100 bytes
            brTemp.Write(buffer)

            ' One flag per table row, indexed by the row's FID value, telling ExportAttributes
            ' which rows produced a record in this file.
            Dim bFeatureExported(layer.FeatureTable.Rows.Count - 1) As Boolean

            ' Counts exported records only, so record numbers in the file run 1, 2, 3 with no gaps
            ' for skipped features.
            Dim intFID As Integer = 0
            ' Every row is visited on each pass, but only features of the current kind write
            ' bytes; the rest are caught by the zero-length check below.
            For Each r As DataRow In layer.FeatureTable.Rows
                Dim feature As RasMapperLib.Feature = layer.GetFeature(r)
                ''Record a pointer to the start of the dta in feature   
                shpStartPosition = bw.BaseStream.Position

                ' Each matching case starts with an 8-byte placeholder for the record number and
                ' content length, which is overwritten once the record size is known.
                Select Case strType
                    Case "Point"
                        If TypeOf feature Is RasMapperLib.Point Then
                            Dim p As RasMapperLib.Point = CType(feature, RasMapperLib.Point)
                            ' The value written here is not kept; it only reserves the bytes.
                            bw.Write(utilMath.BitConverterSwapBytesGetBytes(NoDataValue))       'Write feature ID
                            bw.Write(utilMath.BitConverterSwapBytesGetBytes(NoDataValue))       'Content length

                            ' A 4-byte little-endian shape type from the Integer overload,
                            ' followed by the coordinates.
                            bw.Write(featureType)

                            'Write the points and extents
                            bw.Write(p.X)
                            bw.Write(p.Y)
                            ' The order is X, Y, then Z for type 11, then M for types 11 and 21.
                            If featureType = 11 Then
                                bw.Write(p.Z)
                            End If

                            If featureType = 11 OrElse featureType = 21 Then        'Write M
                                bw.Write(p.M)
                            End If
                        End If
                    Case "MultiPoint"
                        If TypeOf feature Is RasMapperLib.Points Then
                            Dim pts As RasMapperLib.Points = CType(feature, RasMapperLib.Points)
                            bw.Write(utilMath.BitConverterSwapBytesGetBytes(NoDataValue))       'Write feature ID
                            bw.Write(utilMath.BitConverterSwapBytesGetBytes(NoDataValue))       'Content length
                            bw.Write(featureType)

                            ''Writes the Extents
                            bw.Write(feature.MinX)
                            bw.Write(feature.MinY)
                            bw.Write(feature.MaxX)
                            bw.Write(feature.MaxY)

                            'Write Points
                            bw.Write(pts.Count)
                            ' Multipoint records are a bounding box, the point count and
                            ' interleaved X,Y pairs; Z and M blocks follow as a min/max pair plus
                            ' one value per point.
                            For iPt As Integer = 0 To pts.Count - 1
                                bw.Write(pts.X(iPt))
                                bw.Write(pts.Y(iPt))
                            Next

                            'Write Z range
                            If featureType = 18 Then
                                ' The Z block is written only for type 18; types 18 and 28 both
                                ' get the M block.
                                bw.Write(feature.MinZ)
                                bw.Write(feature.MaxZ)
                                For iPt As Integer = 0 To pts.Count - 1
                                    bw.Write(pts.Z(iPt))
                                Next
                            End If

                            ' M is written after Z, matching the Z-then-M order used for polylines
                            ' and polygons.
                            If featureType = 18 OrElse featureType = 28 Then       'Write M
                                bw.Write(feature.MinM)
                                bw.Write(feature.MaxM)
                                For iPt As Integer = 0 To pts.Count - 1
                                    bw.Write(pts.M(iPt))
                                Next
                            End If
                        End If
                    Case "Polyline"
                        ' A lone Polyline is wrapped as a one-item list so single and multi-part
                        ' lines share the code below.
                        If (TypeOf feature Is RasMapperLib.Polyline) OrElse (TypeOf feature Is RasMapperLib.Polylines) Then

                            bw.Write(utilMath.BitConverterSwapBytesGetBytes(NoDataValue))       'Write feature ID
                            bw.Write(utilMath.BitConverterSwapBytesGetBytes(NoDataValue))       'Content length
                            bw.Write(featureType)

                            ''Writes the Extents
                            bw.Write(feature.MinX)
                            bw.Write(feature.MinY)
                            bw.Write(feature.MaxX)
                            bw.Write(feature.MaxY)

                            Dim lines As IList(Of RasMapperLib.Polyline)

                            'Moves the feature to a common representation so rings and contours can collapsed in the shapefile

                            If (TypeOf feature Is RasMapperLib.Polyline) Then
                                lines = New List(Of RasMapperLib.Polyline)
                                lines.Add(CType(feature, RasMapperLib.Polyline))
                            Else
                                lines = CType(feature, RasMapperLib.Polylines).Collection
                            End If

                            'Computes the collection arrays
                            Dim countSum As Integer = 0
                            ' Part starts are running totals of point counts: lines of 3 and 4
                            ' points give parts [0,3] and 7 points in total.
                            Dim part(lines.Count - 1) As Integer

                            ' countSum ends as the total point count written to the header just
                            ' after the part count.
                            For iPart As Integer = 0 To lines.Count - 1
                                part(iPart) = countSum
                                countSum += lines(iPart).Count
                            Next

                            'Write Parts and Points
                            bw.Write(lines.Count)
                            ' The part count and the total point count come before the part-start
                            ' array, the order ImportFeatures reads them back in.
                            bw.Write(countSum)

                            ' One starting index per part, in the same order as the points written
                            ' next.
                            For iPart As Integer = 0 To lines.Count - 1
                                bw.Write(part(iPart))
                            Next

                            ' Points of all parts are written one after another, so each part's
                            ' start index addresses the combined sequence.
                            For iPart As Integer = 0 To lines.Count - 1
                                For jPts As Integer = 0 To lines(iPart).Count - 1
                                    bw.Write(lines(iPart)(jPts))
                                    bw.Write(lines(iPart).Y(jPts))
                                Next
                            Next

                            'Write Z range
                            If featureType = 13 Then
                                ' Z and M blocks each start with the feature's min/max pair and
                                ' then list values in the same part-then-point order as the X,Y
                                ' pairs.
                                bw.Write(feature.MinZ)
                                bw.Write(feature.MaxZ)
                                For iPart As Integer = 0 To lines.Count - 1
                                    For jPts As Integer = 0 To lines(iPart).Count - 1
                                        bw.Write(lines(iPart).Z(jPts))
                                    Next
                                Next
                            End If

                            ' Type 13 gets both Z and M; type 23 gets only M.
                            If featureType = 13 OrElse featureType = 23 Then       'Write M
                                'Write M and M Ranges
                                bw.Write(feature.MinM)
                                bw.Write(feature.MaxM)
                                For iPart As Integer = 0 To lines.Count - 1
                                    For jPts As Integer = 0 To lines(iPart).Count - 1
                                        bw.Write(lines(iPart).M(jPts))
                                    Next
                                Next
                            End If

                        End If
                    Case "Polygon"
                        ' Polygons are written exactly like polylines: bounding box, part and
                        ' point counts, part starts, points, then optional Z and M blocks.
                        If (TypeOf feature Is RasMapperLib.Polygon) OrElse (TypeOf feature Is RasMapperLib.Polygons) Then
                            ''Write feature ID
                            bw.Write(utilMath.BitConverterSwapBytesGetBytes(NoDataValue))
                            bw.Write(utilMath.BitConverterSwapBytesGetBytes(NoDataValue))

                            ''Write Type
                            bw.Write(featureType)

                            ''Writes the Extents (this is the translated extents)
                            bw.Write(feature.MinX)
                            bw.Write(feature.MinY)
                            bw.Write(feature.MaxX)
                            bw.Write(feature.MaxY)

                            ' A lone Polygon is wrapped as a one-item list so both forms go
                            ' through one path.
                            Dim polys As IList(Of RasMapperLib.Polygon)
                            If (TypeOf feature Is RasMapperLib.Polygon) Then
                                polys = New List(Of RasMapperLib.Polygon)
                                polys.Add(CType(feature, RasMapperLib.Polygon))
                            Else
                                polys = CType(feature, RasMapperLib.Polygons).Collection
                            End If

                            ''Writes the Part (and part points point counts)
                            Dim countSum As Integer = 0
                            ' Part starts again come from running totals, so rings of 5 and 4
                            ' points give parts [0,5].
                            Dim part(polys.Count - 1) As Integer

                            ' The total is needed before writing because the point count precedes
                            ' the part array.
                            For iPart As Integer = 0 To polys.Count - 1
                                part(iPart) = countSum
                                countSum += polys(iPart).Count
                            Next

                            'Write Parts and Points
                            bw.Write(polys.Count)
                            bw.Write(countSum)

                            ' Part starts are written in ring order, matching the point order
                            ' below.
                            For iPart As Integer = 0 To polys.Count - 1
                                bw.Write(part(iPart))
                            Next

                            For iPart As Integer = 0 To polys.Count - 1
                                For jPts As Integer = 0 To polys(iPart).Count - 1
                                    bw.Write(polys(iPart)(jPts))
                                    bw.Write(polys(iPart).Y(jPts))
                                Next
                            Next

                            'Write Z range
                            If featureType = 15 Then
                                ' Type 15 gets the Z block; types 15 and 25 get the M block.
                                bw.Write(feature.MinZ)
                                bw.Write(feature.MaxZ)
                                For iPart As Integer = 0 To polys.Count - 1
                                    For jPts As Integer = 0 To polys(iPart).Count - 1
                                        bw.Write(polys(iPart).Z(jPts))
                                    Next
                                Next
                            End If

                            ' M values follow the same ring-then-point order as the coordinates.
                            If featureType = 15 OrElse featureType = 25 Then       'Write M
                                'Write M and M Ranges
                                bw.Write(feature.MinM)
                                bw.Write(feature.MaxM)
                                For iPart As Integer = 0 To polys.Count - 1
                                    For jPts As Integer = 0 To polys(iPart).Count - 1
                                        bw.Write(polys(iPart).M(jPts))
                                    Next
                                Next
                            End If

                        End If
                    Case "MultiPatch"
                        ' A TIN is written as one part per triangle, each with three points, so
                        ' vertices shared between triangles are repeated.
                        If (TypeOf feature Is RasMapperLib.TIN) Then
                            ''Write feature ID
                            bw.Write(utilMath.BitConverterSwapBytesGetBytes(NoDataValue))
                            bw.Write(utilMath.BitConverterSwapBytesGetBytes(NoDataValue))

                            ''Write Type
                            bw.Write(featureType)

                            ''Writes the Extents (this is the translated extents)
                            bw.Write(feature.MinX)
                            bw.Write(feature.MinY)
                            bw.Write(feature.MaxX)
                            bw.Write(feature.MaxY)

                            ' Triangle vertices are looked up through the TIN's shared coordinate
                            ' arrays by the p0, p1 and p2 indices.
                            Dim tinFeature As RasMapperLib.TIN = CType(feature, RasMapperLib.TIN)

                            ' Part count is the triangle count and point count is three times
                            ' that, so 4 triangles give 4 parts and 12 points.
                            bw.Write(tinFeature.TriangleCount())
                            ' Three vertices per triangle, matching the duplicated vertex list
                            ' written below.
                            bw.Write(tinFeature.TriangleCount * 3)


                            Dim triIndex As Integer
                            ' Part i starts at point 3 * i: 0, 3, 6 and so on.
                            For iTri As Integer = 0 To tinFeature.TriangleCount - 1
                                triIndex = iTri * 3
                                bw.Write(triIndex)
                            Next

                            'write part filler
                            For iTri As Integer = 0 To tinFeature.TriangleCount - 1
                                ' Every part type is written as 0, which ImportFeatures reads as a
                                ' triangle strip; a 3-point strip gives exactly one triangle, so a
                                ' TIN written here imports back as a TIN.
                                bw.Write(NoDataValue) 'perhaps nodata
                            Next

                            'write vertices
                            For iTri As Integer = 0 To tinFeature.TriangleCount - 1
                                ' The X,Y pairs are written in triangle order (p0, p1, p2),
                                ' matching the part starts above.
                                Dim t As TIN.TriangleStruct = tinFeature.Triangle(iTri)
                                bw.Write(tinFeature(t.p0))
                                bw.Write(tinFeature.Y(t.p0))

                                bw.Write(tinFeature(t.p1))
                                bw.Write(tinFeature.Y(t.p1))

                                bw.Write(tinFeature(t.p2))
                                bw.Write(tinFeature.Y(t.p2))
                            Next
                            'Write Z range
                            bw.Write(feature.MinZ)
                            ' Z values are written for every multipatch, in the same
                            ' triangle-vertex order as X,Y.
                            bw.Write(feature.MaxZ)

                            ' The same p0, p1, p2 walk is repeated so the i-th Z value belongs to
                            ' the i-th X,Y pair.
                            For iTri As Integer = 0 To tinFeature.TriangleCount - 1
                                Dim t As TIN.TriangleStruct = tinFeature.Triangle(iTri)
                                bw.Write(tinFeature.Z(t.p0))
                                bw.Write(tinFeature.Z(t.p1))
                                bw.Write(tinFeature.Z(t.p2))
                            Next

                            ' The M range and values follow Z, completing the layout
                            ' ImportFeatures reads for type 31.
                            bw.Write(feature.MinM)
                            bw.Write(feature.MaxM)

                            ' M values use the same vertex order again.
                            For iTri As Integer = 0 To tinFeature.TriangleCount - 1
                                Dim t As TIN.TriangleStruct = tinFeature.Triangle(iTri)
                                bw.Write(tinFeature.M(t.p0))
                                bw.Write(tinFeature.M(t.p1))
                                bw.Write(tinFeature.M(t.p2))
                            Next
                        End If

                End Select

                ' Nothing is written for a feature of a different kind, so a zero length marks a
                ' skipped row.
                Dim fLengthInBytes As Integer = bw.BaseStream.Position - shpStartPosition
                ' Skipped rows get no index entry and no record number, and their flag stays
                ' False, so they are left out of the .dbf too.
                If fLengthInBytes = 0 Then
                    summary = summary & "Feature Length in bytes is zero -- nothing exported" & vbCrLf

                    'This is fatal for modern shapefile readers
                    Continue For
                Else
                    ' Content length leaves out the 8-byte record header and is counted in 16-bit
                    ' words: a 2D point record of 28 bytes gives (28 - 8) / 2 = 10.
                    fLengthInBytes -= 8                                     'Correct to length based upon 16 bit words
                    fLengthInBytes \= 2

                    ' The flag array is indexed by the FID column value, so FID values must lie
                    ' within 0 to row count - 1.
                    bFeatureExported(CInt(r.Item("FID"))) = True

                    ' Each .shx entry is the record's start offset in words, then its content
                    ' length, both big-endian; the first record at byte 100 gets offset 50.
                    brTemp.Write(utilMath.BitConverterSwapBytesGetBytes(shpStartPosition \ 2))
                    brTemp.Write(utilMath.BitConverterSwapBytesGetBytes(fLengthInBytes))

                    ''goes back and writes the file length
                    intFID += 1
                    ' Seeks back to the placeholder to write the real record number and length,
                    ' then returns to the end so the next record is appended.
                    bw.BaseStream.Position = shpStartPosition
                    ' Record numbers are 1-based and big-endian.
                    bw.Write(utilMath.BitConverterSwapBytesGetBytes(intFID))       'Write feature ID
                    bw.Write(utilMath.BitConverterSwapBytesGetBytes(fLengthInBytes))       'Content length

                    ''goes to the end of the file
                    bw.BaseStream.Position = bw.BaseStream.Length

                End If

            Next r

            ' Both writers are closed before the headers are patched, because the patching below
            ' opens new streams on the same files.
            bw.Close()
            brTemp.Close()

            ' File length in the header is counted in 16-bit words, so the byte length is halved.
            fileLength = FileSystem.FileLen(shpFilename) \ 2

            ' GetBytes gives little-endian order, so the four bytes are copied in reverse to store
            ' a big-endian length at bytes 24 to 27.
            lengthBytes = BitConverter.GetBytes(fileLength)
            ' The finished header is read back into buffer, patched with the length and rewritten
            ' in place.
            fsTemp = New IO.FileStream(shpFilename, IO.FileMode.Open)
            fsTemp.Read(buffer, 0, 100)
            ' A .shp of 1,000 bytes stores 500 words here.
            buffer(24) = lengthBytes(3)
            buffer(25) = lengthBytes(2)
            buffer(26) = lengthBytes(1)
            buffer(27) = lengthBytes(0)
            fsTemp.Position = 0
            fsTemp.Write(buffer, 0, 100)
            fsTemp.Close()


            ' The .shx length is 100 header bytes plus 8 per record, so 3 records give 124 bytes,
            ' stored as 62 words.
            fileLength = FileSystem.FileLen(shxFilename) \ 2
            lengthBytes = BitConverter.GetBytes(fileLength)
            ' buffer still holds the .shp header, so the .shx gets the same header apart from the
            ' file length.
            fsTemp = New IO.FileStream(shxFilename, IO.FileMode.Open)
            ' The same reversal writes the .shx length big-endian at bytes 24 to 27.
            buffer(24) = lengthBytes(3)
            buffer(25) = lengthBytes(2)
            buffer(26) = lengthBytes(1)
            buffer(27) = lengthBytes(0)
            ' The stream opens at position 0, so the patched header overwrites the 100 zero bytes
            ' written at the start.
            fsTemp.Write(buffer, 0, 100)
            fsTemp.Close()

            ' The .dbf is written from the same row order and flags, so its records line up with
            ' the shape records in this file; a failure here ends the export early, leaving
            ' earlier files in place.
            If Not CBool(ExportAttributes(dbfFilename, layer.FeatureTable, bFeatureExported)) Then
                Return False
            End If
        Next j

        ' True is returned when every kind's attribute file was written, even if some features
        ' produced no record.
        Return True
    End Function


    ''' <summary>
    ''' Writes a dBASE table for the columns that map to numeric or character fields, with one
    ''' record per row whose FID flag is True. The 32-byte header goes last, once the record count
    ''' and lengths are known. Returns True, or False after showing an error.
    ''' </summary>
    Public Shared Function ExportAttributes(ByVal dbfFilename As String, ByVal dt As DataTable, ByVal featureExported() As Boolean)

        Dim dbfFields() As dbfField, fb As System.IO.FileStream, headerBuffer(31) As Byte
        Dim fieldBuffer(31) As Byte, intFieldStart As Short, intRecordLength As Short
        Dim iC As Integer, dc As DataColumn, intNumRecords As Integer, dr As DataRow
        Dim strText As String, dataBuffer() As Byte, jS As Integer
        Dim intFieldIndex As Integer
        ' 13 is written after the field descriptors and 26 after the records, as the file's header
        ' and end markers.
        Dim Terminator As Byte = 13

        Try


            '    **********************************************************************
            '    *                  Here are the steps
            '    *   
            '   1)  First write the file header
            '       a)  for i = 0 to number of fields you need to write
            '           write the correct the set of bytes for the i'th records
            '       b)  close the file with the end of file marker
            '       c)  go back to beginning and write the Record Count
            '   


            fb = New IO.FileStream(dbfFilename, IO.FileMode.Create)
            ' The first 32 bytes are written as zeros to reserve space for the header, which is
            ' filled in memory and written over them at the end.
            ReDim headerBuffer(31)

            'Write the field header
            fb.Write(headerBuffer, 0, 32)

            'Write the version
            headerBuffer(0) = 3

            'Write the current date
            headerBuffer(1) = Now.Year - 1900
            ' The date bytes are year since 1900, month and day, taken from the local clock at
            ' export time.
            headerBuffer(2) = Now.Month
            headerBuffer(3) = Now.Day

            'codepage
            headerBuffer(29) = &H57


            '   *********************************************
            '       First, fill dbfFields() with with the correct types
            'Populates the dbf class with a correct header representation
            ReDim dbfFields(dt.Columns.Count - 1)
            ' Starts at 1 for the flag byte that begins every record; each written field then adds
            ' its width.
            intRecordLength = 1 'termintor

            ' dbfFields has one entry per column, so column index iC is shared between the header
            ' pass and the record pass below.
            For iC = 0 To dt.Columns.Count - 1

                dc = dt.Columns(iC)

                '***********************************************************************************************
                ReDim fieldBuffer(31)

                'Write the field name (assume first 10 characters are unique)
                strText = dc.ColumnName
                ' Names are cut to 10 bytes so they fit the 11-byte name slot with a trailing zero
                ' from the cleared buffer.
                If strText.Length > 10 Then
                    strText = Left(strText, 10)
                End If

                ' The name is copied into the start of the freshly cleared 32-byte descriptor.
                utilMath.AddBytes(0, fieldBuffer, System.Text.Encoding.ASCII.GetBytes(strText))  'field name

                '***********************************************************************************************
                'Finds the field type and moves to next column if it is not writable type
                dbfFields(iC).Type = dc.DataType
                ' Integers become numeric fields 9 characters wide with no decimals.
                If dc.DataType Is GetType(Integer) Then
                    dbfFields(iC).TypeID = "N"
                    dbfFields(iC).Length = 9
                    dbfFields(iC).NumDecimal = 0
                    dbfFields(iC).WriteField = True
                ElseIf dc.DataType Is GetType(Double) OrElse dc.DataType Is GetType(Single) Then
                    dbfFields(iC).TypeID = "F"
                    dbfFields(iC).Length = 19
                    dbfFields(iC).NumDecimal = 11
                    dbfFields(iC).WriteField = True
                ElseIf dc.DataType Is GetType(String) Then
                    ' Character width is the longest non-null value in the column, capped at 255
                    ' because the width is stored in one byte.
                    dbfFields(iC).TypeID = "C"
                    dbfFields(iC).Length = 0
                    ' Null values are skipped when measuring, so a column of only nulls gets width
                    ' 0.
                    For Each dr In dt.Rows
                        If DBNull.Value.Equals(dr(iC)) Then

                        ElseIf dr(iC).length > dbfFields(iC).Length Then
                            dbfFields(iC).Length = dr(iC).length
                        End If
                    Next dr
                    If dbfFields(iC).Length > 255 Then
                        dbfFields(iC).Length = 255
                    End If
                    dbfFields(iC).NumDecimal = 0
                    dbfFields(iC).WriteField = True
                Else 'Don't write these fields to the attribute file
                    ' Other column types get no descriptor and no bytes in the records, and add
                    ' nothing to the record length.
                    dbfFields(iC).WriteField = False
                End If

                ' Only written fields get a descriptor, so the header length grows by 32 bytes per
                ' written column.
                If dbfFields(iC).WriteField Then
                    'Add these byte to the header information for the pgm. refer to specification for byte to format association
                    fieldBuffer(11) = System.Text.Encoding.ASCII.GetBytes(dbfFields(iC).TypeID)(0)         'type
                    ' Width and decimal count go in bytes 16 and 17 of the descriptor; the width
                    ' fits because every mapped width is at most 255.
                    fieldBuffer(16) = dbfFields(iC).Length
                    fieldBuffer(17) = dbfFields(iC).NumDecimal

                    ' With an Integer and a String of longest length 12, the record length becomes
                    ' 1 + 9 + 12 = 22.
                    intRecordLength = intRecordLength + dbfFields(iC).Length

                    'Write the buffer
                    fb.Write(fieldBuffer, 0, 32)
                End If

            Next iC

            Terminator = 13
            ' Marks the end of the field descriptors; the header length recorded below includes
            ' this byte.
            fb.WriteByte(Terminator)

            '    *******************************************
            '    *  Now we have a header written out and
            '    *  the dbFields() correctly filled in.
            '    * 
            '    ******************************************


            '   Now we need to write each record

            '    *******************************************
            '    * Remember to only export records to the  
            '    * attribute table if the record was exported
            '    * in the shape file
            '    ******************************************

            'Write each record
            intFieldStart = fb.Position
            ' intFieldStart now equals 32 + 32 × written fields + 1, which is 97 for two fields
            ' and is stored as the header length.
            intNumRecords = 0

            For Each dr In dt.Rows

                '        *******************************************
                '        * Output the attribute information
                '        ******************************************

                If featureExported(dr("FID")) Then
                    ' The flag byte is a space, which readers treat as a record that is not
                    ' deleted.
                    fb.WriteByte(32)          'Write delimiter
                    For iC = 0 To dt.Columns.Count - 1
                        If dbfFields(iC).WriteField Then

                            '                *******************************************
                            '                * Look to see what type of buffer to set up
                            '                * for output
                            '                ******************************************
                            If TypeOf dr(iC) Is DBNull Then
                                ' Nulls become an all-space field of the column's width.
                                strText = ""
                            ElseIf TypeOf dr(iC) Is Double OrElse TypeOf dr(iC) Is Single Then
                                ' Doubles are written in scientific form, e.g. 1234.5 becomes
                                ' 1.23450000000e+003, which is 18 characters.
                                strText = Format(dr(iC), "0.00000000000e+000")
                            ElseIf TypeOf dr(iC) Is Integer Then
                                ' Integers use their default text form, which is then space-padded
                                ' to the field width.
                                strText = dr(iC).ToString

                            Else
                                ' Strings longer than the measured width are cut to fit, so every
                                ' field keeps its fixed width.
                                strText = CStr(dr(iC))
                                If strText.Length > dbfFields(iC).Length Then
                                    strText = Left(strText, dbfFields(iC).Length)
                                End If

                            End If

                            '                *******************************************
                            '                *  Convert the data to bytes and fill the buffer
                            '                ******************************************

                            dataBuffer = System.Text.Encoding.ASCII.GetBytes(strText)
                            ' ASCII encoding gives one byte per character, so the byte count
                            ' matches the character count used for padding.
                            fb.Write(dataBuffer, 0, dataBuffer.Count)

                            '                'Fill in the rest of the field with empty spaces 
                            For jS = dataBuffer.Length + 1 To dbfFields(iC).Length
                                ' Trailing spaces fill the field to its declared width; no padding
                                ' is written when the value already fills it.
                                fb.WriteByte(32)
                            Next jS
                        End If
                    Next iC

                    ' Only written records are counted, so the header count matches the number of
                    ' shape records in the paired .shp.
                    intNumRecords = intNumRecords + 1
                End If
            Next dr

            ' End-of-file marker written after the last record.
            Terminator = 26
            fb.WriteByte(Terminator)


            '    *******************************************
            '    *  Note the the begin end of file markers used
            '    *  but since the DBF is read linearly this is not
            '    * really needed just like in the shape file where
            '    * you just stop reading when you have read in all
            '    * of the objects
            '    ******************************************

            '' Finally set the record count

            intFieldIndex = 4
            ' Record count at byte 4, header length at byte 8 and record length at byte 10, all
            ' little-endian.
            utilMath.AddBytes(intFieldIndex, headerBuffer, BitConverter.GetBytes(intNumRecords))

            intFieldIndex = 8
            ' intFieldStart is a Short, so GetBytes gives the two bytes expected for the
            ' header-length field.
            utilMath.AddBytes(intFieldIndex, headerBuffer, BitConverter.GetBytes(intFieldStart))

            'write the record length
            intFieldIndex = 10
            ' intRecordLength is also a Short, so two bytes go to offset 10.
            utilMath.AddBytes(intFieldIndex, headerBuffer, BitConverter.GetBytes(intRecordLength))

            ' The completed header overwrites the 32 zero bytes reserved at the start.
            fb.Position = 0
            fb.Write(headerBuffer, 0, 32)

            '  Finally just close the file

            fb.Close()

            'Success
            Return True
        Catch ex As Exception
            ' The stream is closed on failure so the partly written file is not left open.
            If fb IsNot Nothing Then
                fb.Close()
            End If
            ' The error is shown to the user, and the False result makes ExportFeatures stop.
            MsgBox("An error writing shapefile attributes file: " & dbfFilename & vbCrLf & ex.Message, vbExclamation)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Copies a projection file to sit beside an exported .shp, replacing any existing one, and
    ''' returns False without doing anything if the source .prj does not exist.
    ''' </summary>
    Public Shared Function CopyPRJ(ByVal prjFilename As String, ByVal shpFilename As String) As Boolean
        If System.IO.File.Exists(prjFilename) Then
            Dim exportPrjFilename As String

            ' The destination name is the .shp path with its extension swapped, so it shares the
            ' shapefile's base name.
            exportPrjFilename = System.IO.Path.ChangeExtension(shpFilename, ".prj")
            ' The existing file is deleted first because File.Copy without the overwrite flag
            ' throws when the target exists.
            If System.IO.File.Exists(exportPrjFilename) Then
                IO.File.Delete(exportPrjFilename)
            End If
            IO.File.Copy(prjFilename, exportPrjFilename)
            Return True
        Else
            Return False
        End If
    End Function
#End Region
End Class
