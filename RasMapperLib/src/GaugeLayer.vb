' Stores gauge points with a time-series attribute column, reading and writing their geometry
' under a fixed HDF group in the source file.
Imports H5Assist

Public Class GaugeLayer : Inherits PointFeatureLayer

    Public Const HDFGroupName As String = "//Gauges"
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public Sub New()
        MyBase.New("Gauge Layer")
    End Sub

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddAttributeColumn("Time Series Data", GetType(RasMapperLib.Functional.TimeSeriesCollection), Nothing, DataColumnViewState.FreeRange)
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        ' Base loading runs first and the HDF points are read after it; any error while reading is
        ' ignored, so the layer keeps what the base loaded.
        MyBase.LoadFeatureTable()
        If SourceFileExists Then
            Try
                Using reader As New H5Reader(SourceFilename)
                    If reader.ExistsAsGroup(HDFGroupName) Then
                        HDF5Storage.ReadPointFeatures(Me, reader, HDFGroupName & "/Point")

                    End If
                End Using
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Writes to the same group and /Point path that LoadFeatureTable reads, creating the group
    ''' first, and returns True once writing finishes.
    ''' </summary>
    Public Overrides Function SaveFeatureTable() As Boolean
        Using writer As New H5Writer(SourceFilename)
            writer.CreateGroup(HDFGroupName)
            HDF5Storage.WritePointFeatures(Me, writer, HDFGroupName & "/Point")
        End Using
        Return True
    End Function

End Class
