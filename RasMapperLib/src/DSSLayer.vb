' Presents a DSS file as a map layer holding a raster child and a time-series point child, both
' reading the same source file. Both children are created once, by the filename constructor or
' during XML loading, so saved XML settings merge into existing nodes.
Imports System.Xml
Imports Hec.Dss

Public Class DSSLayer
    Inherits Layer

    Public RasterLayer As DSSRasterLayer
    Public PointLayer As DSSPointLayer

    Private _hasLoaded As Boolean = False
    Public Shared TimeSeriesRecordTypes() As RecordType = New RecordType() {RecordType.IrregularTimeSeries, RecordType.RegularTimeSeries}
    Public Shared PairedDataRecordTypes() As RecordType = New RecordType() {RecordType.PairedData}
    Public Shared GridRecordTypes() As RecordType = New RecordType() {RecordType.Grid}


    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(srcFilename As String)
        MyBase.New(IO.Path.GetFileNameWithoutExtension(srcFilename), srcFilename)

        EnsureDataLoaded()

    End Sub

    ''' <summary>
    ''' The flag keeps the constructor and both XML load paths from adding duplicate child nodes.
    ''' </summary>
    Private Sub EnsureDataLoaded()
        If Not _hasLoaded Then

            RasterLayer = New DSSRasterLayer("Rasters", SourceFilename)
            PointLayer = New DSSPointLayer("Time Series", SourceFilename)
            Nodes.Add(RasterLayer)
            Nodes.Add(PointLayer)

            _hasLoaded = True
        End If
    End Sub

    Protected Overrides Sub XMLLoadMetadata(xmlNode As XmlElement)
        MyBase.XMLLoadMetadata(xmlNode)

        EnsureDataLoaded()
    End Sub

    ''' <summary>
    ''' Every child element is accepted and applied to the already created nodes.
    ''' </summary>
    Protected Overrides Function XMLLoadChild(xmlEl As XmlElement) As Boolean
        EnsureDataLoaded()

        LoadXmlIntoExistingNodes(xmlEl, False)

        Return True
    End Function

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)

    End Sub

End Class
