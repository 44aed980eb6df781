' Persists feature layers to HDF5 and loads them back, using H5Reader and H5Writer from H5Assist
' together with their buffered row readers and writers. Attribute columns go one dataset per call:
' strings on their own, and numbers several columns at a time in one typed matrix. Geometry uses
' sibling datasets named by suffix. An Info dataset holds one row per feature with start indexes
' and counts into shared Points, Parts, Triangles or Values datasets, which writers fill in
' feature order and readers consume strictly in that same order. Each Begin...Bhr opens a set and
' returns False when a required member is missing, and each Begin...Bhw creates one; callers
' dispose every buffered object after their loop. Simple shapes and raster grids are stored as
' plain Double arrays or attributes instead.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports H5Assist

''' <summary>
''' Every member is Shared and the class holds no fields, so calls share nothing but the reader,
''' writer and layer handed to them.
''' </summary>
Public Class HDF5Storage

#Region " String Columns "

    ''' <summary>
    ''' Reads into the layer's feature table; the DataTable overload below holds the rules.
    ''' </summary>
    Public Overloads Shared Sub ReadStringColumn(ftl As FeatureLayer, hr As H5Reader, datasetName As String, colName As String, Optional ss As SingleString = Nothing)
        ReadStringColumn(ftl.FeatureTable(), hr, datasetName, colName, ss)
    End Sub

    ''' <summary>
    ''' Fills an existing String column from a one-dimensional string dataset, row for row. A
    ''' missing dataset leaves the table untouched. Any exception is caught at the end of the
    ''' method, including the two thrown here for a missing or non-String column, so none reaches
    ''' the caller. Rows written before the failure keep their new values.
    ''' </summary>
    Public Overloads Shared Sub ReadStringColumn(dt As DataTable, hr As H5Reader, datasetName As String, colName As String, Optional ss As SingleString = Nothing)
        Try
            If hr.ExistsAsDataset(datasetName) = False Then
                Return
            End If


            Dim iCol As Integer = dt.Columns.IndexOf(colName)

            If iCol < 0 Then
                Throw New Exception("Error reading feature columns from file: " & hr.Filename & " column: '" & colName & "' not found.")
            End If

            If dt.Columns(iCol).DataType IsNot GetType(String) Then
                Throw New Exception("Error reading feature columns from file: " & hr.Filename & " column: '" & colName & "' is not a string type.")
            End If

            ' Without a caller-supplied SingleString, a fresh one serves this call only. Passing
            ' one in lets several columns or calls go through the same instance.
            If ss Is Nothing Then
                ss = New SingleString
            End If

            Using bhr = New HDFBufferedStringReader(hr, datasetName)
                Dim strTmp As String = ""
                ' Only the shorter of the file row count and the table row count is copied. A
                ' 10-row dataset read into a 7-row table fills rows 0 to 6 and leaves the last
                ' three strings unread. Table rows beyond the file length keep their values.
                For iRow As Integer = 0 To Math.Min(bhr.Rows, dt.Rows.Count) - 1
                    bhr.ReadRow(strTmp)
                    dt.Write(iRow, iCol, ss.GetFirstInstance(strTmp))
                Next
            End Using
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Writes from the layer's feature table; the DataTable overload below holds the rules.
    ''' </summary>
    Public Overloads Shared Sub WriteStringColumn(ftl As FeatureLayer, hw As H5Writer, datasetName As String, colName As String)
        WriteStringColumn(ftl.FeatureTable(), hw, datasetName, colName)
    End Sub

    ''' <summary>
    ''' Writes one String column as a fixed-width string dataset. The width is the column's
    ''' MaxLength, or the longest value when MaxLength is unlimited. An empty table deletes the
    ''' dataset instead of writing zero rows, so no stale values from an earlier save survive.
    ''' </summary>
    Public Overloads Shared Sub WriteStringColumn(dt As DataTable, hw As H5Writer, datasetName As String, colName As String)
        If dt.Rows.Count <= 0 Then
            hw.Delete(datasetName)
            Return
        End If

        Dim iCol As Integer = dt.Columns.IndexOf(colName)

        If iCol < 0 Then
            Throw New Exception("Error writing feature columns from file: " & hw.Filename & " - Column: '" & colName & "' not found.")
        End If

        Dim maxLen As Integer = dt.Columns(iCol).MaxLength

        If maxLen = -1 Then 'i.e. the String type is unlimited string length

            'Find max size of string with unlimited length.
            For iRow As Integer = 0 To dt.Rows.Count - 1
                ' A Nothing result is skipped. Because maxLen starts at -1, the values "ab",
                ' "abcd" and Nothing give 4, and a column holding only Nothing stays at -1.
                Dim strTmp As String = Utility.Form.DataRowItemToString(dt.Rows(iRow), iCol)
                If strTmp IsNot Nothing Then
                    maxLen = Math.Max(maxLen, strTmp.Length)
                End If
            Next

        End If

        ' A width of 0 or less means there is nothing to store, so any old dataset is removed
        ' instead. A fixed MaxLength above 0 always writes, even when every value is empty.
        If maxLen > 0 Then
            Using bhw = New HDFBufferedStringWriter(hw, datasetName, dt.Rows.Count, maxLen, "Feature", colName)
                'Write name to file.
                For iRow As Integer = 0 To dt.Rows.Count - 1
                    bhw.AddRow(Utility.Form.DataRowItemToString(dt.Rows(iRow), iCol))
                Next
            End Using
        Else
            If hw.ExistsAsDataset(datasetName) Then
                hw.Delete(datasetName)
            End If
        End If

    End Sub

#End Region

#Region " Non-String columns "

    ''' <summary>
    ''' Reads into the layer's feature table; the DataTable overload below holds the rules.
    ''' </summary>
    Public Overloads Shared Sub ReadColumns(ftl As FeatureLayer, hr As H5Reader, datasetName As String, ParamArray colNames As String())
        ReadColumns(ftl.FeatureTable(), hr, datasetName, colNames)
    End Sub

    ''' <summary>
    ''' Loads several numeric columns from one 2-D dataset, taking dataset columns in colNames
    ''' order. All named columns must share one DataType (Integer, Single or Double), and that type
    ''' picks the element type read from the file. A missing dataset returns quietly; a missing
    ''' column or mixed types throws.
    ''' </summary>
    Public Overloads Shared Sub ReadColumns(dt As DataTable, hr As H5Reader, datasetName As String, ParamArray colNames As String())
        If Not hr.ExistsAsDataset(datasetName) Then
            Return
        End If

        Dim nCols As Integer = colNames.Count
        Dim iColumns(nCols - 1) As Integer
        For i = 0 To colNames.Count - 1
            iColumns(i) = dt.Columns.IndexOf(colNames(i))
            If iColumns(i) < 0 Then
                Throw New Exception("Error reading feature columns from file: " & hr.Filename & " - Column: '" & colNames(i) & "' not found.")
            End If
        Next

        Dim iTypes(nCols - 1) As Type
        iTypes(0) = dt.Columns(iColumns(0)).DataType
        For i = 1 To colNames.Count - 1
            iTypes(i) = dt.Columns(iColumns(i)).DataType
            'Verify all col types are the same for readability.
            If iTypes(i) IsNot iTypes(i - 1) Then
                Throw New Exception("Error reading feature columns from file: " & hr.Filename & " - Column types not consistent.")
            End If
        Next


        If iTypes(0) Is GetType(Integer) Then
            Using bhr = New HDFBufferedReader(Of Integer)(hr, datasetName)
                ' The file's row count must equal the table's. A file saved from a layer with a
                ' different feature count is skipped entirely, or raises an error when
                ' SharedData.DebugMode is set.
                If bhr.Rows <> dt.Rows.Count Then
                    If SharedData.DebugMode Then
                        Throw New Exception("Bad file - row count mismatch.")
                    Else
                        Return
                    End If
                End If
                Dim val(nCols - 1) As Integer 'Define just one time.
                For iRow As Integer = 0 To bhr.Rows - 1
                    ' ReadRow fills val in place. The same buffer serves every row, and each value
                    ' is copied into the table before the next row overwrites it.
                    bhr.ReadRow(val)
                    For i = 0 To nCols - 1
                        ' Every Integer is stored as read, including the Integer.MinValue that
                        ' WriteColumns writes for a missing value.
                        dt.Rows(iRow).Item(iColumns(i)) = val(i)
                    Next
                Next
            End Using
        ElseIf iTypes(0) Is GetType(Single) Then
            Using bhr = New HDFBufferedReader(Of Single)(hr, datasetName)
                If bhr.Rows <> dt.Rows.Count Then
                    If SharedData.DebugMode Then
                        Throw New Exception("Bad file - row count mismatch.")
                    Else
                        Return
                    End If
                End If
                Dim val(nCols - 1) As Single 'Define just one time.
                For iRow As Integer = 0 To bhr.Rows - 1
                    bhr.ReadRow(val)
                    For i = 0 To nCols - 1
                        ' NaN, and any value at or above Single.MaxValue, counts as no value, so
                        ' the cell keeps whatever it held. A NaN that WriteColumns wrote for a
                        ' missing cell therefore comes back as the cell's prior content, not as
                        ' NaN.
                        If Not Single.IsNaN(val(i)) AndAlso val(i) < Single.MaxValue Then
                            dt.Rows(iRow).Item(iColumns(i)) = val(i)
                        End If
                    Next
                Next
            End Using
        ElseIf iTypes(0) Is GetType(Double) Then
            Using bhr = New HDFBufferedReader(Of Double)(hr, datasetName)
                If bhr.Rows <> dt.Rows.Count Then
                    If SharedData.DebugMode Then
                        Throw New Exception("Bad file - row count mismatch.")
                    Else
                        Return
                    End If
                End If
                Dim val(nCols - 1) As Double 'Define just one time.
                For iRow As Integer = 0 To bhr.Rows - 1
                    bhr.ReadRow(val)
                    For i = 0 To nCols - 1
                        ' Unlike the Single branch, Double NaN placeholders are stored back into
                        ' the table as NaN.
                        dt.Rows(iRow).Item(iColumns(i)) = val(i)
                    Next
                Next
            End Using
        Else
            Throw New Exception() 'We don't know how to read this data type.
        End If

    End Sub

    ''' <summary>
    ''' Writes from the layer's feature table; the DataTable overload below holds the rules.
    ''' </summary>
    Public Overloads Shared Sub WriteColumns(ftl As FeatureLayer, hw As H5Writer, datasetName As String, ParamArray colNames As String())
        WriteColumns(ftl.FeatureTable(), hw, datasetName, colNames)
    End Sub

    ''' <summary>
    ''' Writes several same-typed numeric columns as one dataset of dt.Rows.Count rows by
    ''' colNames.Length columns, passing colNames to the writer as column labels. Missing cells get
    ''' a placeholder: Integer.MinValue for Integer, NaN for Single and Double. String columns are
    ''' refused with a pointer to WriteStringColumn.
    ''' </summary>
    Public Overloads Shared Sub WriteColumns(dt As DataTable, hw As H5Writer, datasetName As String, ParamArray colNames As String())
        ' An empty table removes the dataset so a stale one from an earlier save doesn't remain.
        If dt.Rows.Count <= 0 Then
            hw.Delete(datasetName)
            Return
        End If

        Dim nCols As Integer = colNames.Count
        Dim iColumns(nCols - 1) As Integer
        For i = 0 To nCols - 1
            iColumns(i) = dt.Columns.IndexOf(colNames(i))
            If iColumns(i) < 0 Then
                Throw New Exception("Error reading feature columns from file: " & hw.Filename & " - Column: '" & colNames(i) & "' not found.")
            End If
        Next

        Dim iTypes(nCols - 1) As Type
        iTypes(0) = dt.Columns(iColumns(0)).DataType
        For i = 1 To nCols - 1
            iTypes(i) = dt.Columns(iColumns(i)).DataType
            'Verify all col types are the same for readability.
            If iTypes(i) IsNot iTypes(i - 1) Then
                Throw New Exception("Error reading feature columns from file: " & hw.Filename & " - Column types not consistent.")
            End If
        Next

        If iTypes(0) Is GetType(Integer) Then
            ' The row count is known before writing, so the writer is sized to exactly
            ' dt.Rows.Count rows, and every table row adds exactly one row.
            Using bhw = New HDFBufferedWriter(Of Integer)(hw, datasetName, dt.Rows.Count, nCols, "Feature", colNames)
                Dim val(nCols - 1) As Integer 'Define just one time.
                For iRow As Integer = 0 To dt.Rows.Count - 1
                    For i = 0 To nCols - 1
                        ' Integer.MinValue is the fallback handed to the conversion for a cell
                        ' that yields no Integer. ReadColumns does not filter it back out.
                        val(i) = Utility.Form.DataRowItemToInteger(dt.Rows(iRow), iColumns(i), Integer.MinValue)
                    Next
                    bhw.AddRow(val)
                Next
            End Using
        ElseIf iTypes(0) Is GetType(Single) Then
            Using bhw = New HDFBufferedWriter(Of Single)(hw, datasetName, dt.Rows.Count, nCols, "Feature", colNames)
                Dim val(nCols - 1) As Single 'Define just one time.
                For iRow As Integer = 0 To dt.Rows.Count - 1
                    For i = 0 To nCols - 1
                        val(i) = Utility.Form.DataRowItemToSingle(dt.Rows(iRow), iColumns(i), Single.NaN) 'For now we'll persist NaN. When the value is used in a computation, we'll have to use Utility.Number.IsNumeric
                    Next
                    bhw.AddRow(val)
                Next
            End Using
        ElseIf iTypes(0) Is GetType(Double) Then
            Using bhw = New HDFBufferedWriter(Of Double)(hw, datasetName, dt.Rows.Count, nCols, "Feature", colNames)
                Dim val(nCols - 1) As Double 'Define just one time.
                For iRow As Integer = 0 To dt.Rows.Count - 1
                    For i = 0 To nCols - 1
                        val(i) = Utility.Form.DataRowItemToDouble(dt.Rows(iRow), iColumns(i), Double.NaN) 'For now we'll persist NaN. When the value is used in a computation, we'll have to use Utility.Number.IsNumeric
                    Next
                    bhw.AddRow(val)
                Next
            End Using
        ElseIf iTypes(0) Is GetType(String) Then
            'This is not a numeric data type.
            Throw New ArgumentException("Cannot call WriteColumnsShared with a string argument. Use function WriteStringColumn")
        Else
            Throw New NotImplementedException() 'We don't need to write another data type here.
        End If

    End Sub

#End Region

#Region " Raster grid "
    ''' <summary>
    ''' Stores the grid of a raster as a Double attribute: upper-left X and Y, cell size, rows, cols.
    ''' </summary>
    Public Shared Sub SaveAttribute(hw As H5Writer, objectName As String, raster As RasterM, attributeName As String)
        ' Rows and Cols are widened to Double so all five values fit one Double attribute.
        ' TryReadRaster depends on this exact order.
        hw.WriteAttribute(Of Double)(objectName, attributeName, New Double() {raster.MinX, raster.MaxY, raster.CellSize, raster.Rows, raster.Cols})
    End Sub

    ''' <summary>
    ''' Reads a grid written by SaveAttribute; False when the attribute is missing or too short.
    ''' </summary>
    Public Shared Function TryReadRaster(hr As H5Reader, objectName As String, ByRef raster As RasterM, attributeName As String) As Boolean
        Dim vals As Double() = Nothing
        ' Fewer than five values is treated the same as a missing attribute. Values beyond the
        ' fifth are ignored.
        If Not hr.TryReadAttribute(Of Double)(objectName, attributeName, vals) OrElse vals Is Nothing OrElse vals.Length < 5 Then Return False
        ' Index 2 is the cell size; indexes 3 and 4 are rows and cols. For example, {500000,
        ' 4200000, 10, 120, 80} gives a 120-row, 80-column grid of 10-unit cells anchored at
        ' (500000, 4200000). CInt rounds any fractional count to an integer.
        raster = New RasterM(New PointM(vals(0), vals(1)), CInt(vals(3)), CInt(vals(4)), vals(2))
        Return True
    End Function
#End Region

#Region " Geometry "

#Region " Points/Multipoints "

    ''' <summary>
    ''' Opens the "&lt;name&gt; Info" and "&lt;name&gt; Points" pair for multipoint features. If
    ''' either is missing it returns False and leaves the ByRef readers untouched. On success, the
    ''' Z/M layout is taken from the Points dataset.
    ''' </summary>
    Public Shared Function BeginPointsBhr(hr As H5Reader, datasetname As String, ByRef hasZ As Boolean, ByRef hasM As Boolean,
                                          ByRef infoBhr As HDFBufferedReader(Of Integer), ByRef pointsBhr As HDFBufferedReader(Of Double)) As Boolean

        Dim infoDatasetName As String = datasetname & " Info"
        Dim pointsDatasetName As String = datasetname & " Points"

        If hr.ExistsAsDataset(infoDatasetName) AndAlso hr.ExistsAsDataset(pointsDatasetName) Then
            infoBhr = New HDFBufferedReader(Of Integer)(hr, infoDatasetName)
            pointsBhr = New HDFBufferedReader(Of Double)(hr, pointsDatasetName)
            PointBhrZM(pointsBhr, hasZ, hasM)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Opens Info, an optional Parts and Points for polylines or polygons. isPolygon comes from the
    ''' Info dataset's "Feature Type" attribute, compared case-insensitively with "polygon". So
    ''' "Polygon" and "POLYGON" count as polygons, while "Polyline" does not.
    ''' </summary>
    Public Shared Function BeginPolyBhr(hr As H5Reader, datasetname As String, ByRef hasZ As Boolean, ByRef hasM As Boolean, ByRef isPolygon As Boolean,
                                         ByRef infoBhr As HDFBufferedReader(Of Integer), ByRef partBhr As HDFBufferedReader(Of Integer), ByRef pointsBhr As HDFBufferedReader(Of Double)) As Boolean

        Dim infoDatasetName As String = datasetname & " Info"
        Dim partsDatasetName As String = datasetname & " Parts"
        Dim pointsDatasetName As String = datasetname & " Points"

        If hr.ExistsAsDataset(infoDatasetName) AndAlso hr.ExistsAsDataset(pointsDatasetName) Then
            infoBhr = New HDFBufferedReader(Of Integer)(hr, infoDatasetName)
            ' The Parts dataset is optional. When it is absent, partBhr is left as the caller
            ' passed it.
            If hr.ExistsAsDataset(partsDatasetName) Then
                partBhr = New HDFBufferedReader(Of Integer)(hr, partsDatasetName)
            End If
            pointsBhr = New HDFBufferedReader(Of Double)(hr, pointsDatasetName)
            PointBhrZM(pointsBhr, hasZ, hasM)

            Dim ss As String = ""
            hr.ReadAttributeScalar(Of String)(infoDatasetName, "Feature Type", ss)
            isPolygon = (ss.ToLowerInvariant() = "polygon")

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' A TIN set needs all three datasets; if any one is missing the result is False.
    ''' </summary>
    Public Shared Function BeginTINBhr(hr As H5Reader, datasetname As String, ByRef hasZ As Boolean, ByRef hasM As Boolean,
                                          ByRef infoBhr As HDFBufferedReader(Of Integer), ByRef triBhr As HDFBufferedReader(Of Integer), ByRef pointsBhr As HDFBufferedReader(Of Double)) As Boolean


        Dim infoDatasetName As String = datasetname & " Info"
        Dim triDatasetName As String = datasetname & " Triangles"
        Dim pointsDatasetName As String = datasetname & " Points"

        If hr.ExistsAsDataset(infoDatasetName) AndAlso hr.ExistsAsDataset(triDatasetName) AndAlso hr.ExistsAsDataset(pointsDatasetName) Then
            infoBhr = New HDFBufferedReader(Of Integer)(hr, infoDatasetName)
            triBhr = New HDFBufferedReader(Of Integer)(hr, triDatasetName)
            pointsBhr = New HDFBufferedReader(Of Double)(hr, pointsDatasetName)
            PointBhrZM(pointsBhr, hasZ, hasM)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Profile and block sets share this layout: Info rows of (start, count) pointing into a Single
    ''' Values dataset.
    ''' </summary>
    Public Shared Function BeginProfilesBhr(hr As H5Reader, datasetPrefix As String, ByRef infoBhr As HDFBufferedReader(Of Integer), ByRef valuesBhr As HDFBufferedReader(Of Single)) As Boolean

        Dim infoDatasetName As String = datasetPrefix & " Info"
        Dim valuesDatasetName As String = datasetPrefix & " Values"


        If hr.ExistsAsDataset(infoDatasetName) AndAlso hr.ExistsAsDataset(valuesDatasetName) Then
            infoBhr = New HDFBufferedReader(Of Integer)(hr, infoDatasetName)
            valuesBhr = New HDFBufferedReader(Of Single)(hr, valuesDatasetName)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Single points need no Info dataset: the dataset holds one row per point. The "Point" Feature
    ''' Type attribute goes on that dataset itself, not on an Info companion.
    ''' </summary>
    Public Shared Sub BeginPointBhw(hw As H5Writer, datasetname As String, rows As Integer, hasZ As Boolean, hasM As Boolean,
                               ByRef pointsBhw As HDFBufferedWriter(Of Double))

        pointsBhw = New HDFBufferedWriter(Of Double)(hw, datasetname, rows, PointColumnCount(hasZ, hasM), "Points", PointColumnNames(hasZ, hasM))
        hw.WriteAttribute(Of String)(datasetname, "Feature Type", "Point")

    End Sub

    ''' <summary>
    ''' Info is sized to one row per feature. Points is given 0 as its row count because the total
    ''' is known only after every feature has been written.
    ''' </summary>
    Public Shared Sub BeginPointsBhw(hw As H5Writer, datasetname As String, rows As Integer, hasZ As Boolean, hasM As Boolean,
                               ByRef infoBhw As HDFBufferedWriter(Of Integer), ByRef pointsBhw As HDFBufferedWriter(Of Double))
        infoBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Info", rows, 2, "Feature", {"Point Starting Index", "Point Count"})
        pointsBhw = New HDFBufferedWriter(Of Double)(hw, datasetname & " Points", 0, PointColumnCount(hasZ, hasM), "Points", PointColumnNames(hasZ, hasM))
        hw.WriteAttribute(Of String)(datasetname & " Info", "Feature Type", "Points")
    End Sub

    ''' <summary>
    ''' Each member is deleted only when present, so this can be called on a file that never held
    ''' the set.
    ''' </summary>
    Public Shared Sub DeletePointsDataset(hw As H5Writer, datasetName As String)
        If hw.ExistsAsDataset(datasetName & " Info") Then
            hw.Delete(datasetName & " Info")
        End If
        If hw.ExistsAsDataset(datasetName & " Points") Then
            hw.Delete(datasetName & " Points")
        End If
    End Sub

    ''' <summary>
    ''' Info rows are (point start, point count, part start, part count). Parts rows are (part start
    ''' index, part point count). isPolygon only chooses the Feature Type text that BeginPolyBhr
    ''' reads back.
    ''' </summary>
    Public Shared Sub BeginPolyBhw(hw As H5Writer, datasetname As String, rows As Integer, hasZ As Boolean, hasM As Boolean, isPolygon As Boolean,
                               ByRef infoBhw As HDFBufferedWriter(Of Integer), ByRef partBhw As HDFBufferedWriter(Of Integer), ByRef pointsBhw As HDFBufferedWriter(Of Double))

        infoBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Info", rows, 4, "Feature",
                              {"Point Starting Index", "Point Count", "Part Starting Index", "Part Count"})
        partBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Parts", 0, 2, "Part", {"Point Starting Index", "Point Count"})
        pointsBhw = New HDFBufferedWriter(Of Double)(hw, datasetname & " Points", 0, PointColumnCount(hasZ, hasM), "Points", PointColumnNames(hasZ, hasM))
        If isPolygon Then
            hw.WriteAttribute(Of String)(datasetname & " Info", "Feature Type", "Polygon")
        Else
            hw.WriteAttribute(Of String)(datasetname & " Info", "Feature Type", "Polyline")
        End If
    End Sub

    ''' <summary>
    ''' Each of the three members is deleted only when present.
    ''' </summary>
    Public Shared Sub DeletePolyDataset(hw As H5Writer, datasetName As String)
        If hw.ExistsAsDataset(datasetName & " Info") Then
            hw.Delete(datasetName & " Info")
        End If
        If hw.ExistsAsDataset(datasetName & " Parts") Then
            hw.Delete(datasetName & " Parts")
        End If
        If hw.ExistsAsDataset(datasetName & " Points") Then
            hw.Delete(datasetName & " Points")
        End If
    End Sub

    ''' <summary>
    ''' Info rows are (point start, point count, triangle start, triangle count). Each Triangles row
    ''' holds three Integer point indices.
    ''' </summary>
    Public Shared Sub BeginTINBhw(hw As H5Writer, datasetname As String, rows As Integer, hasZ As Boolean, hasM As Boolean,
                               ByRef infoBhw As HDFBufferedWriter(Of Integer), ByRef triBhw As HDFBufferedWriter(Of Integer), ByRef pointsBhw As HDFBufferedWriter(Of Double))

        infoBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Info", rows, 4, "Feature",
                              {"Point Starting Index", "Point Count", "Triangle Starting Index", "Triangle Count"})
        triBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Triangles", 0, 3, "Row", {"Index0", "Index1", "Index2"})
        pointsBhw = New HDFBufferedWriter(Of Double)(hw, datasetname & " Points", 0, PointColumnCount(hasZ, hasM), "Points", PointColumnNames(hasZ, hasM))
        hw.WriteAttribute(Of String)(datasetname & " Info", "Feature Type", "TIN")
    End Sub

    Public Shared Sub DeleteTINDataset(hw As H5Writer, datasetName As String)
        If hw.ExistsAsDataset(datasetName & " Info") Then
            hw.Delete(datasetName & " Info")
        End If
        If hw.ExistsAsDataset(datasetName & " Triangles") Then
            hw.Delete(datasetName & " Triangles")
        End If
        If hw.ExistsAsDataset(datasetName & " Points") Then
            hw.Delete(datasetName & " Points")
        End If
    End Sub

    ''' <summary>
    ''' xName and yName only label the two Values columns. The readers here ignore the labels and
    ''' take the columns by position.
    ''' </summary>
    Public Shared Sub BeginProfile(hw As H5Writer, datasetname As String, rows As Integer,
                               ByRef infoBhw As HDFBufferedWriter(Of Integer), ByRef valuesBhw As HDFBufferedWriter(Of Single),
                               Optional xName As String = "X", Optional yName As String = "Y")

        infoBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Info", rows, 2, "Feature", {"Starting Index", "Count"})
        valuesBhw = New HDFBufferedWriter(Of Single)(hw, datasetname & " Values", 0, 2, "Values", {xName, yName})

    End Sub

    ''' <summary>
    ''' Removes the Info and Values pair that BeginProfile and BeginBlock create.
    ''' </summary>
    Public Shared Sub DeleteMultipointDataset(hw As H5Writer, datasetName As String)
        If hw.ExistsAsDataset(datasetName & " Info") Then
            hw.Delete(datasetName & " Info")
        End If
        If hw.ExistsAsDataset(datasetName & " Values") Then
            hw.Delete(datasetName & " Values")
        End If
    End Sub

    ''' <summary>
    ''' Uses the same Info layout as BeginProfile, with three Single Values columns per row: Left,
    ''' Right and Elevation.
    ''' </summary>
    Public Shared Sub BeginBlock(hw As H5Writer, datasetname As String, rows As Integer,
                               ByRef infoBhw As HDFBufferedWriter(Of Integer), ByRef valuesBhw As HDFBufferedWriter(Of Single))

        infoBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Info", rows, 2, "Feature", {"Starting Index", "Count"})
        valuesBhw = New HDFBufferedWriter(Of Single)(hw, datasetname & " Values", 0, 3, "Values", {"Left", "Right", "Elevation"})

    End Sub

#Region " Point Helper Functions "

    ''' <summary>
    ''' Decides the point layout from the column count: 4 means X, Y, Z, M, and 2 or any other count
    ''' means X, Y only. With 3 columns, the third name in the "Column" attribute decides: "Z" gives
    ''' X, Y, Z, and anything else gives X, Y, M.
    ''' </summary>
    Private Shared Sub PointBhrZM(pointsBhr As HDFBufferedReader(Of Double), ByRef hasZ As Boolean, ByRef hasM As Boolean)
        If pointsBhr.Cols = 4 Then
            hasZ = True
            hasM = True
        ElseIf pointsBhr.Cols = 3 Then
            Dim columns() As String = Nothing
            pointsBhr.hr.ReadAttribute(pointsBhr.DatasetName, "Column", columns)
            If columns(2) = "Z" Then
                hasZ = True
                hasM = False
            Else
                hasZ = False
                hasM = True
            End If
        Else
            hasZ = False
            hasM = False
        End If
    End Sub

    ''' <summary>
    ''' Reads one row in the layout PointBhrZM found and sets any dimension the file lacks to NaN. A
    ''' reused PointM therefore never keeps Z or M from the previous row.
    ''' </summary>
    Private Shared Sub PointFromBhr(hasZ As Boolean, hasM As Boolean, pointsBhr As HDFBufferedReader(Of Double), ByRef PointM As PointM)

        If hasZ And hasM Then
            pointsBhr.ReadRow(PointM.X, PointM.Y, PointM.Z, PointM.M)
        ElseIf hasZ Then
            pointsBhr.ReadRow(PointM.X, PointM.Y, PointM.Z)
            PointM.M = Double.NaN
        ElseIf hasM Then
            pointsBhr.ReadRow(PointM.X, PointM.Y, PointM.M)
            PointM.Z = Double.NaN
        Else
            pointsBhr.ReadRow(PointM.X, PointM.Y)
            PointM.Z = Double.NaN
            PointM.M = Double.NaN
        End If

    End Sub

    ''' <summary>
    ''' Clamps a count read from the file to the range 0 to available before it is used as a list
    ''' capacity, so a corrupt or negative count can't request a huge or negative Capacity. For
    ''' example, count 500 with 120 rows available gives 120, and count -3 gives 0. The read loops
    ''' themselves still run for the unclamped count.
    ''' </summary>
    Private Shared Function BoundedCount(count As Integer, available As Long) As Integer
        Return CInt(Math.Max(0L, Math.Min(CLng(count), available)))
    End Function

    ''' <summary>
    ''' Returns 2 plus one for each of Z and M. It must agree with PointColumnNames and
    ''' WritePointHelper for the same flags, or rows would not fit the dataset width.
    ''' </summary>
    Private Shared Function PointColumnCount(hasZ As Boolean, hasM As Boolean) As Integer
        Dim cols As Integer = 2
        If hasZ Then
            cols += 1
        End If
        If hasM Then
            cols += 1
        End If
        Return cols
    End Function

    Private Shared Function PointColumnNames(hasZ As Boolean, hasM As Boolean) As String()
        If hasZ And hasM Then
            Return {"X", "Y", "Z", "M"}
        ElseIf hasZ Then
            Return {"X", "Y", "Z"}
        ElseIf hasM Then
            Return {"X", "Y", "M"}
        Else
            Return {"X", "Y"}
        End If
    End Function

    ''' <summary>
    ''' Writes exactly the columns PointColumnNames declares for the extent's flags, dropping any Z
    ''' or M the extent lacks. This keeps every point row in the dataset the same width.
    ''' </summary>
    Private Shared Sub WritePointHelper(extent As Extent, pointsBhw As HDFBufferedWriter(Of Double), PointM As PointM)
        If extent.HasZ And extent.HasM Then
            pointsBhw.AddRow(PointM.X, PointM.Y, PointM.Z, PointM.M)
        ElseIf extent.HasZ Then
            pointsBhw.AddRow(PointM.X, PointM.Y, PointM.Z)
        ElseIf extent.HasM Then
            pointsBhw.AddRow(PointM.X, PointM.Y, PointM.M)
        Else
            pointsBhw.AddRow(PointM.X, PointM.Y)
        End If
    End Sub

