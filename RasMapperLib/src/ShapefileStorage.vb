Imports System.IO
Imports Geospatial.GDALAssist
Imports RasMapperLib.TinHelpers

Public Class ShapefileStorage
    ''' <summary>
    ''' Filter string in the "description|pattern" form used by file dialogs. It lists only the .shp
    ''' part; the companion files are found from it by changing the extension.
    ''' </summary>
    Public Const sFileFilter As String = "Shapefile (*.shp)|*.shp"

    ''' <summary>
    ''' Shape-type codes that this class compares with the 32-bit little-endian integer at byte 32
    ''' of the .shp header and at the start of each record, and writes back when exporting. Each
    ''' geometry family has three codes, chosen by whether Z and M values are present. MultiPatch
    ''' has a single code.
    ''' </summary>
    Private Class SHP
        ''' <summary>
        ''' Returned by GetFileShapeType for an export type name it does not know. No loader case
        ''' matches it.
        ''' </summary>
        Public Const ERR As Integer = -1

        Public Class Point
            Public Const Name As String = "Point"
            Public Const XY As Integer = 1
            Public Const XYZM As Integer = 11
            Public Const XYM As Integer = 21
        End Class
        Public Class MultiPoint
            Public Const Name As String = "MultiPoint"
            Public Const XY As Integer = 8
            Public Const XYZM As Integer = 18
            Public Const XYM As Integer = 28
        End Class
        Public Class Polyline
            Public Const Name As String = "Polyline"
            Public Const XY As Integer = 3
            Public Const XYZM As Integer = 13
            Public Const XYM As Integer = 23
        End Class
        Public Class Polygon
            Public Const Name As String = "Polygon"
            Public Const XY As Integer = 5
            Public Const XYZM As Integer = 15
            Public Const XYM As Integer = 25
        End Class
        ''' <summary>
        ''' Only one code exists here. Both loaders read Z and M arrays for every MultiPatch record,
        ''' and the writer always writes both.
        ''' </summary>
        Public Class MultiPatch
            Public Const Name As String = "MultiPatch"
            Public Const ALL As Integer = 31
        End Class
    End Class

