' Exposes each GDAL subdataset of one container file as a child MultiBandInterpolatedLayer in
' Nodes, and draws nothing itself. Children are built once, by the filename constructor or on the
' first EnsureDataLoaded call.
Imports System.Xml
Imports Geospatial
Imports Geospatial.GDALAssist
Public Class MultiDatasetInterpolatedLayer
    Inherits Layer


    Private _subdatasets As List(Of MultiBandInterpolatedLayer)
    Sub New()
        MyBase.New("Complex Dataset")
    End Sub
    Sub New(ByVal lyrName As String, filename As String)
        MyBase.New(lyrName, filename)
        EnsureDataLoaded()
    End Sub

    Protected Overrides Sub XMLLoadMetadata(xmlNode As XmlElement)
        MyBase.XMLLoadMetadata(xmlNode)
    End Sub

    Protected Overrides Sub XMLLoadChildren(xmlEl As XmlElement)
        MyBase.XMLLoadChildren(xmlEl)
    End Sub

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)

    End Sub

    Public Sub EnsureDataLoaded()
        If Me._subdatasets Is Nothing Then
            Me.LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Nodes is cleared before rebuilding, so the list and Nodes hold the same layers. Each
    ''' subdataset key becomes the child's subdataset name and its value the layer name; a missing
    ''' file leaves both empty.
    ''' </summary>
    Private Sub LoadData()
        Me._subdatasets = New List(Of MultiBandInterpolatedLayer)
        Me.Nodes.Clear()
        If Me.SourceFileExists Then
            Using gdr = New GDALAssist.GDALRaster(Me.SourceFilename)
                Dim subs As Dictionary(Of String, String) = gdr.GetSubDatasets
                For Each item In subs
                    Dim lyr As New MultiBandInterpolatedLayer(item.Value, Me.SourceFilename, item.Key)
                    Me._subdatasets.Add(lyr)
                    Me.Nodes.Add(lyr)
                Next
            End Using
        End If
    End Sub
End Class