#End Region

#Region " Shapes (rectangles, triangles, ellipses, piers) "
    ''' <summary>
    ''' Each shape is one row of a Double dataset; the columns are listed in the dataset's "Columns"
    ''' attribute. Angles are in degrees. The previous dataset is removed first.
    ''' </summary>
    Private Shared Sub WriteShapeRows(hw As H5Writer, datasetName As String, columns As String(), rows As List(Of Double()))
        If hw.ExistsAsDataset(datasetName) Then hw.Delete(datasetName)
        ' An empty list leaves no dataset at all. ReadShapeRows then returns no rows, so an empty
        ' layer reads back empty.
        If rows.Count = 0 Then Return
        ' Each row must hold at least columns.Length values; any extras are not written.
        Dim values(rows.Count - 1, columns.Length - 1) As Double
        For r As Integer = 0 To rows.Count - 1
            For c As Integer = 0 To columns.Length - 1
                values(r, c) = rows(r)(c)
            Next
        Next
        hw.WriteArray(datasetName, values)
        ' The column names are stored as one comma-joined string, for example "Center X,Center
        ' Y,Width,Height,Rotation".
        hw.WriteAttribute(datasetName, "Columns", String.Join(",", columns))
    End Sub

    ''' <summary>The rows written by WriteShapeRows; none when the dataset is missing.</summary>
    Private Shared Function ReadShapeRows(hr As H5Reader, datasetName As String) As List(Of Double())
        Dim rows As New List(Of Double())
        If Not hr.ExistsAsDataset(datasetName) Then Return rows
        Dim values(,) As Double = Nothing
        hr.ReadDataset(datasetName, values)
        ' Rows keep the width found in the file, not a known column list. The feature readers
        ' index fixed positions, so a file with fewer columns than they expect fails in those
        ' readers.
        For r As Integer = 0 To values.GetLength(0) - 1
            Dim row(values.GetLength(1) - 1) As Double
            For c As Integer = 0 To row.Length - 1
                row(c) = values(r, c)
            Next
            rows.Add(row)
        Next
        Return rows
    End Function

    Private Shared ReadOnly RectangleColumns As String() = {"Center X", "Center Y", "Width", "Height", "Rotation"}

    Public Shared Sub WriteRectangleFeatures(ftl As FeatureLayer, hw As H5Writer, datasetName As String)
        Dim rows As New List(Of Double())
        For Each r As RectangleFeature In ftl.FeaturesOfType(Of RectangleFeature)()
            ' Values are added in RectangleColumns order, which ReadRectangleFeatures reads back
            ' by position.
            rows.Add({r.Center.X, r.Center.Y, r.Width, r.Height, r.AngleRotation})
        Next
        WriteShapeRows(hw, datasetName, RectangleColumns, rows)
    End Sub

    Public Shared Sub ReadRectangleFeatures(ftl As FeatureLayer, hr As H5Reader, datasetName As String)
        For Each row In ReadShapeRows(hr, datasetName)
            ftl.AddFeature(New RectangleFeature(New PointM(row(0), row(1)), row(2), row(3), row(4)))
        Next
    End Sub

    Private Shared ReadOnly TriangleColumns As String() = {"Center X", "Center Y", "A X", "A Y", "B X", "B Y", "C X", "C Y", "Rotation"}

    Public Shared Sub WriteTriangleFeatures(ftl As FeatureLayer, hw As H5Writer, datasetName As String)
        Dim rows As New List(Of Double())
        For Each t As Triangle In ftl.FeaturesOfType(Of Triangle)()
            ' The center and the three vertices are stored as separate X and Y values, followed by
            ' the rotation, matching TriangleColumns.
            rows.Add({t.Center.X, t.Center.Y, t.PointA.X, t.PointA.Y, t.PointB.X, t.PointB.Y, t.PointC.X, t.PointC.Y, t.AngleRotation})
        Next
        WriteShapeRows(hw, datasetName, TriangleColumns, rows)
    End Sub

    Public Shared Sub ReadTriangleFeatures(ftl As FeatureLayer, hr As H5Reader, datasetName As String)
        For Each row In ReadShapeRows(hr, datasetName)
            ' The center comes back as a PointM and the vertices as Point, taken from positions 2
            ' to 7.
            ftl.AddFeature(New Triangle(New PointM(row(0), row(1)), New Point(row(2), row(3)), New Point(row(4), row(5)), New Point(row(6), row(7)), row(8)))
        Next
    End Sub

    Private Shared ReadOnly EllipseColumns As String() = {"Center X", "Center Y", "Radius X", "Radius Y", "Rotation", "Section"}

    Public Shared Sub WriteEllipseFeatures(ftl As FeatureLayer, hw As H5Writer, datasetName As String)
        Dim rows As New List(Of Double())
        For Each e As Ellipse In ftl.FeaturesOfType(Of Ellipse)()
            ' Section is stored as its integer value in the Double matrix and is converted back
            ' through CInt and CType on reading.
            rows.Add({e.Center.X, e.Center.Y, e.RadiusX, e.RadiusY, e.AngleRotation, CInt(e.Section)})
        Next
        WriteShapeRows(hw, datasetName, EllipseColumns, rows)
    End Sub

    Public Shared Sub ReadEllipseFeatures(ftl As FeatureLayer, hr As H5Reader, datasetName As String)
        For Each row In ReadShapeRows(hr, datasetName)
            ftl.AddFeature(New Ellipse(New PointM(row(0), row(1)), row(2), row(3), row(4), CType(CInt(row(5)), EllipseSection)))
        Next
    End Sub

    ''' <summary>
    ''' A pier is stored by the parameters it is built from: the body's width and height and each
    ''' cap's length (0 for no cap) and type (Pier.PierCapType).
    ''' </summary>
    Private Shared ReadOnly PierColumns As String() = {"Center X", "Center Y", "Rotation", "Width", "Body Height", "Top Cap Length", "Top Cap Type", "Bottom Cap Length", "Bottom Cap Type"}

    Public Shared Sub WritePierFeatures(ftl As FeatureLayer, hw As H5Writer, datasetName As String)
        Dim rows As New List(Of Double())
        For Each p As Pier In ftl.FeaturesOfType(Of Pier)()
            ' Width and body height default to 0 when the pier has no body. PierCapParameters then
            ' takes the width from a cap.
            Dim width As Double = 0, bodyHeight As Double = 0
            If p.Body IsNot Nothing Then
                width = p.Body.Width
                bodyHeight = p.Body.Height
            End If
            Dim topLen As Double = 0, topType As Integer = 0, botLen As Double = 0, botType As Integer = 0
            ' The top cap is checked first, so when there is no body the width comes from the top
            ' cap if it has one, otherwise from the bottom cap.
            PierCapParameters(p.TopCap, width, topLen, topType)
            PierCapParameters(p.BottomCap, width, botLen, botType)
            rows.Add({p.Center.X, p.Center.Y, p.AngleRotation, width, bodyHeight, topLen, topType, botLen, botType})
        Next
        WriteShapeRows(hw, datasetName, PierColumns, rows)
    End Sub

    ''' <summary>A cap's length along the pier and its type; the width is taken from it when there is no body.</summary>
    Private Shared Sub PierCapParameters(cap As AffineFeature, ByRef width As Double, ByRef length As Double, ByRef capType As Integer)
        ' An ellipse cap gives width 2 × RadiusX and length RadiusY; for example, RadiusX 1.5 and
        ' RadiusY 0.8 with no body give width 3 and length 0.8. A triangle cap gives length Height
        ' / 2. Any other cap, including Nothing, leaves length and type at the caller's 0.
        If TypeOf cap Is Ellipse Then
            Dim e As Ellipse = DirectCast(cap, Ellipse)
            If width = 0 Then width = 2 * e.RadiusX
            length = e.RadiusY
            capType = Pier.PierCapType.Round
        ElseIf TypeOf cap Is Triangle Then
            Dim t As Triangle = DirectCast(cap, Triangle)
            If width = 0 Then width = t.Width
            length = t.Height / 2
            capType = Pier.PierCapType.Sharp
        End If
    End Sub

    Public Shared Sub ReadPierFeatures(ftl As FeatureLayer, hr As H5Reader, datasetName As String)
        For Each row In ReadShapeRows(hr, datasetName)
            ' Arguments follow PierColumns order. The stored integers are mapped back to cap types
            ' through Pier.IntToCapType.
            ftl.AddFeature(New Pier(New PointM(row(0), row(1)), row(2), row(3), row(4),
                                    row(5), Pier.IntToCapType(CInt(row(6))), row(7), Pier.IntToCapType(CInt(row(8)))))
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Reads single points: one Point feature per row, in file order, using the layout PointBhrZM
    ''' finds. A missing dataset adds nothing.
    ''' </summary>
    Public Shared Sub ReadPointFeatures(ftl As FeatureLayer, hr As H5Reader, datasetName As String)
        If hr.ExistsAsDataset(datasetName) Then
            Dim hasZ As Boolean, hasM As Boolean
            Dim pointsBhr = New HDFBufferedReader(Of Double)(hr, datasetName)
            PointBhrZM(pointsBhr, hasZ, hasM)

            Dim PointM As PointM

            For i As Integer = 0 To pointsBhr.Rows - 1
                PointFromBhr(hasZ, hasM, pointsBhr, PointM)
                ftl.AddFeature(New Point(PointM))
            Next

            pointsBhr.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' The column layout follows the extent's Z/M flags. The dataset is sized to the feature
    ''' table's row count and filled only from Point features.
    ''' </summary>
    Public Shared Sub WritePointFeatures(ftl As FeatureLayer, hw As H5Writer, datasetName As String)
        If hw.ExistsAsDataset(datasetName) Then
            hw.Delete(datasetName)
        End If
        Dim dt As DataTable = ftl.FeatureTable
        If dt.Rows.Count > 0 Then
            Dim extent As Extent = ftl.Extent
            Dim pointsBhw As HDFBufferedWriter(Of Double) = Nothing
            BeginPointBhw(hw, datasetName, dt.Rows.Count, extent.HasZ, extent.HasM, pointsBhw)

            For Each pnt As Point In ftl.FeaturesOfType(Of Point)()
                WritePointHelper(extent, pointsBhw, pnt.PointM())
            Next

            pointsBhw.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Each Info row gives a count of points, which are read from Points in order. The start index
    ''' is read but not used to seek, so Points rows must lie in Info order with no gaps, which is
    ''' how WriteMultiPointFeatures writes them.
    ''' </summary>
    Public Shared Sub ReadMultipointFeatures(ftl As FeatureLayer, hr As H5Reader, datasetName As String)

        Dim hasZ As Boolean, hasM As Boolean
        Dim infoBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim pointsBhr As HDFBufferedReader(Of Double) = Nothing
        If BeginPointsBhr(hr, datasetName, hasZ, hasM, infoBhr, pointsBhr) Then
            ' pm and pts are reused for every feature. pts is cleared at the start of each Info
            ' row, and its capacity only ever grows.
            Dim pm As New PointM
            Dim pts As New PointMs
            Dim start As Integer, cnt As Integer
            For i As Integer = 0 To infoBhr.Rows - 1
                infoBhr.ReadRow(start, cnt)
                pts.Clear()
                Dim reserve As Integer = BoundedCount(cnt, pointsBhr.Rows)
                If reserve > pts.Capacity Then
                    pts.Capacity = reserve
                End If

                For iPoint As Integer = 1 To cnt
                    PointFromBhr(hasZ, hasM, pointsBhr, pm)
                    pts.Add(pm)
                Next
                ftl.AddFeature(New Points(pts))
            Next
            infoBhr.Dispose()
            pointsBhr.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Info gets one row per table row even for features that aren't Points, with count 0, so Info
    ''' row i always belongs to feature i. Start indexes come from pointsBhw.RowsWritten before the
    ''' points are added. For example, features of 3 and 5 points give Info rows (0, 3) and (3, 5).
    ''' </summary>
    Public Shared Sub WriteMultiPointFeatures(ftl As FeatureLayer, hw As H5Writer, datasetName As String)
        ' Deletes a dataset under the bare name as well as the Info/Points pair. A layer saved
        ' earlier as single points is therefore not left beside the new set.
        If hw.ExistsAsDataset(datasetName) Then
            hw.Delete(datasetName)
        End If
        DeletePointsDataset(hw, datasetName)
        Dim dt As DataTable = ftl.FeatureTable
        If dt.Rows.Count > 0 Then
            ' The Z/M flags come from the extent, so the extent is computed first when it is
            ' missing.
            If ftl.Extent Is Nothing Then
                ftl.ComputeExtent()
            End If
            Dim extent As Extent = ftl.Extent
            Dim infoBhw As HDFBufferedWriter(Of Integer) = Nothing
            Dim pointsBhw As HDFBufferedWriter(Of Double) = Nothing
            BeginPointsBhw(hw, datasetName, dt.Rows.Count, extent.HasZ, extent.HasM, infoBhw, pointsBhw)

            For i As Integer = 0 To dt.Rows.Count - 1
                Dim f As Feature = ftl.Feature(i)
                If TypeOf f Is Points Then
                    Dim pts As Points = DirectCast(f, Points)
                    infoBhw.AddRow(pointsBhw.RowsWritten, pts.Count)
                    For iPoint As Integer = 0 To pts.Count - 1
                        WritePointHelper(extent, pointsBhw, pts.PointM(iPoint))
                    Next
                Else
                    infoBhw.AddRow(pointsBhw.RowsWritten, 0)
                End If
            Next

            infoBhw.Dispose()
            pointsBhw.Dispose()
        End If
    End Sub