#Region "File Paths"
    ''' <summary>
    ''' The three Make*Filename helpers derive companion paths purely by swapping the extension, so
    ''' "C:\data\roads.shp" gives "C:\data\roads.dbf". Every reader and writer, Delete and IsValid
    ''' go through them, so companion files must share the base name.
    ''' </summary>
    Public Shared Function MakeDbfFilename(ByVal shpFilename As String) As String
        Return IO.Path.ChangeExtension(shpFilename, "dbf")
    End Function
    Public Shared Function MakeShxFilename(ByVal shpFilename As String) As String
        Return IO.Path.ChangeExtension(shpFilename, "shx")
    End Function
    Public Shared Function MakePrjFilename(ByVal shpFilename As String) As String
        Return IO.Path.ChangeExtension(shpFilename, "prj")
    End Function
#End Region

#Region "Load"
    ''' <summary>
    ''' Returns Nothing both when no .prj exists and when it fails to parse. Callers therefore treat
    ''' an unreadable projection the same as a missing one and skip reprojection.
    ''' </summary>
    Public Shared Function GetProjection(ByVal shpFilename As String) As ESRIProjection
        Dim prjFilename As String = ShapefileStorage.MakePrjFilename(shpFilename)
        If Not IO.File.Exists(prjFilename) Then Return Nothing
        Try
            Return New ESRIProjection(prjFilename)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads only the 100-byte .shp header. Bytes 36 to 99 hold eight doubles: the X/Y bounds, then
    ''' the Z and M bounds. When the file has a projection, a shared session projection is set, and
    ''' the two differ, only the XY box is reprojected. Its four corners go through the projection
    ''' and the new min/max is taken, since a projected rectangle need not stay axis-aligned. Z and
    ''' M bounds pass through unchanged.
    ''' </summary>
    Private Shared Function LoadExtent(ByVal shpFilename As String) As Extent
        If Not File.Exists(shpFilename) Then Throw New FileNotFoundException(shpFilename)

        Dim sr As FileStream = New FileStream(shpFilename, FileMode.Open, FileAccess.Read)
        Dim shp(99) As Byte

        ' A file shorter than 100 bytes returns fewer bytes, and the unread tail of the buffer
        ' stays zero.
        sr.Read(shp, 0, 100)

        sr.Close()

        Dim num As Integer = BitConverter.ToInt32(shp, 32)

        Dim minX As Double = BitConverter.ToDouble(shp, 36)
        Dim minY As Double = BitConverter.ToDouble(shp, 36 + 8)
        Dim maxX As Double = BitConverter.ToDouble(shp, 36 + 16)
        Dim maxY As Double = BitConverter.ToDouble(shp, 36 + 24)

        Dim minZ As Double = BitConverter.ToDouble(shp, 36 + 32)
        Dim maxZ As Double = BitConverter.ToDouble(shp, 36 + 40)
        Dim minM As Double = BitConverter.ToDouble(shp, 36 + 48)
        Dim maxM As Double = BitConverter.ToDouble(shp, 36 + 56)

        Dim shpProjection As ESRIProjection = GetProjection(shpFilename)
        If shpProjection IsNot Nothing AndAlso SharedData.SRSProjection IsNot Nothing Then
            If Not shpProjection.Equals(SharedData.SRSProjection) Then
                ' Corners in the order lower-left, upper-left, upper-right, lower-right. MaxMinXY
                ' then overwrites the four XY bounds by reference with the box of the projected
                ' corners.
                Dim pms As New PointMs From {
                    {minX, minY}, {minX, maxY}, {maxX, maxY}, {maxX, minY}
                }
                pms.Project(shpProjection, SharedData.SRSProjection)
                pms.MaxMinXY(maxX, minX, maxY, minY)
            End If
        End If

        ' The Extent constructor takes each axis as max then min.
        Return New Extent(maxX, minX, maxY, minY, maxZ, minZ, maxM, minM)
    End Function

    ''' <summary>
    ''' Builds an empty layer of the right subclass without reading geometry; only the first 36
    ''' bytes are read, because the shape type sits at byte 32. A missing .shp or .shx, or an
    ''' unrecognised code, yields a plain FeatureLayer that still carries the name and path.
    ''' LoadFeaturesNew later dispatches on this subclass, so the choice made here decides which
    ''' records get loaded.
    ''' </summary>
    Public Shared Function LoadFeatureLayerShell(ByVal shpFilename As String) As FeatureLayer
        Dim shpName As String = Path.GetFileNameWithoutExtension(shpFilename)
        Dim shxFilename As String = ShapefileStorage.MakeShxFilename(shpFilename)

        If Not File.Exists(shpFilename) OrElse Not File.Exists(shxFilename) Then
            Return New FeatureLayer(shpName, shpFilename)
        End If

        Dim shpBytes(35) As Byte
        Using sr As FileStream = File.OpenRead(shpFilename)
            sr.Read(shpBytes, 0, 36)
        End Using

        Dim num As Integer = BitConverter.ToInt32(shpBytes, 32)

        Select Case num

            Case SHP.Point.XY, SHP.Point.XYZM, SHP.Point.XYM
                Return New PointFeatureLayer(shpName, shpFilename)

            Case SHP.MultiPoint.XY, SHP.MultiPoint.XYZM, SHP.MultiPoint.XYM
                Return New MultiPointFeatureLayer(shpName, shpFilename)

            Case SHP.Polyline.XY, SHP.Polyline.XYZM, SHP.Polyline.XYM
                Return New PolylineFeatureLayer(shpName, shpFilename)

            Case SHP.Polygon.XY, SHP.Polygon.XYZM, SHP.Polygon.XYM
                Return New PolygonFeatureLayer(shpName, shpFilename)

            ' MultiPatch files open as polygon layers, because LoadPolygonFeatures is the loader
            ' that handles their records.
            Case SHP.MultiPatch.ALL
                Return New PolygonFeatureLayer(shpName, shpFilename)

        End Select

        Return New FeatureLayer(shpName, shpFilename)
    End Function

    ''' <summary>
    ''' Same header test and mapping as LoadFeatureLayerShell, but returns the layer type without
    ''' constructing a layer. Missing files or unknown codes give Nothing. Keep both Select blocks
    ''' in step when adding a code.
    ''' </summary>
    Public Shared Function GetFeatureLayerType(ByVal shpFilename As String) As Type
        Dim shpName As String = Path.GetFileNameWithoutExtension(shpFilename)

        Dim shxFilename As String = ShapefileStorage.MakeShxFilename(shpFilename)

        If Not File.Exists(shpFilename) OrElse Not File.Exists(shxFilename) Then
            Return Nothing
        End If

        Dim shpBytes(35) As Byte

        Using sr As FileStream = File.OpenRead(shpFilename)
            sr.Read(shpBytes, 0, 36)
        End Using

        Dim num As Integer = BitConverter.ToInt32(shpBytes, 32)

        Select Case num

            Case SHP.Point.XY, SHP.Point.XYZM, SHP.Point.XYM
                Return GetType(PointFeatureLayer)

            Case SHP.MultiPoint.XY, SHP.MultiPoint.XYZM, SHP.MultiPoint.XYM
                Return GetType(MultiPointFeatureLayer)

            Case SHP.Polyline.XY, SHP.Polyline.XYZM, SHP.Polyline.XYM
                Return GetType(PolylineFeatureLayer)

            Case SHP.Polygon.XY, SHP.Polygon.XYZM, SHP.Polygon.XYM
                Return GetType(PolygonFeatureLayer)

            Case SHP.MultiPatch.ALL
                Return GetType(PolygonFeatureLayer)
            Case Else
                Return Nothing

        End Select
    End Function

    ''' <summary>
    ''' Fills a shell layer in a fixed order: columns from the .dbf header first, then geometry,
    ''' then attribute values. The geometry loaders append to kept the index of every record they
    ''' turn into a feature. ReadAttributes uses that list to fetch the matching .dbf record for
    ''' each table row, so the three calls must run in this order with the same list. Any failure,
    ''' including a missing companion file, ends the load with ErrorMessage set instead of an
    ''' exception.
    ''' </summary>
    Public Shared Sub LoadFeatureTable(ByVal shpFilename As String, ByVal ftl As FeatureLayer)
        Dim dbfFilename As String = ShapefileStorage.MakeDbfFilename(shpFilename)
        Dim shxFilename As String = ShapefileStorage.MakeShxFilename(shpFilename)
        Dim fields() As dbfField = Nothing

        Try
            If Not File.Exists(shpFilename) Then Throw New FileNotFoundException(shpFilename)
            If Not File.Exists(dbfFilename) Then Throw New FileNotFoundException(dbfFilename)
            If Not File.Exists(shxFilename) Then Throw New FileNotFoundException(shxFilename)

            LoadAttributeColumns(shpFilename, ftl, fields)
            Dim kept As New List(Of Integer)
            LoadFeaturesNew(shpFilename, ftl, kept)                 '<- Preferred pathway
            ReadAttributes(shpFilename, ftl, fields, kept)

        Catch ex As Exception
            ftl.ErrorMessage = "Load Error: " & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Parses the 32-byte dBASE header and one 32-byte descriptor per field, handing the
    ''' descriptors back through fields for ReadAttributes. The field count comes from the header
    ''' length: 32 header bytes, plus 32 per field, plus one terminator byte. A header length of 129
    ''' therefore gives (129 - 33) \ 32 = 3 fields.
    ''' </summary>
    Private Shared Sub LoadAttributeColumns(ByVal shpFilename As String, ByVal ftl As FeatureLayer, ByRef fields() As dbfField)
        Dim dt As DataTable = ftl.FeatureTable()
        Dim dbfFilename As String = ShapefileStorage.MakeDbfFilename(shpFilename)

        Dim sr As FileStream = New FileStream(dbfFilename, FileMode.Open, FileAccess.Read)

        Dim hdr(31) As Byte
        sr.Read(hdr, 0, hdr.Length)

        Dim version As Byte = hdr(0)
        Dim y As Byte = hdr(1)
        Dim m As Byte = hdr(2)
        Dim d As Byte = hdr(3)

        Dim numRec As Integer = BitConverter.ToInt32(hdr, 4)

        ' Bytes 8 and 9 hold the header length, and bytes 10 and 11 the record length, both as
        ' little-endian 16-bit values.
        Dim headerBytes As Short = BitConverter.ToInt16(hdr, 8)
        Dim recordBytes As Short = BitConverter.ToInt16(hdr, 10)

        Dim numFields As Integer = (headerBytes - 32 - 1) \ 32

        Dim incompleteTrans As Byte = hdr(28)   '1=ignore transactions, 0=use transactions
        Dim dbflanguagedriver As Byte = hdr(29)

        ' The descriptors are read in one block right after the 32-byte header. The terminator
        ' byte that follows them is not read here.
        Dim fieldSpecs(numFields * 32 - 1) As Byte
        sr.Read(fieldSpecs, 0, fieldSpecs.Length)

        sr.Close()

        ReDim fields(numFields - 1)

        Dim pos As Integer = 0
        For fldno As Integer = 0 To numFields - 1
            With fields(fldno)
                ' Within a descriptor the name fills bytes 0 to 10, padded with NUL characters
                ' that are trimmed off. The type letter is byte 11, the width byte 16 and the
                ' decimal count byte 17.
                .Name = Text.Encoding.UTF8.GetString(fieldSpecs, pos, 11)
                .Name = .Name.Trim(Chr(0))
                .TypeID = Text.Encoding.UTF8.GetString(fieldSpecs, pos + 11, 1)

                Dim offset As Integer = BitConverter.ToInt32(fieldSpecs, pos + 12)
                .Length = fieldSpecs(pos + 16)
                .NumDecimal = fieldSpecs(pos + 17)

                Dim workID As Byte = fieldSpecs(pos + 18)
                Dim nextAutoInc As Integer = BitConverter.ToInt32(fieldSpecs, pos + 19)
                Dim incStep As Integer = BitConverter.ToInt32(fieldSpecs, pos + 23)

                ' Maps the dBASE type letter to a column type. "N" becomes Double only when it
                ' declares decimals, so "N" with zero decimals and "I" both load as Integer. "F"
                ' and "B" load as Double, "L" as Boolean, and "C" or any other letter as String.
                Select Case .TypeID
                    Case "I"
                        .Type = GetType(Integer)
                    Case "N"
                        If .NumDecimal > 0 Then
                            .Type = GetType(Double)
                        Else
                            .Type = GetType(Integer)
                        End If
                    Case "F", "B"
                        .Type = GetType(Double)
                    Case "L"
                        .Type = GetType(Boolean)
                    Case "C"
                        .Type = GetType(String)
                    Case Else
                        .Type = GetType(String)
                End Select

                ' Reconciles the field with a column the layer already has under the same name. A
                ' Single column accepts a Double field and keeps its type; ReadAttributes then
                ' converts with CSng. Any other clash renames the incoming field by appending its
                ' type letter until the name is unused. For example, an existing String "AREA"
                ' meeting an N field with decimals becomes "AREAN", then "AREANN" if that also
                ' exists. The new name stays in fields, so ReadAttributes finds the same column.
                Dim fcol As DataColumn = dt.Columns(.Name)
                If fcol IsNot Nothing AndAlso fcol.DataType IsNot .Type Then
                    If fcol.DataType Is GetType(Single) AndAlso .Type Is GetType(Double) Then
                        .Type = GetType(Single)
                    Else
                        Do
                            .Name &= .TypeID
                        Loop While dt.Columns.IndexOf(.Name) <> -1
                    End If
                End If

                ftl.AddAttributeColumn(.Name, .Type, Nothing, DataColumnViewState.FreeRange)

                ' Moves to the next 32-byte descriptor.
                pos += 32
            End With
        Next
    End Sub
    ''' <summary>
    ''' Single-pass reader that builds a feature for each .shx entry whatever the layer subclass. It
    ''' turns MultiPatch records with triangle patches into Tin features. Unlike the
    ''' LoadPointFeatures family it records no kept indices. It takes the record count from the .shx
    ''' header without the size check in LoadSHXRecs.
    ''' </summary>
    Private Shared Sub LoadFeatures(ByVal shpFilename As String, ByVal ftLayer As FeatureLayer)
        Dim shxFilename As String = ShapefileStorage.MakeShxFilename(shpFilename)

        If Not File.Exists(shpFilename) OrElse Not File.Exists(shxFilename) Then Throw New FileNotFoundException

        ' The scratch arrays start with 1001 slots, since VB array bounds are inclusive.
        ' ReadFeatures_Points grows them by reference when a record has more points, and the
        ' larger size carries over to later records.
        Const pntBufSize As Integer = 1000
        Dim pntXY(pntBufSize, 1) As Double
        Dim pntZ(pntBufSize) As Double
        Dim pntM(pntBufSize) As Double

        Dim tmpPms As New PointMs()

        Dim reproject As Boolean = False
        Dim projectFrom As ESRIProjection = GetProjection(shpFilename)
        ' Reprojection happens only when the file has a readable .prj, a session projection is
        ' set, and the two differ.
        If projectFrom IsNot Nothing AndAlso SharedData.SRSProjection IsNot Nothing AndAlso Not projectFrom.IsEqual(SharedData.SRSProjection) Then
            reproject = True
        End If

        Dim shx() As Byte = File.ReadAllBytes(shxFilename)
        ' The .shx header stores the file length in 16-bit words at byte 24, big-endian.
        ' Subtracting the 50-word header and dividing by 4 words per index entry gives the record
        ' count; for example, 74 words gives (74 - 50) / 4 = 6 records.
        Dim num As Integer = CInt((Utility.Math.BitConverterSwapBytesToInteger(shx, 24) - 50) / 4)
        Dim shpBytes() As Byte = File.ReadAllBytes(shpFilename)
        Dim shpver As Integer = BitConverter.ToInt32(shpBytes, 32)

        ' The first index entry follows the 100-byte .shx header.
        Dim rec As Integer = 100
        For rno As Integer = 1 To num
            ' Each 8-byte index entry holds a big-endian offset and length, both in 16-bit words.
            ' Doubling turns the offset into a byte position.
            Dim shxoffset As Integer = Utility.Math.BitConverterSwapBytesToInteger(shx, rec) * 2
            rec += 8

            Dim intNumBytes As Integer 'absolutely useless data
            ' Each .shp record begins with an 8-byte big-endian header holding the record number
            ' and content length. The offset from the .shx is what drives parsing, so after these
            ' 8 bytes shxoffset points at the little-endian shape type.
            intNumBytes = Utility.Math.BitConverterSwapBytesToInteger(shpBytes, shxoffset)
            Dim recordNumber As Integer
            recordNumber = Utility.Math.BitConverterSwapBytesToInteger(shpBytes, shxoffset + 4)
            shxoffset += 8

            Dim shapetype As Integer = BitConverter.ToInt32(shpBytes, shxoffset)

            Dim ftb As Feature = Nothing

            Select Case shapetype
                Case SHP.Point.XY, SHP.Point.XYZM, SHP.Point.XYM
                    ' Point layout after the 4-byte type: X at +4 and Y at +12. The XYZM code then
                    ' has Z at +20 and M at +28; the XYM code has M at +20. Absent values become
                    ' NaN.
                    Dim pntX As Double = BitConverter.ToDouble(shpBytes, shxoffset + 4)
                    Dim pntY As Double = BitConverter.ToDouble(shpBytes, shxoffset + 12)
                    Dim pntZi As Double
                    Dim pntMi As Double
                    If shapetype = SHP.Point.XY Then
                        pntZi = Single.NaN
                        pntMi = Single.NaN
                    ElseIf shapetype = SHP.Point.XYZM Then
                        pntZi = BitConverter.ToDouble(shpBytes, shxoffset + 4 + 16)
                        pntMi = BitConverter.ToDouble(shpBytes, shxoffset + 4 + 24)
                    ElseIf shapetype = SHP.Point.XYM Then
                        pntZi = Single.NaN
                        pntMi = BitConverter.ToDouble(shpBytes, shxoffset + 4 + 16)
                    End If

                    If reproject Then
                        tmpPms.Clear()
                        tmpPms.Add(pntX, pntY, pntZi, pntMi)
                        tmpPms.Project(projectFrom, SharedData.SRSProjection)
                        ' A one-point PointMs lets the single point go through the same Project
                        ' call as multi-point shapes.
                        ftb = New RasMapperLib.Point(tmpPms(0))
                    Else
                        ftb = New RasMapperLib.Point(pntX, pntY, pntZi, pntMi)
                    End If

                    Exit Select

                Case SHP.MultiPoint.XY, SHP.MultiPoint.XYZM, SHP.MultiPoint.XYM
                    ' MultiPoint content is the type, a 32-byte XY box, then the point count at
                    ' +36, so point data starts 40 bytes in.
                    Dim npi As Integer = BitConverter.ToInt32(shpBytes, shxoffset + 36)
                    shxoffset += 40
                    ' Counts are checked against the remaining bytes before any array is sized
                    ' from them. A corrupt count then raises InvalidDataException instead of
                    ' causing a huge allocation or an out-of-range read.
                    CheckRecordCounts(shpBytes, shxoffset, 0, npi)

                    Dim hasZ As Boolean = shapetype = SHP.MultiPoint.XYZM
                    Dim hasM As Boolean = shapetype = SHP.MultiPoint.XYZM Or shapetype = SHP.MultiPoint.XYM

                    ReadFeatures_Points(shxoffset, shpBytes, hasZ, hasM, npi, pntXY, pntZ, pntM, tmpPms, reproject, projectFrom, SharedData.SRSProjection)

                    ftb = New RasMapperLib.Points(tmpPms)

                    Exit Select

                Case SHP.Polyline.XY, SHP.Polyline.XYZM, SHP.Polyline.XYM
                    ' Polyline and polygon content is the type, a 32-byte box, the part count at
                    ' +36 and the point count at +40. Then come the 4-byte part start indices and
                    ' the points, hence the 44-byte skip.
                    Dim npa As Integer = BitConverter.ToInt32(shpBytes, shxoffset + 36)
                    Dim npi As Integer = BitConverter.ToInt32(shpBytes, shxoffset + 40)
                    shxoffset += 44
                    CheckRecordCounts(shpBytes, shxoffset, npa, npi)

                    Dim Parts(npa - 1) As Integer
                    For ctr As Integer = 0 To npa - 1
                        Parts(ctr) = BitConverter.ToInt32(shpBytes, shxoffset)
                        shxoffset += 4
                    Next

                    Dim hasZ As Boolean = shapetype = SHP.Polyline.XYZM
                    Dim hasM As Boolean = shapetype = SHP.Polyline.XYZM Or shapetype = SHP.Polyline.XYM

                    ReadFeatures_Points(shxoffset, shpBytes, hasZ, hasM, npi, pntXY, pntZ, pntM, tmpPms, reproject, projectFrom, SharedData.SRSProjection)

                    ftb = New RasMapperLib.Polyline(tmpPms, Parts)

                    Exit Select

                Case SHP.Polygon.XY, SHP.Polygon.XYZM, SHP.Polygon.XYM
                    Dim npa As Integer = BitConverter.ToInt32(shpBytes, shxoffset + 36)
                    Dim npi As Integer = BitConverter.ToInt32(shpBytes, shxoffset + 40)
                    shxoffset += 44
                    CheckRecordCounts(shpBytes, shxoffset, npa, npi)

                    Dim Parts(npa - 1) As Integer
                    For ctr As Integer = 0 To npa - 1
                        Parts(ctr) = BitConverter.ToInt32(shpBytes, shxoffset)
                        shxoffset += 4
                    Next

                    Dim hasZ As Boolean = shapetype = SHP.Polygon.XYZM
                    Dim hasM As Boolean = shapetype = SHP.Polygon.XYZM Or shapetype = SHP.Polygon.XYM

                    ' Plain XY polygons go through the chunked XY reader and FromBuffersMutable.
                    ' Polygons with Z or M use the shared scratch buffers and the Polygon
                    ' constructor.
                    If Not hasZ AndAlso Not hasM Then
                        Dim pb As PointMs = ReadFeatures_PointsXY(shxoffset, shpBytes, hasZ, hasM, npi, reproject, projectFrom, SharedData.SRSProjection)
                        ftb = Polygon.FromBuffersMutable(pb, Parts)

                    Else
                        ReadFeatures_Points(shxoffset, shpBytes, hasZ, hasM, npi, pntXY, pntZ, pntM, tmpPms, reproject, projectFrom, SharedData.SRSProjection)

                        ftb = New RasMapperLib.Polygon(tmpPms, Parts)
                    End If
                    Exit Select

                Case SHP.MultiPatch.ALL
                    ' MultiPatch content has the same 44-byte preamble, followed by the part
                    ' starts and then one 4-byte patch type per part. That is why twice the part
                    ' count is passed to CheckRecordCounts.
                    Dim npa As Integer = BitConverter.ToInt32(shpBytes, shxoffset + 36)
                    Dim npi As Integer = BitConverter.ToInt32(shpBytes, shxoffset + 40)
                    shxoffset += 44
                    CheckRecordCounts(shpBytes, shxoffset, 2L * npa, npi)

                    Dim Parts(npa - 1) As Integer
                    For ctr As Integer = 0 To npa - 1
                        Parts(ctr) = BitConverter.ToInt32(shpBytes, shxoffset)
                        shxoffset += 4
                    Next

                    ' Part lengths come from successive start indices, with the last part running
                    ' to the total point count. Starts 0 and 4 with 10 points give lengths 4 and
                    ' 6.
                    Dim partlengths(npa - 1) As Integer
                    For ctr As Integer = 0 To npa - 2
                        partlengths(ctr) = Parts(ctr + 1) - Parts(ctr)
                    Next
                    partlengths(npa - 1) = npi - Parts(npa - 1)

                    Dim patchtypes(npa - 1) As Integer
                    Dim hasTris As Boolean = False

                    For ctr As Integer = 0 To npa - 1
                        patchtypes(ctr) = BitConverter.ToInt32(shpBytes, shxoffset)
                        ' Patch types 0 and 1 are the ones turned into triangles. If no part has
                        ' either type, the record is loaded as a polygon with its patches as
                        ' parts.
                        If patchtypes(ctr) = 0 Or patchtypes(ctr) = 1 Then
                            hasTris = True
                        End If
                        shxoffset += 4
                    Next

                    ReadFeatures_Points(shxoffset, shpBytes, True, True, npi, pntXY, pntZ, pntM, tmpPms, reproject, projectFrom, SharedData.SRSProjection)

                    If hasTris Then
                        ' Each triangle part of n points yields n - 2 triangles, so a 5-point
                        ' strip plus a 4-point fan give 3 + 2 = 5 triangles.
                        Dim ntri As Integer = 0
                        For pn As Integer = 0 To npa - 1
                            If patchtypes(pn) = 0 Or patchtypes(pn) = 1 Then
                                ntri += partlengths(pn) - 2
                            End If
                        Next

                        Dim trup(ntri - 1) As TriangleStruct

                        Dim cidx As Integer = 0

                        ntri = 0
                        ' cidx walks the global point index. After a part's first two points, each
                        ' further point closes one triangle. Type 0 joins it with the two
                        ' preceding points; type 1 joins it with the previous point and the part's
                        ' first point. For a part of points 0 to 3, type 0 gives (2,1,0),(3,2,1)
                        ' and type 1 gives (2,1,0),(3,2,0). After each part, cidx equals the next
                        ' part's start.
                        For pn As Integer = 0 To npa - 1
                            Dim myfirst As Integer = cidx
                            cidx += 2
                            For idx As Integer = 2 To partlengths(pn) - 1
                                If patchtypes(pn) = 0 Then
                                    trup(ntri).AssignPoints(cidx, cidx - 1, cidx - 2)

                                ElseIf patchtypes(pn) = 1 Then
                                    trup(ntri).AssignPoints(cidx, cidx - 1, myfirst)
                                End If
                                ntri += 1
                                cidx += 1
                            Next
                        Next
                        ftb = New RasMapperLib.Tin(tmpPms, trup)
                    Else
                        ftb = New RasMapperLib.Polygon(tmpPms, Parts)
                    End If

                    Exit Select
            End Select
            ftLayer.AddFeature(ftb)
        Next

    End Sub

    ''' <summary>
    ''' Returns the byte offset of every .shp record, in index order. The count is derived as in
    ''' LoadFeatures but rejected when negative or larger than the number of 8-byte entries that fit
    ''' after the 100-byte header. A header claiming more records than the file holds therefore
    ''' fails early; for example, a 148-byte .shx allows at most (148 - 100) \ 8 = 6 records.
    ''' </summary>
    Private Shared Function LoadSHXRecs(ByVal shxFilename As String) As Integer()
        Dim shx() As Byte = File.ReadAllBytes(shxFilename)

        Dim num As Integer = CInt((Utility.Math.BitConverterSwapBytesToInteger(shx, 24) - 50) / 4)
        If num < 0 OrElse num > Math.Max(0, shx.Length - 100) \ 8 Then
            Throw New InvalidDataException("Shapefile index record count exceeds the index file size.")
        End If
        Dim ret(num - 1) As Integer

        Dim pos As Integer = 100
        For ctr As Integer = 0 To num - 1
            ret(ctr) = Utility.Math.BitConverterSwapBytesToInteger(shx, pos) * 2
            pos += 8
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Reads the whole .shp into memory and hands the offsets to the loader that matches the
    ''' subclass chosen by LoadFeatureLayerShell. Each loader skips records of other types and
    ''' appends to kept the index of each record it keeps, in the same order it adds features.
    ''' </summary>
    Private Shared Sub LoadFeaturesNew(ByVal shpFilename As String, ByVal ftl As FeatureLayer, ByVal kept As List(Of Integer))
        Dim shxFilename As String = ShapefileStorage.MakeShxFilename(shpFilename)

        If Not File.Exists(shpFilename) OrElse Not File.Exists(shxFilename) Then Throw New FileNotFoundException

        Dim reproject As Boolean = False
        ' projectto holds the projection read from the file's .prj and is set to Nothing when no
        ' reprojection is needed. The loaders receive it as destProjection and pass it to Project
        ' as the source, with the session projection as the target.
        Dim projectto As ESRIProjection = GetProjection(shpFilename)
        If projectto IsNot Nothing AndAlso SharedData.SRSProjection IsNot Nothing AndAlso Not projectto.IsEqual(SharedData.SRSProjection) Then
            reproject = True
        End If
        If Not reproject Then projectto = Nothing

        Dim recOffsets() As Integer = LoadSHXRecs(shxFilename)

        Dim shpbytes() As Byte = File.ReadAllBytes(shpFilename)


        If TypeOf (ftl) Is PolygonFeatureLayer Then
            Dim plgfts As List(Of Polygon) = LoadPolygonFeatures(recOffsets, shpbytes, kept, projectto)

            For Each ft As Polygon In plgfts
                ftl.AddFeature(ft)
            Next

        ElseIf TypeOf (ftl) Is PolylineFeatureLayer Then
            Dim plyfts As List(Of Polyline) = LoadPolylineFeatures(recOffsets, shpbytes, kept, projectto)

            For Each ft As Polyline In plyfts
                ftl.AddFeature(ft)
            Next

        ElseIf TypeOf (ftl) Is MultiPointFeatureLayer Then
            Dim mpfts As List(Of Points) = LoadMultiPointFeatures(recOffsets, shpbytes, kept, projectto)

            For Each ft As Points In mpfts
                ftl.AddFeature(ft)
            Next

        ElseIf TypeOf (ftl) Is PointFeatureLayer Then
            Dim pntfts As List(Of Point) = LoadPointFeatures(recOffsets, shpbytes, kept, projectto)

            For Each ft As Point In pntfts
                ftl.AddFeature(ft)
            Next

        Else
            'whatever - add them all and see what we get

            Dim plgfts As List(Of Polygon) = LoadPolygonFeatures(recOffsets, shpbytes, kept, projectto)

            ' For a layer of no specific subclass all four loaders run in turn, so features are
            ' grouped by kind (polygons, polylines, multipoints, points) rather than in file
            ' order. kept stays aligned with the added features because both are appended in the
            ' same sequence.
            For Each ft As Polygon In plgfts
                ftl.AddFeature(ft)
            Next

            Dim plyfts As List(Of Polyline) = LoadPolylineFeatures(recOffsets, shpbytes, kept, projectto)

            For Each ft As Polyline In plyfts
                ftl.AddFeature(ft)
            Next

            Dim mpfts As List(Of Points) = LoadMultiPointFeatures(recOffsets, shpbytes, kept, projectto)

            For Each ft As Points In mpfts
                ftl.AddFeature(ft)
            Next

            Dim pntfts As List(Of Point) = LoadPointFeatures(recOffsets, shpbytes, kept, projectto)

            For Each ft As Point In pntfts
                ftl.AddFeature(ft)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Builds one Point per point-type record and skips all others. What goes into kept is ctr, the
    ''' position in records, not the record number stored in the file.
    ''' </summary>
    Private Shared Function LoadPointFeatures(ByVal records() As Integer,
                                              ByVal shpBytes() As Byte, ByVal kept As List(Of Integer),
                                              Optional ByVal destProjection As Projection = Nothing) As List(Of Point)
        Dim retlist As New List(Of Point)
        ' We know we are going to have a number of data features

        For ctr As Integer = 0 To records.Count - 1
            Dim rec As Integer = records(ctr)

            'absolutely useless data
            Dim recordNumber As Integer

            ' These header values are skipped via rec += 8, and only the offset from the index is
            ' relied on.
            Dim intNumBytes As Integer = Utility.Math.BitConverterSwapBytesToInteger(shpBytes, rec)
            recordNumber = Utility.Math.BitConverterSwapBytesToInteger(shpBytes, rec + 4)
            rec += 8

            Dim nShapeType As Integer = BitConverter.ToInt32(shpBytes, rec)

            If nShapeType <> SHP.Point.XY AndAlso nShapeType <> SHP.Point.XYZM AndAlso nShapeType <> SHP.Point.XYM Then Continue For

            Dim x1 As Double = BitConverter.ToDouble(shpBytes, rec + 4)
            Dim Y1 As Double = BitConverter.ToDouble(shpBytes, rec + 4 + 8)
            Dim z1 As Double, m1 As Double

            If nShapeType = SHP.Point.XY Then
                z1 = Single.NaN
                m1 = Single.NaN
            ElseIf nShapeType = SHP.Point.XYZM Then
                z1 = BitConverter.ToDouble(shpBytes, rec + 4 + 16)
                m1 = BitConverter.ToDouble(shpBytes, rec + 4 + 24)
            ElseIf nShapeType = SHP.Point.XYM Then
                z1 = Single.NaN
                m1 = BitConverter.ToDouble(shpBytes, rec + 4 + 16)
            End If

            Dim pt As RasMapperLib.Point = Nothing

            If destProjection IsNot Nothing Then
                Dim bufPts As New PointMs
                bufPts.Add(x1, Y1, z1, m1)
                bufPts.Project(destProjection, SharedData.SRSProjection)
                pt = New RasMapperLib.Point(bufPts(0))
            Else
                pt = New RasMapperLib.Point(x1, Y1, z1, m1)
            End If

            retlist.Add(pt)
            kept.Add(ctr)
        Next

        Return retlist
    End Function
    ''' <summary>
    ''' Polyline loader. One scratch PointMs and one set of arrays serve every record. Each Polyline
    ''' is built from tmpPms right after ReadFeatures_Points refills it, before the next record is
    ''' read.
    ''' </summary>
    Private Shared Function LoadPolylineFeatures(ByVal records() As Integer,
                                                 ByVal shpBytes() As Byte, ByVal kept As List(Of Integer),
                                                 Optional ByVal destProjection As Projection = Nothing) As List(Of Polyline)
        Dim retlist As New List(Of Polyline)

        Const pntBufSize As Integer = 1000

        Dim pntXY(pntBufSize, 1) As Double
        Dim pntZ(pntBufSize) As Double
        Dim pntM(pntBufSize) As Double

        Dim tmpPms As New PointMs()

        Dim reproject As Boolean = destProjection IsNot Nothing

        ' We know we are going to have a number of data features

        For ctr As Integer = 0 To records.Count - 1
            Dim rec = records(ctr)

            'absolutely useless data
            Dim recordNumber As Integer

            Dim intNumBytes As Integer = Utility.Math.BitConverterSwapBytesToInteger(shpBytes, rec)
            recordNumber = Utility.Math.BitConverterSwapBytesToInteger(shpBytes, rec + 4)
            rec += 8

            Dim nShapeType As Integer = BitConverter.ToInt32(shpBytes, rec)

            If nShapeType <> SHP.Polyline.XY AndAlso nShapeType <> SHP.Polyline.XYZM AndAlso nShapeType <> SHP.Polyline.XYM Then Continue For

            ' Same content layout as in LoadFeatures: part count at +36, point count at +40, then
            ' the part starts 44 bytes in.
            Dim npa As Integer = BitConverter.ToInt32(shpBytes, rec + 36)
            Dim npi As Integer = BitConverter.ToInt32(shpBytes, rec + 40)
            rec += 44
            CheckRecordCounts(shpBytes, rec, npa, npi)

            Dim Parts(npa - 1) As Integer
            For i As Integer = 0 To npa - 1
                Parts(i) = BitConverter.ToInt32(shpBytes, rec)
                rec += 4
            Next

            ReadFeatures_Points(rec, shpBytes,
                                nShapeType = SHP.Polyline.XYZM,
                                nShapeType = SHP.Polyline.XYZM Or nShapeType = SHP.Polyline.XYM,
                                npi,
                                pntXY, pntZ, pntM,
                                tmpPms, reproject, destProjection, SharedData.SRSProjection)

            retlist.Add(New Polyline(tmpPms, Parts))
            kept.Add(ctr)
        Next

        Return retlist
    End Function
    ''' <summary>
    ''' Handles both polygon codes and MultiPatch, and every polygon record is kept. A MultiPatch
    ''' record is kept as a Polygon, with its patches as parts, only when none of its patch types is
    ''' 0 or 1. Records with triangle patches produce no feature and no kept entry, so their
    ''' attribute rows are not loaded either.
    ''' </summary>
    Private Shared Function LoadPolygonFeatures(ByVal records() As Integer,
                                                ByVal shpBytes() As Byte, ByVal kept As List(Of Integer),
                                                Optional ByVal destProjection As Projection = Nothing) As List(Of Polygon)
        Dim retlist As New List(Of Polygon)

        Const pntBufSize As Integer = 1000

        Dim pntXY(pntBufSize, 1) As Double
        Dim pntZ(pntBufSize) As Double
        Dim pntM(pntBufSize) As Double

        Dim tmpPms As New PointMs()

        Dim reproject As Boolean = destProjection IsNot Nothing

        ' We know we are going to have a number of data features

        For ctr As Integer = 0 To records.Count - 1
            Dim rec = records(ctr)

            'absolutely useless data
            Dim recordNumber As Integer

            Dim intNumBytes As Integer = Utility.Math.BitConverterSwapBytesToInteger(shpBytes, rec)
            recordNumber = Utility.Math.BitConverterSwapBytesToInteger(shpBytes, rec + 4)
            rec += 8

            Dim nShapeType As Integer = BitConverter.ToInt32(shpBytes, rec)

            If nShapeType = SHP.Polygon.XY OrElse nShapeType = SHP.Polygon.XYZM OrElse nShapeType = SHP.Polygon.XYM Then
                Dim npa As Integer = BitConverter.ToInt32(shpBytes, rec + 36)
                Dim npi As Integer = BitConverter.ToInt32(shpBytes, rec + 40)
                rec += 44
                CheckRecordCounts(shpBytes, rec, npa, npi)

                Dim polyParts(npa - 1) As Integer
                For i As Integer = 0 To npa - 1
                    polyParts(i) = BitConverter.ToInt32(shpBytes, rec)
                    rec += 4
                Next

                Dim shapeHasZ As Boolean = nShapeType = SHP.Polygon.XYZM
                Dim shapeHasM As Boolean = nShapeType = SHP.Polygon.XYZM Or nShapeType = SHP.Polygon.XYM

                Dim poly As Polygon = Nothing

                If Not shapeHasZ AndAlso Not shapeHasM Then
                    Dim pb As PointMs = ReadFeatures_PointsXY(rec, shpBytes, shapeHasZ, shapeHasM, npi, reproject, destProjection, SharedData.SRSProjection)
                    poly = Polygon.FromBuffersMutable(pb, polyParts)
                Else
                    ReadFeatures_Points(rec, shpBytes,
                                        shapeHasZ, shapeHasM, npi,
                                        pntXY, pntZ, pntM,
                                        tmpPms, reproject, destProjection, SharedData.SRSProjection)
                    poly = New Polygon(tmpPms, polyParts)
                End If


                retlist.Add(poly)
                kept.Add(ctr)

                Continue For
            End If

            ' Records that are neither polygon nor MultiPatch are skipped.
            If nShapeType <> SHP.MultiPatch.ALL Then Continue For

            ' Get number of Parts (shapefile defs call them 'Parts')
            Dim npatches As Integer = BitConverter.ToInt32(shpBytes, rec + 36)
            ' Get total number of Points, for all parts
            Dim nPts As Integer = BitConverter.ToInt32(shpBytes, rec + 40)
            ' The part count sits at +36 and the total point count at +40.
            rec += 44
            ' Twice the patch count is passed, because both the part starts and the patch types
            ' take 4 bytes per patch.
            CheckRecordCounts(shpBytes, rec, 2L * npatches, nPts)

            Dim Parts(npatches - 1) As Integer
            Dim partlengths(npatches - 1) As Integer
            Dim patchtypes(npatches - 1) As Integer

            For pn As Integer = 0 To npatches - 1
                Parts(pn) = BitConverter.ToInt32(shpBytes, rec)
                rec += 4
            Next

            For pn As Integer = 0 To npatches - 2
                partlengths(pn) = Parts(pn + 1) - Parts(pn)
            Next
            partlengths(npatches - 1) = nPts - Parts(npatches - 1)

            Dim hasTriangles As Boolean = False

            ' Patch types follow the part starts, one 4-byte value per patch.
            For pn As Integer = 0 To npatches - 1
                patchtypes(pn) = BitConverter.ToInt32(shpBytes, rec)
                If patchtypes(pn) = 0 Or patchtypes(pn) = 1 Then
                    hasTriangles = True
                End If
                rec += 4
            Next

            ReadFeatures_Points(rec, shpBytes,
                                True, True, ' MultiPatch always has Z and M
                                nPts,
                                pntXY, pntZ, pntM,
                                tmpPms, reproject, destProjection, SharedData.SRSProjection)

            If Not hasTriangles Then
                retlist.Add(New Polygon(tmpPms, Parts))
                kept.Add(ctr)
            End If
            Continue For
        Next

        Return retlist
    End Function
    ''' <summary>
    ''' MultiPoint loader. Its content has no part list, so the point count sits at +36 and the
    ''' points begin 40 bytes in.
    ''' </summary>
    Private Shared Function LoadMultiPointFeatures(ByVal records() As Integer,
                                                   ByVal shpBytes() As Byte, ByVal kept As List(Of Integer),
                                                   Optional ByVal destProjection As Projection = Nothing) As List(Of Points)
        Dim retlist As New List(Of Points)

        Const pntBufSize As Integer = 1000

        Dim pntXY(pntBufSize, 1) As Double
        Dim pntZ(pntBufSize) As Double
        Dim pntM(pntBufSize) As Double

        Dim tmpPms As New PointMs()

        Dim reproject As Boolean = destProjection IsNot Nothing


        ' We know we are going to have a number of data features

        For ctr As Integer = 0 To records.Count - 1
            Dim rec = records(ctr)

            'absolutely useless data
            Dim recordNumber As Integer

            Dim intNumBytes As Integer = Utility.Math.BitConverterSwapBytesToInteger(shpBytes, rec)
            recordNumber = Utility.Math.BitConverterSwapBytesToInteger(shpBytes, rec + 4)

            rec += 8

            Dim nShapeType As Integer = BitConverter.ToInt32(shpBytes, rec)

            If nShapeType = SHP.MultiPoint.XY OrElse nShapeType = SHP.MultiPoint.XYZM OrElse nShapeType = SHP.MultiPoint.XYM Then
                Dim npi As Integer = BitConverter.ToInt32(shpBytes, rec + 36)
                rec += 40
                CheckRecordCounts(shpBytes, rec, 0, npi)

                ReadFeatures_Points(rec, shpBytes,
                                    nShapeType = SHP.MultiPoint.XYZM, nShapeType = SHP.MultiPoint.XYZM Or nShapeType = SHP.MultiPoint.XYM,
                                    npi,
                                    pntXY, pntZ, pntM,
                                    tmpPms, reproject, destProjection, SharedData.SRSProjection)

                retlist.Add(New Points(tmpPms))
                kept.Add(ctr)

                Continue For
            End If
        Next

        Return retlist
    End Function

    ''' <summary>
    ''' Copies .dbf values into the layer table. Row ftno reads record kept(ftno), so this relies on
    ''' the table holding one row per added feature, in add order. Records are fixed-width: a
    ''' one-byte deletion flag, then each field's width. The record length is 1 plus the sum of
    ''' widths, and data starts after the 32-byte header, 32 bytes per field and the terminator.
    ''' </summary>
    Private Shared Sub ReadAttributes(ByVal shpFilename As String, ByVal ftl As FeatureLayer, ByVal fields() As dbfField, ByVal kept As List(Of Integer))
        Dim dbfFilename As String = ShapefileStorage.MakeDbfFilename(shpFilename)

        Dim dt As DataTable = ftl.FeatureTable()

        Dim dbfBytes() As Byte = File.ReadAllBytes(dbfFilename)
        Dim numflds As Integer = fields.Length

        Dim recPos As Integer = numflds * 32 + 32 + 1
        Dim firstRecPos As Integer = recPos
        Dim recLen As Integer = 1 + fields.Sum(Function(f) f.Length)
        Dim fldPos As Integer = 0

        ' Column positions are resolved once, using the possibly renamed field names. Absent or
        ' read-only columns get -1 and are skipped, though their bytes are still stepped over.
        Dim fldindices(numflds - 1) As Integer
        For fidx As Integer = 0 To numflds - 1
            fldindices(fidx) = dt.Columns.IndexOf(fields(fidx).Name)
            If fldindices(fidx) > -1 AndAlso dt.Columns(fldindices(fidx)).ReadOnly Then
                fldindices(fidx) = -1
            End If
        Next

        ' Example: two fields of widths 10 and 19 give firstRecPos 97 and recLen 30. With kept =
        ' {0, 2}, row 1 starts reading at 97 + 2 * 30 + 1 = 158, just past record 2's deletion
        ' flag.
        For ftno As Integer = 0 To dt.Rows.Count - 1
            ' Each feature reads its own record's row, so rows of records the loaders skipped are stepped over.
            recPos = firstRecPos + kept(ftno) * recLen + 1

            For fldno As Integer = 0 To fields.Count - 1
                Dim fld As dbfField = fields(fldno)

                ' Each value is decoded as UTF-8 over the field's full width, so it carries its
                ' space padding until trimmed or parsed.
                Dim sval As String = Text.Encoding.UTF8.GetString(dbfBytes, recPos, fld.Length)

                If fldindices(fldno) <> -1 Then
                    ' Integers go through Utility.Math.String2Integer. Doubles that parse to NaN
                    ' leave the cell untouched rather than storing NaN. Strings, L fields and any
                    ' other type are assigned as trimmed text.
                    If fld.Type Is GetType(Integer) Then
                        dt.Rows(ftno)(fldindices(fldno)) = Utility.Math.String2Integer(sval)

                    ElseIf fld.Type Is GetType(Double) Then
                        Dim dbval As Double = Utility.Math.String2Double(sval)
                        If Not Double.IsNaN(dbval) Then
                            dt.Rows(ftno)(fldindices(fldno)) = dbval
                        End If

                    ElseIf fld.Type Is GetType(Single) Then
                        Dim dbval As Double = Utility.Math.String2Double(sval)
                        If Not Double.IsNaN(dbval) Then
                            dt.Rows(ftno)(fldindices(fldno)) = CSng(dbval)
                        End If

                    Else
                        dt.Rows(ftno)(fldindices(fldno)) = sval.Trim
                    End If
                End If
                ' Moves past this field whether or not it was stored, keeping later fields
                ' aligned.
                recPos += fld.Length
            Next
        Next
    End Sub

    ''' <summary>
    ''' Decodes count points from bytes at rec into pmsBuffer and advances rec past them by
    ''' reference. The layout is count XY pairs of 16 bytes each, then, if present, a 16-byte Z
    ''' range followed by count Z doubles, then the same for M. XY, Z and M are caller-owned scratch
    ''' arrays, reallocated only when a record needs more slots. pmsBuffer is cleared and refilled
    ''' on each call, so its content belongs to the current record only.
    ''' </summary>
    Private Shared Sub ReadFeatures_Points(ByRef rec As Integer, ByVal bytes() As Byte,
            ByVal getZ As Boolean, ByVal getM As Boolean, ByVal count As Integer,
            ByRef XY As Double(,), ByRef Z As Double(), ByRef M As Double(),
            ByVal pmsBuffer As PointMs,
            ByVal reproject As Boolean,
            ByVal projectFrom As Projection, ByVal projectTo As Projection)
        If count > Z.Count Then
            ReDim XY(count, 1), Z(count), M(count)
        End If

        Dim byteCount As Integer = count * 8
        ' BlockCopy into a two-dimensional Double array fills it in row-major order, so the
        ' interleaved x,y doubles land as XY(i,0) and XY(i,1).
        Buffer.BlockCopy(bytes, rec, XY, 0, byteCount + byteCount)
        rec += count * 16
        ' Z is read only when requested and the bounds test passes. Otherwise every Z is NaN and
        ' rec does not move, which also sets the position the M test starts from.
        If getZ AndAlso rec + byteCount < bytes.Count Then
            ' Skips the two-double Z range before the values.
            rec += 16
            Buffer.BlockCopy(bytes, rec, Z, 0, byteCount)
            rec += count * 8
        Else
            For i As Integer = 0 To count - 1
                Z(i) = Single.NaN
            Next
        End If

        ' M follows Z, or the XY block when Z was not read, with the same 16-byte range before its
        ' values.
        If getM AndAlso rec + byteCount < bytes.Count Then
            rec += 16
            Buffer.BlockCopy(bytes, rec, M, 0, byteCount)
            rec += count * 8
        Else
            For i As Integer = 0 To count - 1
                M(i) = Single.NaN
            Next
        End If

        pmsBuffer.Clear()
        ' Setting Capacity to count presizes storage for the Add loop.
        pmsBuffer.Capacity = count

        For i As Integer = 0 To count - 1
            pmsBuffer.Add(XY(i, 0), XY(i, 1), Z(i), M(i))
        Next

        If reproject Then
            pmsBuffer.Project(projectFrom, projectTo)
        End If
    End Sub
    ''' <summary>
    ''' XY-only variant for plain polygons. It returns a new PointMs with Z and M set to NaN instead
    ''' of filling the shared buffers, copying through a reusable array in chunks. It still advances
    ''' rec past the Z and M blocks when flagged, so rec ends where ReadFeatures_Points would leave
    ''' it.
    ''' </summary>
    Private Shared Function ReadFeatures_PointsXY(ByRef rec As Integer, ByVal bytes() As Byte,
            ByVal bufHasZ As Boolean, ByVal bufHasM As Boolean, ByVal count As Integer,
            ByVal reproject As Boolean,
            ByVal projectFrom As Projection, ByVal projectTo As Projection) As PointMs
        Dim pb As New PointMs
        pb.Capacity = count

        ' chunksize is a point count capped at 1,048,576. Below the cap the minimum picks count *
        ' 16, which exceeds count, so only one chunk is read. For 100 points: chunksize 1600,
        ' numChunks 1, and the last chunk is 1600 - (1600 - 100) = 100 points. For 2,000,000
        ' points there are two chunks, of 1,048,576 and 951,424 points.
        Dim chunksize As Integer = Math.Min(1024 * 1024, count * 2 * 8)

        Dim xy(chunksize - 1, 1) As Double

        Dim numChunks As Integer = CInt(Math.Ceiling(count / chunksize))

        For ict As Integer = 1 To numChunks
            Dim thisChunkSize As Integer = 0

            If ict = numChunks Then
                ' The final chunk takes what remains; numChunks * chunksize - count is the unused
                ' tail of that chunk.
                thisChunkSize = chunksize - (numChunks * chunksize - count)
            Else
                thisChunkSize = chunksize
            End If

            Dim byteCount As Integer = thisChunkSize * 2 * 8

            Buffer.BlockCopy(bytes, rec, xy, 0, byteCount)
            rec += byteCount
            For ptno As Integer = 0 To thisChunkSize - 1
                pb.Add(xy(ptno, 0), xy(ptno, 1), Single.NaN, Single.NaN)
            Next
        Next

        If reproject Then
            pb.Project(projectFrom, projectTo)
        End If

        ' Each optional block is a 16-byte range plus count doubles.
        Dim skipLen As Integer = count * 8
        If bufHasZ AndAlso rec + skipLen < bytes.Count Then
            rec += count * 8 + 16
        End If
        If bufHasM AndAlso rec + skipLen < bytes.Count Then
            rec += count * 8 + 16
        End If

        Return pb
    End Function

    ''' <summary>
    ''' Checks that partEntries 4-byte integers plus pointCount 16-byte XY pairs fit in the bytes
    ''' after pos; Z and M arrays are not counted. The arithmetic is done in Long, so large counts
    ''' cannot overflow before the comparison. Example: 2 parts and 10 points need 8 + 160 = 168
    ''' bytes.
    ''' </summary>
    Private Shared Sub CheckRecordCounts(ByVal bytes() As Byte, ByVal pos As Integer, ByVal partEntries As Long, ByVal pointCount As Integer)
        Dim remaining As Long = CLng(bytes.Length) - pos
        If pos < 0 OrElse partEntries < 0 OrElse pointCount < 0 OrElse partEntries * 4 + CLng(pointCount) * 16 > remaining Then
            Throw New InvalidDataException("Shapefile record counts exceed the file size.")
        End If
    End Sub
#End Region

#Region "Save"
    ''' <summary>
    ''' Deletes the files that comprise the indicated Shapefile
    ''' </summary>
    ''' <param name="shpFilename">Name of the Shapefile (.shp file)</param>
    Public Shared Sub Delete(ByVal shpFilename As String)
        ' Removes the .shp, .shx, .dbf and .prj in that order. Any exception is swallowed, so a
        ' failure part-way leaves the later files in place and the caller gets no signal.
        Try
            If File.Exists(shpFilename) Then
                File.Delete(shpFilename)
            End If

            Dim shxFilename As String = ShapefileStorage.MakeShxFilename(shpFilename)
            If File.Exists(shxFilename) Then
                File.Delete(shxFilename)
            End If

            Dim dbfFilename As String = ShapefileStorage.MakeDbfFilename(shpFilename)
            If File.Exists(dbfFilename) Then
                File.Delete(dbfFilename)
            End If

            Dim prjFilename As String = ShapefileStorage.MakePrjFilename(shpFilename)
            If File.Exists(prjFilename) Then
                File.Delete(prjFilename)
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' True when at least one feature maps to an exportable kind. Empty layers, and layers holding
    ''' only other feature kinds, give False.
    ''' </summary>
    Public Shared Function CanExportFeatures(ByVal layer As FeatureLayer) As Boolean
        Dim ftLayer = layer
        Dim hasZ As Boolean = False
        Dim hasM As Boolean = False
        If GetUniqueExportTypes(ftLayer, hasZ, hasM).IsNullOrEmpty Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Collects the export kinds present: Tin as MultiPatch; Polygon, Extent and MeshFV2D as
    ''' Polygon; Polyline; Points as MultiPoint; and Point. The tests run in this order and the
    ''' first match wins, so each feature counts in one kind only. hasZ and hasM are set when any
    ''' non-null feature has them, and they then apply to every output file.
    ''' </summary>
    Private Shared Function GetUniqueExportTypes(ByVal ftLayer As FeatureLayer, ByRef hasZ As Boolean, ByRef hasM As Boolean) As List(Of String)
        hasZ = False
        hasM = False
        Dim types As New HashSet(Of String)

        For Each ft In ftLayer.Features()
            If ft Is Nothing Then Continue For
            If TypeOf ft Is Tin Then
                types.Add("MultiPatch")
            ElseIf TypeOf ft Is Polygon OrElse
                   TypeOf ft Is Extent OrElse
                   TypeOf ft Is MeshFV2D Then
                types.Add("Polygon")
            ElseIf TypeOf ft Is Polyline Then
                types.Add("Polyline")
            ElseIf TypeOf ft Is Points Then
                types.Add("MultiPoint")
            ElseIf TypeOf ft Is Point Then
                types.Add("Point")
            End If

            If ft.HasZ Then hasZ = True
            If ft.HasM Then hasM = True
        Next

        Return (From s In types).ToList()
    End Function

    ''' <summary>
    ''' Maps an export kind to its shape code. Z forces the XYZM code, so M values are written
    ''' whenever Z is; M alone gives the XYM code. Example: "Polyline" with hasZ False and hasM True
    ''' gives 23.
    ''' </summary>
    Private Shared Function GetFileShapeType(ByVal exportTypeName As String, ByVal hasZ As Boolean, ByVal hasM As Boolean) As Integer
        Select Case exportTypeName
            Case "Point"
                If hasZ Then
                    Return SHP.Point.XYZM
                ElseIf hasM Then
                    Return SHP.Point.XYM
                Else
                    Return SHP.Point.XY
                End If

            Case "MultiPoint"
                If hasZ Then
                    Return SHP.MultiPoint.XYZM
                ElseIf hasM Then
                    Return SHP.MultiPoint.XYM
                Else
                    Return SHP.MultiPoint.XY
                End If

            Case "Polyline"
                If hasZ Then
                    Return SHP.Polyline.XYZM
                ElseIf hasM Then
                    Return SHP.Polyline.XYM
                Else
                    Return SHP.Polyline.XY
                End If

            Case "Polygon"
                If hasZ Then
                    Return SHP.Polygon.XYZM
                ElseIf hasM Then
                    Return SHP.Polygon.XYM
                Else
                    Return SHP.Polygon.XY
                End If

            Case "MultiPatch"
                Return SHP.MultiPatch.ALL

            Case Else
                Return SHP.ERR

        End Select
    End Function


    ''' <summary>
    ''' Computes the layer extent when it is absent, because the header bounds are taken from it.
    ''' </summary>
    Public Shared Function WriteShapefile(ByVal featureLayer As FeatureLayer, ByVal shpFilename As String, Optional ByRef summary As String = "") As Boolean
        If featureLayer.Extent Is Nothing Then
            featureLayer.ComputeExtent()
            Dim ftext = featureLayer.Extent
        End If
        Return WriteShapefile(featureLayer, featureLayer.Extent, shpFilename, summary)
    End Function
    ''' <summary>
    ''' Writes one shapefile set per export kind. With one kind the given name is used; with
    ''' several, each file name gets the kind appended. For example, "roads.shp" holding points and
    ''' polylines becomes "roads_Point.shp" and "roads_Polyline.shp". For each file the .shp and
    ''' .shx are written together, their lengths are patched afterwards, then the .dbf is written
    ''' for exactly the features that produced records. Returns False if any .dbf write failed;
    ''' other failures throw.
    ''' </summary>
    Private Shared Function WriteShapefile(ByVal ftLayer As FeatureLayer, ByVal extent As Extent, ByVal outputShapeFilename As String, ByRef summary As String) As Boolean
        Dim hasZ As Boolean = False
        Dim hasM As Boolean = False
        Dim uniqueTypes As List(Of String) = GetUniqueExportTypes(ftLayer, hasZ, hasM)
        Dim allWritten As Boolean = True

        For uniqueTypesCounter As Integer = 0 To uniqueTypes.Count - 1
            Dim currFilename As String
            ' We might need to create multiple files if data are mixed
            If uniqueTypes.Count > 1 Then
                currFilename = IO.Path.Combine(IO.Path.GetDirectoryName(outputShapeFilename),
                    IO.Path.GetFileNameWithoutExtension(outputShapeFilename) & "_" _
                    & uniqueTypes(uniqueTypesCounter) & ".shp")
            Else
                currFilename = outputShapeFilename
            End If

            Dim dir As String = IO.Path.GetDirectoryName(currFilename)
            ' Creates the output folder when the path names one that is missing. A bare file name
            ' has an empty directory and lands in the current directory.
            If dir <> "" AndAlso IO.Directory.Exists(dir) = False Then IO.Directory.CreateDirectory(dir)

            Dim shxFilename As String = ShapefileStorage.MakeShxFilename(currFilename)
            Dim dbfFilename As String = ShapefileStorage.MakeDbfFilename(currFilename)
            Dim prjFilename As String = ShapefileStorage.MakePrjFilename(currFilename)

            ' FileMode.Create truncates any existing files of the same name.
            Dim shpBinaryWriter As New IO.BinaryWriter(New IO.FileStream(currFilename, IO.FileMode.Create))
            Dim shxBinaryWriter As New IO.BinaryWriter(New IO.FileStream(shxFilename, IO.FileMode.Create))

            ' The code comes from the layer-wide Z and M flags, so every record in this file uses
            ' the same code.
            Dim defaultShapeType As Integer = GetFileShapeType(uniqueTypes(uniqueTypesCounter), hasZ, hasM)

            ' Write the Shapefile Header

            Dim zeroBytes(3) As Byte : zeroBytes(0) = 0 : zeroBytes(1) = 0 : zeroBytes(2) = 0 : zeroBytes(3) = 0
            Dim dblZero As Double = 0

            ' File Code
            shpBinaryWriter.Write(Utility.Math.BitConverterSwapBytesGetBytes(9994)) ' 0
            ' Apparently, this value is actually MSB, not LSB (little-endian)
            For pos As Integer = 1 To 6  ' 4 to 24, file length written back later
                ' Bytes 4 to 27 are zero-filled. The file length in 16-bit words is patched in at
                ' byte 24 once all records are written.
                shpBinaryWriter.Write(zeroBytes)
            Next

            ' BinaryWriter writes little-endian, which suits the version and shape type. Only the
            ' file code, lengths and record headers go through the byte-swapping helper.
            shpBinaryWriter.Write(BitConverter.GetBytes(1000))      ' version 28
            shpBinaryWriter.Write(BitConverter.GetBytes(defaultShapeType)) ' Shape Type 32
            ' The whole layer's extent goes into every file, even when the output is split by
            ' kind.
            shpBinaryWriter.Write(extent.MinX)      ' min x 36
            shpBinaryWriter.Write(extent.MinY)      ' min y 44
            shpBinaryWriter.Write(extent.MaxX)      ' max x 52
            shpBinaryWriter.Write(extent.MaxY)      ' max y 60
            If hasZ Then
                shpBinaryWriter.Write(extent.MinZ)  ' min z 68
                shpBinaryWriter.Write(extent.MaxZ)  ' max z 76
            Else
                shpBinaryWriter.Write(dblZero)      ' min z 68
                shpBinaryWriter.Write(dblZero)      ' max z 76
            End If
            ' Z bounds follow the layer-wide hasZ flag, while M bounds follow extent.HasM.
            If extent.HasM Then
                shpBinaryWriter.Write(extent.MinM)  ' min m 84
                shpBinaryWriter.Write(extent.MaxM)  ' max m 92
            Else
                shpBinaryWriter.Write(dblZero)      ' min m 84
                shpBinaryWriter.Write(dblZero)      ' max m 92
            End If

            ' The .shx starts with 100 zero bytes as a placeholder. After the .shp is closed, its
            ' header is copied here with the .shx length substituted.
            Dim shxHdr(99) As Byte

            shxBinaryWriter.Write(shxHdr)

            ' rec marks, per feature index, whether a record was written to this file.
            ' WriteAttributes uses it to write .dbf rows only for those features, so .dbf row n
            ' matches .shp record n.
            Dim rec(ftLayer.FeatureCount() - 1) As Boolean
            Dim ndx As Integer = 0

            For fti As Integer = 0 To ftLayer.FeatureCount() - 1
                Dim ft As Feature = ftLayer.Feature(fti)
                ' pos is the byte offset of this record's header, kept so the header can be filled
                ' in once the content length is known.
                Dim pos As Integer = CType(shpBinaryWriter.BaseStream.Position, Integer)
                Dim reclen As Integer

                Select Case uniqueTypes(uniqueTypesCounter)
                    Case "Point"
                        ' Features of other kinds are skipped without writing anything, so reclen
                        ' below stays 0.
                        If TypeOf ft IsNot Point Then Continue For
                        Dim p As Point = CType(ft, Point)

                        ' Placeholder for the 8-byte record header (number and content length),
                        ' rewritten after the content.
                        shpBinaryWriter.Write(zeroBytes)        ' rec #
                        shpBinaryWriter.Write(zeroBytes)        ' length, words
                        ' Write(Integer) emits the 4-byte little-endian shape type; the other
                        ' cases do the same.
                        shpBinaryWriter.Write(defaultShapeType) ' Shape Type
                        shpBinaryWriter.Write(p.X)              ' x
                        shpBinaryWriter.Write(p.Y)              ' y
                        ' Point content is X and Y, then Z only for the XYZM code, and M for both
                        ' XYZM and XYM. An XY point takes 8 + 4 + 16 = 28 bytes, so its content
                        ' length is (28 - 8) / 2 = 10 words.
                        If defaultShapeType = SHP.Point.XYZM Then
                            shpBinaryWriter.Write(p.Z)          ' z
                        End If
                        If defaultShapeType = SHP.Point.XYZM OrElse defaultShapeType = SHP.Point.XYM Then
                            shpBinaryWriter.Write(p.M)          ' m
                        End If


                    Case "MultiPoint"
                        If TypeOf ft IsNot Points Then Continue For
                        Dim p As Points = CType(ft, Points)

                        shpBinaryWriter.Write(zeroBytes)        ' rec #
                        shpBinaryWriter.Write(zeroBytes)        ' length, words
                        shpBinaryWriter.Write(defaultShapeType) ' Shape Type

                        ' The per-record box comes from the feature's own bounds.
                        shpBinaryWriter.Write(ft.MinX)      ' min x
                        shpBinaryWriter.Write(ft.MinY)      ' min y
                        shpBinaryWriter.Write(ft.MaxX)      ' max x
                        shpBinaryWriter.Write(ft.MaxY)      ' max y

                        shpBinaryWriter.Write(p.Count)      ' Count

                        For pi As Integer = 0 To p.Count - 1
                            shpBinaryWriter.Write(p.X(pi))
                            shpBinaryWriter.Write(p.Y(pi))
                        Next

                        ' The Z block is a min/max pair followed by one value per point. The M
                        ' block has the same shape and follows Z, the order the readers expect.
                        If defaultShapeType = SHP.MultiPoint.XYZM Then
                            shpBinaryWriter.Write(ft.MinZ)      ' min z
                            shpBinaryWriter.Write(ft.MaxZ)      ' max z
                            For pi As Integer = 0 To p.Count - 1
                                shpBinaryWriter.Write(p.Z(pi))
                            Next
                        End If
                        If defaultShapeType = SHP.MultiPoint.XYZM OrElse defaultShapeType = SHP.MultiPoint.XYM Then
                            shpBinaryWriter.Write(ft.MinM)      ' min m
                            shpBinaryWriter.Write(ft.MaxM)      ' max m
                            For pi As Integer = 0 To p.Count - 1
                                shpBinaryWriter.Write(p.M(pi))
                            Next
                        End If


                    Case "Polyline"
                        If TypeOf (ft) IsNot Polyline Then Continue For
                        Dim p As Polyline = CType(ft, Polyline)

                        shpBinaryWriter.Write(zeroBytes)        ' rec #
                        shpBinaryWriter.Write(zeroBytes)        ' length, words
                        shpBinaryWriter.Write(defaultShapeType) ' Shape Type

                        shpBinaryWriter.Write(ft.MinX)          ' min x
                        shpBinaryWriter.Write(ft.MinY)          ' min y
                        shpBinaryWriter.Write(ft.MaxX)          ' max x
                        shpBinaryWriter.Write(ft.MaxY)          ' max y

                        ' Part count, then point count, then each part's starting point index.
                        shpBinaryWriter.Write(p.PartsCount())   ' Num parts
                        shpBinaryWriter.Write(p.Count)          ' Num points

                        For prti As Integer = 0 To p.PartsCount() - 1
                            shpBinaryWriter.Write(p.PartStartIndex(prti))
                        Next

                        For ptsi As Integer = 0 To p.Count - 1
                            shpBinaryWriter.Write(p.X(ptsi))
                            shpBinaryWriter.Write(p.Y(ptsi))
                        Next

                        If defaultShapeType = SHP.Polyline.XYZM Then
                            shpBinaryWriter.Write(ft.MinZ)      ' min z
                            shpBinaryWriter.Write(ft.MaxZ)      ' max z
                            For ptsi As Integer = 0 To p.Count - 1
                                shpBinaryWriter.Write(p.Z(ptsi))
                            Next
                        End If
                        If defaultShapeType = SHP.Polyline.XYZM OrElse defaultShapeType = SHP.Polyline.XYM Then
                            shpBinaryWriter.Write(ft.MinM)      ' min m
                            shpBinaryWriter.Write(ft.MaxM)      ' max m
                            For ptsi As Integer = 0 To p.Count - 1
                                shpBinaryWriter.Write(p.M(ptsi))
                            Next
                        End If


                    Case "Polygon"
                        ' Three feature kinds are exported with this polygon record layout;
                        ' anything else is skipped.
                        If TypeOf ft Is Polygon Then
                            Dim p As Polygon = CType(ft, Polygon)

                            shpBinaryWriter.Write(zeroBytes)        ' rec #
                            shpBinaryWriter.Write(zeroBytes)        ' length, words
                            shpBinaryWriter.Write(defaultShapeType) ' Shape Type

                            shpBinaryWriter.Write(ft.MinX)          ' min x
                            shpBinaryWriter.Write(ft.MinY)          ' min y
                            shpBinaryWriter.Write(ft.MaxX)          ' max x
                            shpBinaryWriter.Write(ft.MaxY)          ' max y

                            shpBinaryWriter.Write(p.PartsCount())   ' Num parts
                            shpBinaryWriter.Write(p.Count)          ' Num points

                            For prti As Integer = 0 To p.PartsCount() - 1
                                shpBinaryWriter.Write(p.PartStartIndex(prti))
                            Next

                            For ptsi As Integer = 0 To p.Count - 1
                                shpBinaryWriter.Write(p.X(ptsi))
                                shpBinaryWriter.Write(p.Y(ptsi))
                            Next

                            If defaultShapeType = SHP.Polygon.XYZM Then
                                shpBinaryWriter.Write(ft.MinZ)      ' min z
                                shpBinaryWriter.Write(ft.MaxZ)      ' max z
                                For ptsi As Integer = 0 To p.Count - 1
                                    shpBinaryWriter.Write(p.Z(ptsi))
                                Next
                            End If
                            If defaultShapeType = SHP.Polygon.XYZM OrElse defaultShapeType = SHP.Polygon.XYM Then
                                shpBinaryWriter.Write(ft.MinM)      ' min m
                                shpBinaryWriter.Write(ft.MaxM)      ' max m
                                For ptsi As Integer = 0 To p.Count - 1
                                    shpBinaryWriter.Write(p.M(ptsi))
                                Next
                            End If


                        ElseIf TypeOf ft Is Extent Then
                            ' An Extent becomes one closed ring of five points: (minX,minY),
                            ' (minX,maxY), (maxX,maxY), (maxX,minY), and back to the start.
                            shpBinaryWriter.Write(zeroBytes)        ' rec #
                            shpBinaryWriter.Write(zeroBytes)        ' length, words
                            shpBinaryWriter.Write(defaultShapeType) ' Shape Type

                            shpBinaryWriter.Write(ft.MinX)          ' min x
                            shpBinaryWriter.Write(ft.MinY)          ' min y
                            shpBinaryWriter.Write(ft.MaxX)          ' max x
                            shpBinaryWriter.Write(ft.MaxY)          ' max y

                            shpBinaryWriter.Write(1)          ' num parts
                            shpBinaryWriter.Write(5)          ' num points

                            shpBinaryWriter.Write(0)                ' start part

                            Dim ex As Extent = CType(ft, Extent)

                            shpBinaryWriter.Write(ex.MinX)
                            shpBinaryWriter.Write(ex.MinY)

                            shpBinaryWriter.Write(ex.MinX)
                            shpBinaryWriter.Write(ex.MaxY)

                            shpBinaryWriter.Write(ex.MaxX)
                            shpBinaryWriter.Write(ex.MaxY)

                            shpBinaryWriter.Write(ex.MaxX)
                            shpBinaryWriter.Write(ex.MinY)

                            shpBinaryWriter.Write(ex.MinX)
                            shpBinaryWriter.Write(ex.MinY)

                            ' Z and M for an Extent are seven zeros each: two for the range and
                            ' five point values.
                            If defaultShapeType = SHP.Polygon.XYZM Then
                                For ptsi As Integer = 0 To 6     ' range and 5 points
                                    shpBinaryWriter.Write(CDbl(0))
                                Next
                            End If
                            If defaultShapeType = SHP.Polygon.XYZM OrElse defaultShapeType = SHP.Polygon.XYM Then
                                For ptsi As Integer = 0 To 6     ' range and 5 points
                                    shpBinaryWriter.Write(CDbl(0))
                                Next
                            End If


                        ElseIf TypeOf ft Is MeshFV2D Then
                            ' A MeshFV2D becomes one polygon record with one part per non-virtual
                            ' cell, taken as the first NonVirtualCellCount cells. Part starts are
                            ' running sums of the cell point counts, so cells of 4 and 5 points
                            ' start at 0 and 4. The point count written must equal the sum of
                            ' those cell counts for the record to parse.
                            shpBinaryWriter.Write(zeroBytes)        ' rec #
                            shpBinaryWriter.Write(zeroBytes)        ' length, words
                            shpBinaryWriter.Write(defaultShapeType) ' Shape Type

                            shpBinaryWriter.Write(ft.MinX)          ' min x
                            shpBinaryWriter.Write(ft.MinY)          ' min y
                            shpBinaryWriter.Write(ft.MaxX)          ' max x
                            shpBinaryWriter.Write(ft.MaxY)          ' max y

                            Dim mfv As MeshFV2D = CType(ft, MeshFV2D)
                            shpBinaryWriter.Write(mfv.NonVirtualCellCount)          ' Num parts
                            shpBinaryWriter.Write(mfv.NonVirtualCellPolygonTotalPoints())   ' Num points

                            Dim cntr As Integer = 0

                            For prti As Integer = 0 To mfv.NonVirtualCellCount - 1
                                shpBinaryWriter.Write(cntr)
                                cntr += mfv.CellPolygon(prti).Count
                            Next

                            For prti As Integer = 0 To mfv.NonVirtualCellCount - 1
                                Dim cpoly = mfv.CellPolygon(prti)
                                For ptsi As Integer = 0 To cpoly.Count - 1
                                    shpBinaryWriter.Write(cpoly.X(ptsi))
                                    shpBinaryWriter.Write(cpoly.Y(ptsi))
                                Next
                            Next

                            If defaultShapeType = SHP.Polygon.XYZM Then
                                shpBinaryWriter.Write(ft.MinZ)      ' min z
                                shpBinaryWriter.Write(ft.MaxZ)      ' max z
                                For prti As Integer = 0 To mfv.NonVirtualCellCount - 1
                                    Dim cpoly = mfv.CellPolygon(prti)
                                    For ptsi As Integer = 0 To cpoly.Count - 1
                                        shpBinaryWriter.Write(cpoly.Z(ptsi))
                                    Next
                                Next
                            End If
                            If defaultShapeType = SHP.Polygon.XYZM OrElse defaultShapeType = SHP.Polygon.XYM Then
                                shpBinaryWriter.Write(ft.MinM)      ' min m
                                shpBinaryWriter.Write(ft.MaxM)      ' max m
                                For prti As Integer = 0 To mfv.NonVirtualCellCount - 1
                                    Dim cpoly = mfv.CellPolygon(prti)
                                    For ptsi As Integer = 0 To cpoly.Count - 1
                                        shpBinaryWriter.Write(cpoly.M(ptsi))
                                    Next
                                Next
                            End If


                        Else
                            Continue For
                        End If


                    Case "MultiPatch"
                        ' A Tin becomes one record with one 3-point part per triangle, part i
                        ' starting at i * 3, and every part type written as 0. LoadFeatures reads
                        ' type 0 as a strip, and a 3-point strip yields exactly its one triangle.
                        ' Points are repeated per triangle rather than shared, so n triangles
                        ' write 3n points. Z and M blocks are always written, matching the single
                        ' MultiPatch code.
                        If TypeOf (ft) Is Tin Then
                            ' Easier to just directly read from the Tin's internal data structures
                            Dim t As Tin = CType(ft, Tin)
                            Dim tri As TriangleStruct

                            shpBinaryWriter.Write(zeroBytes)        ' rec #
                            shpBinaryWriter.Write(zeroBytes)        ' length, words
                            shpBinaryWriter.Write(defaultShapeType) ' Shape Type

                            shpBinaryWriter.Write(ft.MinX)          ' min x
                            shpBinaryWriter.Write(ft.MinY)          ' min y
                            shpBinaryWriter.Write(ft.MaxX)          ' max x
                            shpBinaryWriter.Write(ft.MaxY)          ' max y

                            shpBinaryWriter.Write(t.TriangleCount())
                            shpBinaryWriter.Write(t.TriangleCount() * 3)

                            For pti As Integer = 0 To t.TriangleCount() - 1
                                Dim part As Integer = pti * 3
                                shpBinaryWriter.Write(part)
                            Next
                            For pti As Integer = 0 To t.TriangleCount() - 1
                                shpBinaryWriter.Write(zeroBytes)
                            Next

                            For pti As Integer = 0 To t.TriangleCount() - 1
                                tri = t.Triangle(pti)
                                shpBinaryWriter.Write(t.X(tri.p0))
                                shpBinaryWriter.Write(t.Y(tri.p0))

                                shpBinaryWriter.Write(t.X(tri.p1))
                                shpBinaryWriter.Write(t.Y(tri.p1))

                                shpBinaryWriter.Write(t.X(tri.p2))
                                shpBinaryWriter.Write(t.Y(tri.p2))
                            Next

                            shpBinaryWriter.Write(ft.MinZ)
                            shpBinaryWriter.Write(ft.MaxZ)
                            For pti As Integer = 0 To t.TriangleCount() - 1
                                tri = t.Triangle(pti)
                                shpBinaryWriter.Write(t.Z(tri.p0))
                                shpBinaryWriter.Write(t.Z(tri.p1))
                                shpBinaryWriter.Write(t.Z(tri.p2))
                            Next

                            shpBinaryWriter.Write(ft.MinM)
                            shpBinaryWriter.Write(ft.MaxM)
                            For pti As Integer = 0 To t.TriangleCount() - 1
                                tri = t.Triangle(pti)
                                shpBinaryWriter.Write(t.M(tri.p0))
                                shpBinaryWriter.Write(t.M(tri.p1))
                                shpBinaryWriter.Write(t.M(tri.p2))
                            Next
                        End If
                End Select

                ' Bytes written for this feature; zero means it was skipped.
                reclen = CType(shpBinaryWriter.BaseStream.Position - pos, Integer)

                If reclen <> 0 Then
                    ' The content length excludes the 8-byte record header and is counted in
                    ' 16-bit words.
                    reclen -= 8 : reclen \= 2

                    rec(fti) = True

                    ' Write the SHX Record
                    shxBinaryWriter.Write(Utility.Math.BitConverterSwapBytesGetBytes((pos \ 2)))
                    ' The .shx entry holds the record's offset and content length, both as
                    ' big-endian word counts.
                    shxBinaryWriter.Write(Utility.Math.BitConverterSwapBytesGetBytes(reclen))

                    ' Record numbers count only written records and start at 1, so they stay
                    ' consecutive even when features are skipped.
                    ndx += 1 ' next SHP record index number

                    ' Writeback the SHP Record length
                    shpBinaryWriter.BaseStream.Position = pos
                    ' Fills in the placeholder header, then seeks back to the end for the next
                    ' record.
                    shpBinaryWriter.Write(Utility.Math.BitConverterSwapBytesGetBytes(ndx))
                    shpBinaryWriter.Write(Utility.Math.BitConverterSwapBytesGetBytes(reclen))
                    shpBinaryWriter.BaseStream.Position = shpBinaryWriter.BaseStream.Length ' return to end
                End If
            Next

            ' Both writers must be closed before the files are reopened and measured with FileLen
            ' below.
            shpBinaryWriter.Close()
            shxBinaryWriter.Close()

            ' Writeback the SHP length
            Dim bytes() As Byte = BitConverter.GetBytes(CInt(FileLen(currFilename) \ 2))
            ' The .shp header is read back into shxHdr, its length at byte 24 is replaced in
            ' big-endian order, and it is written back. Example: a 228-byte file is 114 words;
            ' GetBytes gives 114,0,0,0, and the reversed copy stores 0,0,0,114.
            Using fs As New IO.FileStream(currFilename, IO.FileMode.Open)
                fs.Read(shxHdr, 0, 100)

                shxHdr(24) = bytes(3) : shxHdr(25) = bytes(2) : shxHdr(26) = bytes(1) : shxHdr(27) = bytes(0)

                fs.Position = 0
                fs.Write(shxHdr, 0, 100)
            End Using

            ' Writeback the SHX length
            bytes = BitConverter.GetBytes(CInt(FileLen(shxFilename) \ 2))
            ' The .shx gets the same 100-byte header as the .shp, apart from its own length,
            ' measured after all index entries were written.
            Using fs As New IO.FileStream(shxFilename, IO.FileMode.Open)
                shxHdr(24) = bytes(3) : shxHdr(25) = bytes(2) : shxHdr(26) = bytes(1) : shxHdr(27) = bytes(0)
                fs.Write(shxHdr, 0, 100)
            End Using

            ' Attributes are written per output file, each filtered by its own rec array.
            If Not WriteAttributes(ftLayer.FeatureTable(), dbfFilename, rec) Then allWritten = False

            ' A .prj is created only by copying the session projection file, and only when none
            ' exists. An existing .prj beside the output is left as it is.
            If IO.File.Exists(SharedData.SRSFilename) AndAlso Not IO.File.Exists(prjFilename) Then
                IO.File.Copy(SharedData.SRSFilename, prjFilename)
            End If

            ' All files get one shared timestamp; failures here are ignored.
            Try
                Dim t As DateTime = Now()

                System.IO.File.SetCreationTime(currFilename, t)
                System.IO.File.SetLastWriteTime(currFilename, t)
                System.IO.File.SetCreationTime(shxFilename, t)
                System.IO.File.SetLastWriteTime(shxFilename, t)
                System.IO.File.SetCreationTime(dbfFilename, t)
                System.IO.File.SetLastWriteTime(dbfFilename, t)

                If IO.File.Exists(prjFilename) Then
                    System.IO.File.SetCreationTime(prjFilename, t)
                    System.IO.File.SetLastWriteTime(prjFilename, t)
                End If
            Catch

            End Try
        Next
        Return allWritten
    End Function

    ''' <summary>
    ''' Writes the attribute values of the indicated DataTable to the indicated DBF file.
    ''' </summary>
    ''' <param name="dt">DataTable to write</param>
    ''' <param name="dbfFilename">DBF file in which to write</param>
    ''' <param name="featureExported">Array of boolean indicating which rows have geometry.</param>
    ''' <returns>True on success</returns>
    Private Shared Function WriteAttributes(ByVal dt As DataTable, ByVal dbfFilename As String, ByVal featureExported() As Boolean) As Boolean
        ' Writes the header in two passes: 32 zero bytes first, then the real header at position 0
        ' once the counts and lengths are known. Integer columns map to N width 11, Double and
        ' Single to F width 19 with 11 decimals, and String to C with the longest UTF-8 value as
        ' width. Read-only columns, other types and strings over 255 bytes are left out of both
        ' the descriptors and the records.
        Dim sw As IO.FileStream = Nothing
        Try
            sw = New IO.FileStream(dbfFilename, IO.FileMode.Create)

            Dim hdr(31) As Byte
            sw.Write(hdr, 0, 32)

            hdr(0) = 3
            ' Header bytes 1 to 3 hold the current date as year minus 1900, month and day. The
            ' array reaches the file only in the final header write.
            hdr(1) = CType(Now.Year - 1900, Byte)
            hdr(2) = CType(Now.Month, Byte)
            hdr(3) = CType(Now.Day, Byte)

            hdr(29) = 87
            hdr(29) = 57
            hdr(29) = 0

            Dim flds(dt.Columns.Count - 1) As dbfField
            ' numflds counts bytes, not fields. It starts at 1 for the deletion flag and adds each
            ' written field's width, ending as the record length stored at header offset 10;
            ' fields of widths 11 and 19 give 31.
            Dim numflds As Short = 1

            Dim usedNames As New HashSet(Of String)

            For cidx As Integer = 0 To dt.Columns.Count - 1
                Dim fldSpec(31) As Byte

                Dim col As DataColumn = dt.Columns(cidx)

                Dim sname As String = col.ColumnName
                ' Field names lose '.', '(', ')' and '*', then are cut to 10 characters and
                ' trimmed to fit the 11 name bytes of a descriptor.
                sname = sname.Replace(".", "")
                sname = sname.Replace("(", "")
                sname = sname.Replace(")", "")
                sname = sname.Replace("*", "")

                If sname.Length > 10 Then
                    sname = Left(sname, 10)
                End If

                sname = sname.Trim

                ' Duplicate names get a numeric suffix that keeps them within 10 characters.
                ' Repeats 1 to 9 replace the tenth character with the digit; repeats 10 to 99
                ' replace the last two. Past 99 the column is skipped, and because its WriteField
                ' stays False it is left out of the records too. For example, "ELEVATION_MAX" and
                ' "ELEVATION_MIN" both cut to "ELEVATION_", and the second becomes "ELEVATION1".
                Dim cnt As Integer = 0
                Do While usedNames.Contains(sname)
                    cnt += 1

                    If cnt <= 9 Then
                        sname = Left(sname, 9)
                        sname &= cnt.ToString()
                    ElseIf cnt <= 99 Then
                        sname = Left(sname, 8)
                        sname &= cnt.ToString()
                    Else
                        GoTo nextDtCol
                    End If
                Loop

                usedNames.Add(sname)

                Dim pos As Integer = 0

                ' The name bytes go at the start of the descriptor; the remaining bytes stay zero
                ' and pad the name.
                Utility.Math.AddBytes(pos, fldSpec, System.Text.Encoding.UTF8.GetBytes(sname))
                flds(cidx).Type = col.DataType

                If col.ReadOnly Then
                    flds(cidx).WriteField = False
                ElseIf col.DataType Is GetType(Integer) Then
                    flds(cidx).TypeID = "N"
                    ' Width 11 fits any Int32; -2147483648 is 11 characters.
                    flds(cidx).Length = 11
                    flds(cidx).NumDecimal = 0
                    flds(cidx).WriteField = True

                ElseIf col.DataType Is GetType(Double) OrElse col.DataType Is GetType(Single) Then
                    flds(cidx).TypeID = "F"
                    ' Width 19 with 11 decimals matches the "0.00000000000e+000" format used for
                    ' the values; -1.23456789012e+003 is 19 characters.
                    flds(cidx).Length = 19
                    flds(cidx).NumDecimal = 11
                    flds(cidx).WriteField = True

                ElseIf col.DataType Is GetType(String) Then
                    flds(cidx).TypeID = "C"

                    ' The C width is the largest UTF-8 byte count among non-null values, so a
                    ' column of only nulls or empty strings gets width 0. Widths above 255 cannot
                    ' fit the one-byte width field, so such columns are dropped.
                    flds(cidx).Length = 0
                    For Each rw As DataRow In dt.Rows
                        If Not DBNull.Value.Equals(rw(cidx)) Then
                            Dim s As String = CStr(rw(cidx))
                            Dim l As Integer = System.Text.Encoding.UTF8.GetByteCount(s)
                            If l > flds(cidx).Length Then flds(cidx).Length = l
                        End If
                    Next

                    flds(cidx).NumDecimal = 0
                    flds(cidx).WriteField = (flds(cidx).Length <= 255)
                Else
                    flds(cidx).WriteField = False
                End If

                If flds(cidx).WriteField Then
                    ' Descriptor bytes 11, 16 and 17 hold the type letter, width and decimals, the
                    ' same positions LoadAttributeColumns reads.
                    fldSpec(11) = Text.Encoding.UTF8.GetBytes(flds(cidx).TypeID)(0)
                    fldSpec(16) = CType(flds(cidx).Length, Byte)
                    fldSpec(17) = CType(flds(cidx).NumDecimal, Byte)

                    numflds = CShort(numflds + flds(cidx).Length)
                    sw.Write(fldSpec, 0, 32)
                End If

