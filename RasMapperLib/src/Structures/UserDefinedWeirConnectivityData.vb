' Reads and writes user defined weir connectivity rows for structures in one HDF5 dataset, with
' columns for structure ID, HW/TW, RS/FP and station. A shared DatatableLoadManager defines the
' table layout once and does the HDF5 reading and writing, and each instance wraps one DataRow of
' such a table. ReadCollection groups rows by structure ID, and WriteCollection copies rows back
' from an array indexed by structure ID.
Imports H5Assist
Imports Utility.Extensions

Namespace Structures
    Public Class UserDefinedWeirConnectivityData
        Private Const AttributesDatasetName = "User Defined Weir Connectivity"
        Private Class Cols
            Public Const StructID = "SID"
            Public Const HWTW = "HW/TW"
            Public Const RSFP = "RS/FP"
            Public Const Station = "Station"
        End Class

        ''' <summary>
        ''' Built once in the shared constructor. Both read and write set up their tables through
        ''' it, so the column set and order are the same on both paths.
        ''' </summary>
        Private Shared _dtManager As DatatableLoadManager

        Shared Sub New()
            _dtManager = New DatatableLoadManager()
            _dtManager.Add(Cols.StructID, Cols.StructID, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
            _dtManager.Add(Cols.HWTW, Cols.HWTW, GetType(String), Nothing, DataColumnViewState.FreeRange)
            _dtManager.Add(Cols.RSFP, Cols.RSFP, GetType(String), Nothing, DataColumnViewState.FreeRange)
            _dtManager.Add(Cols.Station, Cols.Station, GetType(Single), Nothing, DataColumnViewState.FreeRange)
        End Sub

        Public Row As DataRow

        Public Sub New(ByVal row As DataRow)
            Me.Row = row
        End Sub

        Public Shared Function ReadCollection(ByVal hr As H5Reader, ByVal h5Group As String) As Dictionary(Of Integer, List(Of UserDefinedWeirConnectivityData))
            Dim map As New Dictionary(Of Integer, List(Of UserDefinedWeirConnectivityData))

            Dim dataPath = h5Group & "/" & AttributesDatasetName
            If Not hr.ExistsAsDataset(dataPath) Then Return map

            Dim dt As New DataTable()
            _dtManager.InitializeDataTable(dt)
            _dtManager.Read(hr, dataPath, dt)

            Dim count = dt.Rows.Count
            If count = 0 Then Return map

            For i As Integer = 0 To count - 1
                Dim tableRow = dt.Rows(i)
                Dim oStructID = tableRow(Cols.StructID)

                ' Rows without a structure ID are skipped. The rest are grouped by ID in file
                ' order, with duplicates appended to the same list.
                If Not IsDBNull(oStructID) AndAlso oStructID IsNot Nothing Then
                    Dim sid As Integer = CInt(oStructID)
                    Dim udwConnectivity As New UserDefinedWeirConnectivityData(tableRow)

                    Dim list As List(Of UserDefinedWeirConnectivityData) = Nothing
                    If Not map.TryGetValue(sid, list) Then
                        list = New List(Of UserDefinedWeirConnectivityData)
                        map(sid) = list
                    End If
                    list.Add(udwConnectivity)
                End If
            Next


            Return map
        End Function

        Public Shared Sub WriteCollection(ByVal hw As H5Writer, ByVal h5Group As String, ByVal map As List(Of UserDefinedWeirConnectivityData)())
            Dim dataPath = h5Group & "/" & AttributesDatasetName
            Dim deleteDataset = Sub()
                                    If hw.ExistsAsDataset(dataPath) Then
                                        hw.Delete(dataPath)
                                    End If
                                End Sub
            If map.Length = 0 Then
                deleteDataset()
                Return
            End If

            ' allData is used only to check whether any row exists. With none, any old dataset is
            ' deleted and nothing is written.
            Dim allData = map.
                Where(Function(lst) lst IsNot Nothing).
                SelectMany(Function(lst) lst).
                ToList
            If allData.Count = 0 Then
                deleteDataset()
                Return
            End If

            If Not hw.ExistsAsGroup(h5Group) Then
                hw.CreateGroup(h5Group)
            End If

            Dim dt As New DataTable()
            _dtManager.InitializeDataTable(dt)

            For structID As Integer = 0 To map.Count - 1
                Dim list = map(structID)
                If list.IsNullOrEmpty Then Continue For

                For Each item In list
                    Dim newRow = dt.NewRow
                    ' Copying ItemArray requires the item's row to have this table's columns in
                    ' the same order, as rows created by ReadCollection do.
                    newRow.ItemArray = DirectCast(item.Row.ItemArray.Clone, Object())
                    ' The stored ID is replaced by the array index, so an item's position in map
                    ' decides the SID that gets written.
                    newRow(Cols.StructID) = structID
                    dt.Rows.Add(newRow)
                Next
            Next

            _dtManager.Write(hw, dataPath, dt)

        End Sub


    End Class
End Namespace