#End Region

#Region " Polygon/Polyline "


    ''' <summary>
    ''' Rebuilds polylines or polygons from the Info/Parts/Points set, consuming Parts and Points
    ''' rows strictly in order. forcePolygon overrides the file's Feature Type. With
    ''' sanitizeDuplicatePoints set, any point whose X and Y equal the previous kept point is
    ''' dropped.
    ''' </summary>
    Public Shared Sub ReadPolyFeatures(ftl As FeatureLayer, hr As H5Reader, datasetName As String, Optional sanitizeDuplicatePoints As Boolean = False, Optional forcePolygon As Boolean = False)
        Dim hasZ As Boolean, hasM As Boolean, isPolygon As Boolean
        Dim infoBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim partsBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim pointsBhr As HDFBufferedReader(Of Double) = Nothing
        If BeginPolyBhr(hr, datasetName, hasZ, hasM, isPolygon, infoBhr, partsBhr, pointsBhr) Then
            If forcePolygon Then
                isPolygon = True
            End If
            Dim pm As New PointM
            Dim pts As New PointMs
            Dim start As Integer, cnt As Integer
            Dim pstrt As Integer, pcnt As Integer
            Dim prtCount As Integer, prtPointCount As Integer
            Dim parts() As Integer
            Dim lastPoint As PointM
            For i As Integer = 0 To infoBhr.Rows - 1
                infoBhr.ReadRow(start, cnt, pstrt, pcnt)
                ' parts stays Nothing for every feature when the file has no Parts dataset.
                parts = Nothing
                If partsBhr IsNot Nothing Then
                    Dim listparts As New List(Of Integer)
                    For ipart As Integer = 1 To pcnt
                        ' Only the first value of each Parts row, the part's starting index, is
                        ' kept. The part point count is read only to advance the reader.
                        partsBhr.ReadRow(prtCount, prtPointCount)
                        listparts.Add(prtCount)
                    Next
                    parts = listparts.ToArray()
                End If

                pts.Clear()
                Dim reserve As Integer = BoundedCount(cnt, pointsBhr.Rows)
                If reserve > pts.Capacity Then
                    pts.Capacity = reserve
                End If

                ' The sentinel at Double.MinValue makes sure the first point of each feature is
                ' kept. For points A, A, B with sanitizing on, pts gets A and B.
                lastPoint = New PointM(Double.MinValue, Double.MinValue)
                For iPoint As Integer = 1 To cnt
                    PointFromBhr(hasZ, hasM, pointsBhr, pm)
                    If (Not sanitizeDuplicatePoints) OrElse (Not lastPoint.EqualXY(pm)) Then
                        pts.Add(pm)
                        lastPoint = pm
                    End If
                Next
                ' Features already in the layer are replaced at index i, and those beyond the
                ' current count are appended. For example, reading a 5-row file into a layer
                ' holding 3 features replaces features 0 to 2 and adds 3 and 4.
                If ftl.FeatureCount() <= i Then
                    If isPolygon Then
                        ftl.AddFeature(New Polygon(pts, parts))
                    Else
                        ftl.AddFeature(New Polyline(pts, parts))
                    End If
                Else
                    If isPolygon Then
                        ftl.SetFeature(i, New Polygon(pts, parts))
                    Else
                        ftl.SetFeature(i, New Polyline(pts, parts))
                    End If
                End If
            Next
            infoBhr.Dispose()
            partsBhr?.Dispose()
            pointsBhr.Dispose()
        End If

    End Sub

    Public Shared Sub WritePolylineFeatures(ftl As FeatureLayer, hw As H5Writer, datasetName As String)
        WritePolyFeatures(ftl, hw, datasetName, False)
    End Sub

    Public Shared Sub WritePolygonFeatures(ftl As FeatureLayer, hw As H5Writer, datasetName As String)
        WritePolyFeatures(ftl, hw, datasetName, True)
    End Sub

    ''' <summary>
    ''' Polygon derives from Polyline, so both kinds are written either way. isPolygon only sets the
    ''' Feature Type attribute that readers use to choose which class to rebuild.
    ''' </summary>
    Private Shared Sub WritePolyFeatures(ftl As FeatureLayer, hw As H5Writer, datasetName As String, isPolygon As Boolean)
        DeletePolyDataset(hw, datasetName)
        Dim dt As DataTable = ftl.FeatureTable

        If dt.Rows.Count > 0 Then
            If ftl.Extent Is Nothing Then
                ftl.ComputeExtent()
            End If
            Dim extent As Extent = ftl.Extent
            Dim infoBhw As HDFBufferedWriter(Of Integer) = Nothing
            Dim partBhw As HDFBufferedWriter(Of Integer) = Nothing
            Dim pointsBhw As HDFBufferedWriter(Of Double) = Nothing
            BeginPolyBhw(hw, datasetName, dt.Rows.Count, extent.HasZ, extent.HasM, isPolygon, infoBhw, partBhw, pointsBhw)

            For Each ply As Feature In ftl.Features()
                If TypeOf ply Is Polyline Then 'Includes derived Polygon class.
                    Dim pline As Polyline = DirectCast(ply, Polyline)
                    ' Both start indexes are taken before this feature's rows are added. They give
                    ' the offsets into Parts and Points that readers consume in the same order.
                    infoBhw.AddRow(pointsBhw.RowsWritten, pline.Count, partBhw.RowsWritten, pline.PartsCount())

                    For iPart As Integer = 0 To pline.PartsCount - 1
                        partBhw.AddRow(pline.PartStartIndex(iPart), pline.PointCountInPart(iPart))
                    Next

                    For iPoint As Integer = 0 To pline.Count - 1
                        WritePointHelper(extent, pointsBhw, pline.PointM(iPoint))
                    Next
                Else
                    ' A feature that isn't a line gets an empty row, so Info stays aligned with
                    ' the feature list.
                    infoBhw.AddRow(pointsBhw.RowsWritten, 0, 0, 0)
                End If
            Next

            infoBhw.Dispose()
            partBhw.Dispose()
            pointsBhw.Dispose()
        End If
    End Sub
