' Builds a point layer from an HEC-DSS file. Each catalog path with a time-series record type
' becomes one point at the path's X and Y ordinates. The path, record type, data type and a time
' series copied from the reader are stored in grayed-out attribute columns whose names are the
' public constants. The getters and setters read and write those columns by feature index. Load
' errors are caught and kept in ErrorMessage instead of propagating, and features added before the
' failure stay in the layer.
Imports System.IO
Imports Hec.Dss
Imports Utility.Geospatial

Public Class DSSPointLayer
    Inherits PointFeatureLayer


    Public Const sPath As String = "Path"
    Public Const sRecordType As String = "Record Type"
    ''' <summary>
    ''' The column name includes a trailing space, so any lookup of this column by literal name must
    ''' include it too.
    ''' </summary>
    Public Const sDataType As String = "Data Type "
    Public Const sTimeSeries As String = "Time Series"

    Public Sub New()
        MyBase.new()
    End Sub
    Public Sub New(lyrName As String, srcFile As String)
        MyBase.new(lyrName, srcFile)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Me.AddAttributeColumn(sPath, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(sRecordType, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(sDataType, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(sTimeSeries, GetType(TimeSeries), Nothing, DataColumnViewState.GrayedOut)
    End Sub
    Protected Overrides Sub LoadFeatureTable()
        If (Me.SourceFileExists) Then
            Try
                Using dssFile As New DssReader(SourceFilename, CType(1, DssReader.MethodID), CType(1, DssReader.LevelID))
                    Dim paths As DssPathCollection = dssFile.GetCatalog(True)
                    For Each pth As DssPath In paths
                        Dim recType = pth.RecordType
                        ' Catalog paths whose record type is not in DSSLayer.TimeSeriesRecordTypes
                        ' add no feature, so feature indices count only time-series paths.
                        If (DSSLayer.TimeSeriesRecordTypes.Contains(pth.RecordType)) Then
                            Dim x As Double = pth.XOrdinate
                            Dim y As Double = pth.YOrdinate
                            ' The point goes to (0, 0) only when both ordinates equal -9999. If
                            ' only one does, its value is kept; x = -9999 with y = 100 gives a
                            ' point at (-9999, 100).
                            If (x <> -9999.0 OrElse y <> -9999.0) Then
                                Me.AddFeature(New Point(x, y))
                            Else
                                Me.AddFeature(New Point(0, 0))
                            End If
                            ' Relies on AddFeature appending, so the new point's row is the last
                            ' one and its attributes are set by that index.
                            Dim ftr As Integer = Me.FeatureCount - 1
                            Me.SetPathName(ftr, pth.FullPath)
                            Me.SetRecordType(ftr, recType)
                            Me.SetDataType(ftr, pth.DataType)
                            Dim ts As TimeSeries = dssFile.GetTimeSeries(pth, Date.MinValue, Date.MinValue, CType(0, TimeWindow.TimeWindowBehavior), CType(0, TimeWindow.ConsecutiveValueCompression))

                            Dim loadedTS As TimeSeries = ts
                            ' A fresh TimeSeries receives only the Times and Values of the loaded
                            ' series, and that object is stored in the row; other properties of
                            ' the reader's series are not carried over.
                            Dim sts As New TimeSeries
                            sts.Times = loadedTS.Times
                            sts.Values = loadedTS.Values
                            Me.SetTimeSeries(ftr, sts)
                        End If
                    Next
                End Using
            Catch ex As Exception
                Me.ErrorMessage = ex.Message
            End Try
        End If
    End Sub
    Public Function GetPathName(fid As Integer) As String
        Return FeatureTable().GetString(fid, sPath, "")
    End Function
    Public Sub SetPathName(fID As Integer, name As String)
        Me.FeatureRow(fID)(sPath) = name
    End Sub
    Public Function GetRecordType(fid As Integer) As RecordType
        ' An empty cell maps to the enum value 7. A string is parsed by enum member name, and
        ' Enum.Parse throws on a name it doesn't know. Any other value is cast directly.
        Dim value = Me.FeatureRow(fid)(sRecordType)
        If value Is Nothing OrElse IsDBNull(value) Then
            Return CType(7, RecordType)
        End If
        If TypeOf value Is String Then
            Return CType([Enum].Parse(GetType(RecordType), CStr(value)), RecordType)
        End If
        Return CType(value, RecordType)
    End Function
    Public Sub SetRecordType(fID As Integer, rt As RecordType)
        Me.FeatureRow(fID)(sRecordType) = rt
    End Sub
    Public Function GetDataType(fid As Integer) As String
        Return FeatureTable().GetString(fid, sDataType, "")
    End Function
    Public Sub SetDataType(fID As Integer, name As String)
        Me.FeatureRow(fID)(sDataType) = name
    End Sub
    Public Function GetTimeSeries(fid As Integer) As TimeSeries
        ' TryCast gives Nothing when the cell holds DBNull or anything that is not a TimeSeries.
        Return TryCast(Me.FeatureRow(fid)(sTimeSeries), TimeSeries)
    End Function
    Public Sub SetTimeSeries(fID As Integer, ts As TimeSeries)
        Me.FeatureRow(fID)(sTimeSeries) = ts
    End Sub
End Class
