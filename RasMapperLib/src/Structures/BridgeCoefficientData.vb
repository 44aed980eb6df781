' Reads and writes bridge coefficient records as rows of one table dataset in an HDF5 file, under
' a caller-given group. A shared column layout, built once in the shared constructor, sets each
' column's name and type. The same layout is used both to set up DataTables and to move them to
' and from the file. ReadCollection groups the stored rows into lists keyed by their Structure ID.
' WriteCollection takes lists indexed by structure position and stamps each row with that position
' as its Structure ID, so reading back gives keys equal to those positions. Each instance just
' wraps one DataRow.
Imports H5Assist
Imports Utility.Extensions
Namespace Structures
Public Class BridgeCoefficientData
    ''' <summary>
    ''' Column names; where a name is passed twice to the layout, the same string serves as both the
    ''' DataTable column name and the dataset field name.
    ''' </summary>
    Private Class Cols
        Public Const StructID As String = "Structure ID"
        Public Const Method As String = "Method"
        Public Const LowStandardStep As String = "Low Standard Step"
        Public Const UseMomentum As String = "Use Momentum"
        Public Const MomentumCd As String = "Momentum Cd"
        Public Const UseYarnell As String = "Use Yarnell"
        Public Const YarnellK As String = "Yarnell K"
        Public Const UseHighStandardStep As String = "Use High Standard Step"
        Public Const SubmergedInletCd As String = "Submerged Inlet Cd"
        Public Const SubmergedInletOutletCd As String = "Submerged Inlet-Outlet Cd"
        Public Const LowCordWeirCheck As String = "Low Cord Weir Check"

        Public Class WSPro
            Public Const Use As String = "Use WSPro"
            Public Const ElTopL As String = "WSPro El Top L"
            Public Const ElTopR As String = "WSPro El Top R"
            Public Const ElToeL As String = "WSPro El Toe L"
            Public Const ElToeR As String = "WSPro El Toe R"
            Public Const Type As String = "WSPro Type"
            Public Const Slope As String = "WSPro Slope"
            Public Const Width As String = "WSPro Width"
            Public Const CentroidSta As String = "WSPro Centroid Sta"
            Public Const WingWallType As String = "WSPro Wing Wall Type"
            Public Const WingWallWidth As String = "WSPro Wing Wall Width"
            Public Const WingWallAngle As String = "WSPro Wing Wall Angle"
            Public Const WingWallRadius As String = "WSPro Wing Wall Radius"
            Public Const GuideBanksType As String = "WSPro Guide Banks Type"
            Public Const GuideBanksLength As String = "WSPro Guide Banks Length"
            Public Const GuideBanksOffset As String = "WSPro Guide Banks Offset"
            Public Const GuideBanksAngle As String = "WSPro Guide Banks Angle"
            Public Const PiersContinuous As String = "WSPro Piers Continuous"
            Public Const SfGeomMean As String = "WSPro Sf Geom Mean"
            Public Const UseTables As String = "WSPro Use Tables"
            Public Const UseCE_Approach As String = "WSPro Use C/E Approach"
            Public Const UseCE_GuideBanks As String = "WSPro Use C/E Guide Banks"
            Public Const UseCE_USXS As String = "WSPro Use C/E US XS"
            Public Const UseCE_USBR As String = "WSPro Use C/E US BR"
            Public Const UseCE_DSBR As String = "WSPro Use C/E DS BR"
        End Class
    End Class

    ''' <summary>
    ''' Appended to the group path by both ReadCollection and WriteCollection, so both always
    ''' address the same dataset.
    ''' </summary>
    Private Const AttributesDatasetName As String = "Bridge Coefficient Attributes"

    ''' <summary>
    ''' Filled once by the shared constructor before any read or write. The order of the Add calls
    ''' there sets the column order of every table it initializes.
    ''' </summary>
    Private Shared _dtManager As New DatatableLoadManager()
    Shared Sub New()
        _dtManager.Add(Cols.StructID, Cols.StructID, GetType(Integer))
        _dtManager.Add(Cols.Method, Cols.Method, GetType(Integer))
        _dtManager.Add(Cols.LowStandardStep, Cols.LowStandardStep, GetType(Boolean))
        _dtManager.Add(Cols.UseMomentum, Cols.UseMomentum, GetType(Boolean))
        _dtManager.Add(Cols.MomentumCd, Cols.MomentumCd, GetType(Single))
        _dtManager.Add(Cols.UseYarnell, Cols.UseYarnell, GetType(Boolean))
        _dtManager.Add(Cols.YarnellK, Cols.YarnellK, GetType(Single))
        _dtManager.Add(Cols.WSPro.Use, Cols.WSPro.Use, GetType(Boolean))
        _dtManager.Add(Cols.WSPro.ElTopL, Cols.WSPro.ElTopL, GetType(Single))
        _dtManager.Add(Cols.WSPro.ElTopR, Cols.WSPro.ElTopR, GetType(Single))
        _dtManager.Add(Cols.WSPro.ElToeL, Cols.WSPro.ElToeL, GetType(Single))
        _dtManager.Add(Cols.WSPro.ElToeR, Cols.WSPro.ElToeR, GetType(Single))
        _dtManager.Add(Cols.WSPro.Type, Cols.WSPro.Type, GetType(Integer))
        _dtManager.Add(Cols.WSPro.Slope, Cols.WSPro.Slope, GetType(Single))
        _dtManager.Add(Cols.WSPro.Width, Cols.WSPro.Width, GetType(Single))
        _dtManager.Add(Cols.WSPro.CentroidSta, Cols.WSPro.CentroidSta, GetType(Single))
        _dtManager.Add(Cols.WSPro.WingWallType, Cols.WSPro.WingWallType, GetType(Integer))
        _dtManager.Add(Cols.WSPro.WingWallWidth, Cols.WSPro.WingWallWidth, GetType(Single))
        _dtManager.Add(Cols.WSPro.WingWallAngle, Cols.WSPro.WingWallAngle, GetType(Single))
        _dtManager.Add(Cols.WSPro.WingWallRadius, Cols.WSPro.WingWallRadius, GetType(Single))
        _dtManager.Add(Cols.WSPro.GuideBanksType, Cols.WSPro.GuideBanksType, GetType(Integer))
        _dtManager.Add(Cols.WSPro.GuideBanksLength, Cols.WSPro.GuideBanksLength, GetType(Single))
        _dtManager.Add(Cols.WSPro.GuideBanksOffset, Cols.WSPro.GuideBanksOffset, GetType(Single))
        _dtManager.Add(Cols.WSPro.GuideBanksAngle, Cols.WSPro.GuideBanksAngle, GetType(Single))
        _dtManager.Add(Cols.WSPro.PiersContinuous, Cols.WSPro.PiersContinuous, GetType(Boolean))
        _dtManager.Add(Cols.WSPro.SfGeomMean, Cols.WSPro.SfGeomMean, GetType(Boolean))
        _dtManager.Add(Cols.WSPro.UseTables, Cols.WSPro.UseTables, GetType(Boolean))
        _dtManager.Add(Cols.WSPro.UseCE_Approach, GetType(Boolean))
        _dtManager.Add(Cols.WSPro.UseCE_GuideBanks, GetType(Boolean))
        _dtManager.Add(Cols.WSPro.UseCE_USXS, GetType(Boolean))
        _dtManager.Add(Cols.WSPro.UseCE_USBR, GetType(Boolean))
        _dtManager.Add(Cols.WSPro.UseCE_DSBR, GetType(Boolean))
        _dtManager.Add(Cols.UseHighStandardStep, Cols.UseHighStandardStep, GetType(Boolean))
        _dtManager.Add(Cols.SubmergedInletCd, Cols.SubmergedInletCd, GetType(Single))
        _dtManager.Add(Cols.SubmergedInletOutletCd, Cols.SubmergedInletOutletCd, GetType(Single))
        _dtManager.Add(Cols.LowCordWeirCheck, Cols.LowCordWeirCheck, GetType(Single))
    End Sub

    ''' <summary>
    ''' Returns an empty dictionary when the dataset is absent or has no rows, never Nothing. Rows
    ''' keep their file order within each list; for example, rows with Structure IDs 3, 0, 3 give
    ''' {3: [row 0, row 2], 0: [row 1]}.
    ''' </summary>
    Public Shared Function ReadCollection(ByVal hr As H5Assist.H5Reader, ByVal h5Group As String) As Dictionary(Of Integer, List(Of BridgeCoefficientData))
        Dim output As New Dictionary(Of Integer, List(Of BridgeCoefficientData))

        Dim attPath As String = h5Group & "/" & AttributesDatasetName

        If Not hr.ExistsAsDataset(attPath) Then Return output

        Dim dt As New DataTable()
        _dtManager.InitializeDataTable(dt)
        _dtManager.Read(hr, attPath, dt)

        Dim recs As Integer = dt.Rows.Count
        If recs = 0 Then Return output

        For i As Integer = 0 To recs - 1
            Dim row As DataRow = dt.Rows(i)
            Dim structIDobj As Object = row(Cols.StructID)
            ' A missing Structure ID arrives as DBNull.Value, which CInt cannot convert, so such
            ' rows are dropped instead of failing the whole read.
            If IsDBNull(structIDobj) OrElse structIDobj Is Nothing Then Continue For
            Dim structID As Integer = CInt(structIDobj)

            ' The record holds the row of the local table dt, so its values stay reachable through
            ' that row after the method returns.
            Dim bcd As New BridgeCoefficientData(row)

            Dim lst As List(Of BridgeCoefficientData) = Nothing
            If Not output.TryGetValue(structID, lst) Then
                lst = New List(Of BridgeCoefficientData)
                output(structID) = lst
            End If
            lst.Add(bcd)
        Next

        Return output
    End Function

    ''' <summary>
    ''' map is indexed by structure position and may hold Nothing or empty lists for structures
    ''' without records. Each list's records are written with that position as their ID.
    ''' </summary>
    Public Shared Sub WriteCollection(ByVal hw As H5Assist.H5Writer, ByVal h5Group As String, ByVal map As List(Of BridgeCoefficientData)())
        Dim allLists = map.Where(Function(ab) ab IsNot Nothing)
        ' The flattened list is used only to tell whether anything is left to write.
        Dim allBcds = allLists.SelectMany(Function(ab) ab).ToList
        Dim attPath As String = h5Group & "/" & AttributesDatasetName

        ' With nothing to write, an existing dataset is deleted so that records from an earlier
        ' write do not survive.
        If map.Length = 0 OrElse allBcds.Count = 0 Then
            If hw.ExistsAsDataset(attPath) Then hw.Delete(attPath)
            Return
        End If

        ' The group must exist before the dataset can be written inside it.
        If Not hw.ExistsAsGroup(h5Group) Then hw.CreateGroup(h5Group)

        Dim dt As New DataTable()
        _dtManager.InitializeDataTable(dt)

        For sidx As Integer = 0 To map.Count - 1
            Dim lst As List(Of BridgeCoefficientData) = map(sidx)
            If lst.IsNullOrEmpty Then Continue For

            For Each bcd As BridgeCoefficientData In lst
                Dim row As DataRow = dt.NewRow
                ' A DataRow cannot be added to a second table, so its values are copied into a
                ' fresh row of dt. The source record's row is left untouched.
                row.ItemArray = CType(bcd.Row.ItemArray.Clone, Object())
                ' Overwrites whatever ID the record carried with its list position; for example,
                ' two records in map(2) are both stored with Structure ID 2.
                row(Cols.StructID) = sidx
                dt.Rows.Add(row)
            Next
        Next

        _dtManager.Write(hw, attPath, dt)

    End Sub


    ''' <summary>
    ''' The wrapped record, with columns laid out as in _dtManager. Rows read by ReadCollection
    ''' belong to that method's table.
    ''' </summary>
    Public Row As DataRow
    Public Sub New(ByVal row As DataRow)
        Me.Row = row
    End Sub

End Class
End Namespace