#End Region

#Region " Triangulated Irregular Network "


    ''' <summary>
    ''' Reads TINs from the Info/Triangles/Points set. Each feature takes its triangle rows and then
    ''' its point rows, in order.
    ''' </summary>
    Public Shared Sub ReadTINFeatures(ftl As FeatureLayer, hr As H5Reader, datasetname As String)
        Dim hasZ As Boolean, hasM As Boolean
        Dim infoBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim triBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim pointsBhr As HDFBufferedReader(Of Double) = Nothing
        If BeginTINBhr(hr, datasetname, hasZ, hasM, infoBhr, triBhr, pointsBhr) Then
            Dim pm As New PointM
            Dim pts As New PointMs
            Dim start As Integer, cnt As Integer
            Dim tstrt As Integer, tcnt As Integer
            Dim triPoints(-1) As TinHelpers.TriangleStruct

            For i As Integer = 0 To infoBhr.Rows - 1
                infoBhr.ReadRow(start, cnt, tstrt, tcnt)

                ' The triangle array is reallocated for each feature and clamped to the rows the
                ' file holds. For example, tcnt 40 with 25 rows in the file gives 25 entries.
                ReDim triPoints(BoundedCount(tcnt, triBhr.Rows) - 1)
                For it As Integer = 0 To triPoints.Length - 1
                    triBhr.ReadRow(triPoints(it).p0, triPoints(it).p1, triPoints(it).p2)
                Next

                pts.Clear()
                Dim reserve As Integer = BoundedCount(cnt, pointsBhr.Rows)
                If reserve > pts.Capacity Then
                    pts.Capacity = reserve
                End If

                For iPoint As Integer = 1 To cnt
                    PointFromBhr(hasZ, hasM, pointsBhr, pm)
                    pts.Add(pm)
                Next
                ftl.AddFeature(New Tin(pts, triPoints))
            Next
            infoBhr.Dispose()
            triBhr.Dispose()
            pointsBhr.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Each start index is taken from the writer's RowsWritten before the feature's rows are added.
    ''' Features that aren't TINs get zero counts at the current offsets, keeping Info row i tied to
    ''' feature i.
    ''' </summary>
    Public Shared Sub WriteTINFeatures(ftl As FeatureLayer, hw As H5Writer, datasetName As String)
        DeleteTINDataset(hw, datasetName)
        Dim dt As DataTable = ftl.FeatureTable

        If dt.Rows.Count > 0 Then
            If ftl.Extent Is Nothing Then
                ftl.ComputeExtent()
            End If
            Dim extent As Extent = ftl.Extent
            Dim infoBhw As HDFBufferedWriter(Of Integer) = Nothing
            Dim triBhw As HDFBufferedWriter(Of Integer) = Nothing
            Dim pointsBhw As HDFBufferedWriter(Of Double) = Nothing
            If ftl.Extent Is Nothing Then
                ftl.ComputeExtent()
            End If
            BeginTINBhw(hw, datasetName, dt.Rows.Count, extent.HasZ, extent.HasM, infoBhw, triBhw, pointsBhw)
            Dim i0 As Integer, i1 As Integer, i2 As Integer

            For iRow As Integer = 0 To dt.Rows.Count - 1
                Dim f As Feature = ftl.Feature(iRow)
                If TypeOf f Is Tin Then
                    Dim tinFeature As Tin = DirectCast(f, Tin)
                    infoBhw.AddRow(pointsBhw.RowsWritten, tinFeature.Count, triBhw.RowsWritten, tinFeature.TriangleCount())

                    For it As Integer = 0 To tinFeature.TriangleCount - 1
                        tinFeature.TrianglePoints(it, i0, i1, i2)
                        triBhw.AddRow(i0, i1, i2)
                    Next

                    For iPoint As Integer = 0 To tinFeature.Count - 1
                        WritePointHelper(extent, pointsBhw, tinFeature.PointM(iPoint))
                    Next
                Else
                    infoBhw.AddRow(pointsBhw.RowsWritten, 0, triBhw.RowsWritten, 0)
                End If
            Next

            infoBhw.Dispose()
            triBhw.Dispose()
            pointsBhw.Dispose()
        End If
    End Sub
#End Region

#Region " Profiles "
    ''' <summary>
    ''' Loads a column of point lists into the feature table. T lets the caller choose a List(Of
    ''' Point2D) type, created fresh for each row. Info row i fills table row i, and the X/Y pairs
    ''' are read from Values in order. Nothing happens on an empty table or when the set is missing.
    ''' </summary>
    Public Shared Sub ReadPointCollection(Of T As {List(Of Point2D), New})(ftl As FeatureLayer, hr As H5Reader, datasetname As String, colName As String)
        Dim dt As DataTable = ftl.FeatureTable
        If dt.Rows.Count > 0 Then
            Dim colIndex = dt.Columns.IndexOf(colName)
            If colIndex < 0 Then
                Throw New Exception("Error reading feature columns from file: " & hr.Filename & " column: '" & colName & "' not found.")
            End If

            If Not ftl.ColumnMatchesType(colIndex, GetType(IEnumerable(Of Point2D))) Then
                Throw New Exception("Error reading feature columns from file: " & hr.Filename & " column: '" & colName & "' is not a Point2DCollection type.")
            End If

            Dim infoBhr As HDFBufferedReader(Of Integer) = Nothing
            Dim valuesBhr As HDFBufferedReader(Of Single) = Nothing

            If BeginProfilesBhr(hr, datasetname, infoBhr, valuesBhr) Then
                Dim index As Integer
                Dim pc As Integer
                Dim collection As T
                For iRow As Integer = 0 To infoBhr.Rows - 1
                    infoBhr.ReadRow(index, pc)
                    collection = New T
                    ' Capacity is bounded by the Values row count, so a bad count can't reserve
                    ' more than the file holds.
                    collection.Capacity = BoundedCount(pc, valuesBhr.Rows)
                    Dim xf As Single, yf As Single
                    For i As Integer = 1 To pc
                        valuesBhr.ReadRow(xf, yf)
                        collection.Add(New Point2D(xf, yf))
                    Next
                    dt.Rows(iRow)(colIndex) = collection
                Next
                infoBhr.Dispose()
                valuesBhr.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Performs the same read as the table overload, but hands each row's list to
    ''' SetPointCollection with its row index, leaving placement to the caller.
    ''' </summary>
    Public Shared Sub ReadPointCollection(hr As H5Reader, datasetname As String, SetPointCollection As Action(Of Integer, List(Of Point2D)))
        Dim infoBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim valuesBhr As HDFBufferedReader(Of Single) = Nothing
        If BeginProfilesBhr(hr, datasetname, infoBhr, valuesBhr) Then
            Dim index As Integer
            Dim pc As Integer
            Dim collection As List(Of Point2D)
            Dim xf As Single, yf As Single
            For iRow As Integer = 0 To infoBhr.Rows - 1
                infoBhr.ReadRow(index, pc)
                collection = New List(Of Point2D)
                collection.Capacity = BoundedCount(pc, valuesBhr.Rows)
                For i As Integer = 1 To pc
                    valuesBhr.ReadRow(xf, yf)

                    collection.Add(New Point2D(xf, yf))
                Next
                SetPointCollection.Invoke(iRow, collection)
            Next
            infoBhr.Dispose()
            valuesBhr.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Returns every row's list in Info order, or an empty list when the set is missing.
    ''' </summary>
    Public Shared Function ReadPointCollection(hr As H5Reader, datasetname As String) As List(Of List(Of Point2D))
        Dim lst As New List(Of List(Of Point2D))
        Dim infoBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim valuesBhr As HDFBufferedReader(Of Single) = Nothing
        If BeginProfilesBhr(hr, datasetname, infoBhr, valuesBhr) Then
            Dim index As Integer
            Dim pc As Integer
            Dim collection As List(Of Point2D)
            Dim xf As Single, yf As Single
            For iRow As Integer = 0 To infoBhr.Rows - 1
                infoBhr.ReadRow(index, pc)
                collection = New List(Of Point2D)
                collection.Capacity = BoundedCount(pc, valuesBhr.Rows)
                For i As Integer = 1 To pc
                    valuesBhr.ReadRow(xf, yf)
                    collection.Add(New Point2D(xf, yf))
                Next
                lst.Add(collection)
            Next
            infoBhr.Dispose()
            valuesBhr.Dispose()
        End If

        Return lst
    End Function


    ''' <summary>
    ''' Collects the named column from every feature row, turning DBNull into Nothing, and passes
    ''' the lists to the general writer. When the table has no rows, nothing is written and no old
    ''' set is removed.
    ''' </summary>
    Public Shared Sub WritePointCollection(ftl As FeatureLayer, hw As H5Writer, datasetName As String, colName As String)
        Dim dt As DataTable = ftl.FeatureTable

        If dt.Rows.Count > 0 Then
            Dim cIndex As Integer = dt.Columns.IndexOf(colName)
            If cIndex < 0 Then
                Throw New Exception("Error writing layer columns to HDF5. Profile column " & colName & " not found.")
            End If

            If Not ftl.ColumnMatchesType(cIndex, GetType(IEnumerable(Of Point2D))) Then
                Throw New Exception("Error writing layer columns to HDF5. Profile " & colName & " is not a collection of Point2D.")
            End If

            ' The query is lazy, so the writer's Count and its loop each walk the feature rows.
            Dim pointcols = ftl.FeatureRows().Select(Function(row) row(cIndex)).Select(Function(obj) If(IsDBNull(obj), Nothing, CType(obj, IEnumerable(Of Point2D))))

            WritePointCollection(hw, datasetName, pointcols)
        End If
    End Sub

    ''' <summary>
    ''' Writes one Info row per collection and stores the points in Values as Single X/Y pairs. A
    ''' Nothing or empty collection gets a 0 count at the current offset, which keeps Info rows
    ''' aligned with their source. For example, lists of 2 points, none and 4 points give (0, 2),
    ''' (2, 0) and (2, 4).
    ''' </summary>
    Public Shared Sub WritePointCollection(hw As H5Writer, datasetName As String, pointCollections As IEnumerable(Of IEnumerable(Of Point2D)),
                                           Optional xName As String = "X", Optional yName As String = "Y")
        DeleteMultipointDataset(hw, datasetName)

        Dim infoBhw As HDFBufferedWriter(Of Integer) = Nothing
        Dim valuesBhw As HDFBufferedWriter(Of Single) = Nothing
        ' Info needs the collection count up front, so the sequence is enumerated here and again
        ' in the loop below.
        BeginProfile(hw, datasetName, pointCollections.Count, infoBhw, valuesBhw, xName, yName)

        For Each pcollection In pointCollections
            If pcollection Is Nothing OrElse pcollection.Count = 0 Then
                infoBhw.AddRow(valuesBhw.RowsWritten, 0)
            Else
                infoBhw.AddRow(valuesBhw.RowsWritten, pcollection.Count)
                For Each pt As Point2D In pcollection
                    valuesBhw.AddRow(pt.X, pt.Y)
                Next
            End If
        Next

        infoBhw.Dispose()
        valuesBhw.Dispose()

    End Sub