nextDtCol:
            Next

            ' A terminator byte ends the descriptor list; this is the extra byte
            ' LoadAttributeColumns subtracts when counting fields. The position after it, where
            ' records begin, becomes the header length.
            sw.WriteByte(CType(13, Byte))

            Dim firstRecord As Short = CType(sw.Position, Short)
            Dim numRec As Integer = 0

            ' write the attribute records
            For rno As Integer = 0 To dt.Rows.Count - 1
                ' Only rows whose feature produced a .shp record are written, keeping .dbf order
                ' equal to .shp order. Each row starts with a space as its deletion flag.
                If featureExported(rno) Then
                    sw.WriteByte(CType(32, Byte))

                    Dim rw As DataRow = dt.Rows(rno)
                    For cno As Integer = 0 To dt.Columns.Count - 1
                        If flds(cno).WriteField = False Then Continue For

                        Dim sval As String
                        ' Nulls become all-space fields. Numbers use the fixed exponent format or
                        ' plain integer text, and everything else goes through CStr.
                        If TypeOf rw(cno) Is DBNull Then
                            sval = ""
                        ElseIf TypeOf rw(cno) Is Double OrElse TypeOf rw(cno) Is Single Then
                            sval = Format(rw(cno), "0.00000000000e+000")
                        ElseIf TypeOf rw(cno) Is Int32 Then
                            sval = rw(cno).ToString()
                        Else
                            sval = CStr(rw(cno))
                        End If

                        Dim bf() As Byte = System.Text.Encoding.UTF8.GetBytes(sval)
                        sw.Write(bf, 0, bf.Count)

                        ' Values are left-aligned and padded with spaces to the field width.
                        For j As Integer = bf.Length + 1 To flds(cno).Length
                            sw.WriteByte(CType(32, Byte))
                        Next
                    Next

                    numRec += 1
                End If
            Next

            ' 1A marks end-of-file
            sw.WriteByte(CType(26, Byte))

            ' Writeback the Header
            Dim hdrPos As Integer = 4 : Utility.Math.AddBytes(hdrPos, hdr, System.BitConverter.GetBytes((numRec)))
            ' Record count at offset 4, header length at 8 and record length at 10, all
            ' little-endian; these are the values LoadAttributeColumns reads back.
            hdrPos = 8 : Utility.Math.AddBytes(hdrPos, hdr, System.BitConverter.GetBytes((firstRecord)))

            hdrPos = 10 : Utility.Math.AddBytes(hdrPos, hdr, System.BitConverter.GetBytes((numflds)))

            sw.Position = 0

            sw.Write(hdr, 0, 32)

            sw.Close()

            Return True
        Catch
            ' On any failure the stream is closed, a message box is shown and False is returned.
            ' The partly written file stays on disk.
            If sw IsNot Nothing Then sw.Close()
            MsgBox("An error writing shapefile attributes file: " + dbfFilename,
                   MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Copies a projection file beside shpFilename, replacing any existing one. Returns False only
    ''' when the source is missing; other I/O failures throw.
    ''' </summary>
    Public Shared Function CopyPRJ(ByVal prjFilename As String, ByVal shpFilename As String) As Boolean
        If Not File.Exists(prjFilename) Then Return False

        Dim newPRJFilename As String = IO.Path.ChangeExtension(shpFilename, ".prj")
        If File.Exists(newPRJFilename) Then File.Delete(newPRJFilename)
        File.Copy(prjFilename, newPRJFilename)
        Return True
    End Function

#End Region

#Region "Validation and Misc"

    ''' <summary>
    ''' Checks the extension case-insensitively, then checks that the .shp, .dbf and .shx exist,
    ''' reporting the first failure in errmsg. A .prj is not required.
    ''' </summary>
    Public Shared Function IsValid(ByVal shpfilename As String, ByRef errmsg As String) As Boolean

        If IO.Path.GetExtension(shpfilename).ToLower <> ".shp" Then
            errmsg = "Filename extension is not 'shp'."
            Return False
        ElseIf Not IO.File.Exists(shpfilename) Then
            errmsg = "'shp' File does not exist."
            Return False
        ElseIf Not IO.File.Exists(MakeDbfFilename(shpfilename)) Then
            errmsg = "'dbf' File does not exist."
            Return False
        ElseIf Not IO.File.Exists(MakeShxFilename(shpfilename)) Then
            errmsg = "'shx' File does not exist."
            Return False
        Else : errmsg = ""
            Return True
        End If

    End Function
#End Region

#Region "Inner-class"
    ''' <summary>
    ''' Records basic data specifications imposed on the input parameters for shapefiles.
    ''' </summary>
    Private Structure dbfField
        ''' <summary>
        ''' Column name. When reading it may carry appended type letters after a clash.
        ''' WriteAttributes leaves it unset, because the truncated name goes straight into the
        ''' descriptor.
        ''' </summary>
        Public Name As String
        ''' <summary>
        ''' One-letter dBASE type code, read from or written to descriptor byte 11.
        ''' </summary>
        Public TypeID As String
        ''' <summary>
        ''' .NET type of the column: chosen from TypeID when reading, or the column's own type when
        ''' writing.
        ''' </summary>
        Public Type As Type
        ''' <summary>
        ''' Field width in bytes; ReadAttributes sums these to get the record length.
        ''' </summary>
        Public Length As Integer
        Public NumDecimal As Integer
        ''' <summary>
        ''' Used only when writing; False means the column is left out of the .dbf.
        ''' </summary>
        Public WriteField As Boolean
    End Structure
#End Region

End Class