#End Region

#Region " Profiling "

    ''' <summary>
    ''' Summarises each saved profile without keeping its points. startArea is the X of its first
    ''' value row and endArea the X of its last; the Info start index, the count, the file name and
    ''' the Values dataset name are passed along. All value rows are still read so the reader stays
    ''' positioned at the next profile's rows.
    ''' </summary>
    Public Shared Function ReadProfileMetadata(hr As H5Reader, datasetPrefix As String) As List(Of SavedProfileInfo)
        Dim profiles As New List(Of SavedProfileInfo)
        Dim infoBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim valuesBhr As HDFBufferedReader(Of Single) = Nothing
        If BeginProfilesBhr(hr, datasetPrefix, infoBhr, valuesBhr) Then
            Dim index As Integer
            Dim pc As Integer
            Dim startArea As Single, endArea As Single
            For iRow As Integer = 0 To infoBhr.Rows - 1
                infoBhr.ReadRow(index, pc)
                Dim xf As Single, yf As Single
                For i As Integer = 1 To pc
                    valuesBhr.ReadRow(xf, yf)

                    ' With a single value, both checks match at i = 1, so the start and end are
                    ' the same X.
                    If i = 1 Then
                        startArea = xf
                    End If
                    If i = pc Then
                        endArea = xf
                    End If
                Next
                profiles.Add(New SavedProfileInfo(index, pc, startArea, endArea, hr.Filename, datasetPrefix & " Values"))
            Next
            infoBhr.Dispose()
            valuesBhr.Dispose()
        End If
        Return profiles
    End Function


#End Region

#End Region

End Class
