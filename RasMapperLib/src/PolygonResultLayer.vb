' A polygon layer that holds a result set and its ResultProfile, saves the profile into the
' layer's XML metadata, and draws a save icon on its tree node. Both constructors set Result,
' which the shapefile path and profile loading rely on.
Imports System.Drawing
Imports System.Xml

Partial Public Class PolygonResultLayer
    Inherits PolygonFeatureLayer
    Implements IResultProfile

    Private _overwriteOutputFilename As String = ""
    Public Property ContourPolygonValue() As Single = 0
    Private _Profile As ResultProfile
    Public Property Profile As ResultProfile Implements IResultProfile.Profile
        Get
            Return _Profile
        End Get
        Set(value As ResultProfile)
            _Profile = value
        End Set
    End Property

    Private _Result As RASResults
    Public Property Result As RASResults
        Get
            Return Me._Result
        End Get
        Set(value As RASResults)
            Me._Result = value
        End Set
    End Property

    ''' <summary>
    ''' The results output folder joined with the overwrite name, or with the layer name (":" and
    ''' "*" replaced) when there is none, as RASResultsMap names its stored maps.
    ''' </summary>
    Private ReadOnly Property StoredMapBaseFilename As String
        Get
            If String.IsNullOrEmpty(_overwriteOutputFilename) Then
                Return System.IO.Path.Combine(Result.OutputFolder, Name.Replace(":", " ").Replace("*", "_"))
            End If
            Return System.IO.Path.Combine(Result.OutputFolder, _overwriteOutputFilename)
        End Get
    End Property

    Public ReadOnly Property SHPFilename As String
        Get
            ' Result must be set, because the base path reads Result.OutputFolder.
            Return StoredMapBaseFilename & ".shp"
        End Get
    End Property

    Sub New(ByVal res As RASResults)
        MyBase.New("Polygon Result Layer")
        Me.Result = res
    End Sub

    Sub New(ByVal res As RASResults, ByVal lyrName As String, ByVal filename As String)
        MyBase.New(lyrName, filename)
        Me.Result = res
    End Sub

    Protected Overrides Sub XMLSaveMetadata(ByVal doc As XmlDocument, ByVal layernode As XmlElement)
        MyBase.XMLSaveMetadata(doc, layernode)
        Dim pn = doc.CreateElement("Parameters")
        layernode.AppendChild(pn)
        ' Profile must be assigned before saving, and it is written under a new Parameters
        ' element.
        Me.Profile.XMLSave(pn)
    End Sub

    Protected Overrides Sub XMLLoadMetadata(ByVal xmlLayer As System.Xml.XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)

        ' If there is no Parameters element, the current Profile is kept unchanged.
        Dim pn As XmlElement = xmlLayer.SelectSingleNode("Parameters")
        If pn Is Nothing Then Return
        ' Before reading, a new profile bound to Result replaces any existing one.
        Me.Profile = New ResultProfile(Me.Result)
        Me.Profile.XMLLoad(pn)
    End Sub

    Protected Overrides Sub DrawNodeInternal(g As System.Drawing.Graphics)
        If Not Me.IsVisible Then Return

        ' The icon is drawn just after the node text and one pixel below the top, and Using
        ' disposes the bitmap once it is drawn.
        Using icon As Bitmap = My.Resources.save10x10
            g.DrawImageUnscaled(icon, Me.Bounds.Left + Me.DrawNodeTextSize.Width, Me.Bounds.Top + 1)
        End Using
        ' The symbology is drawn only when this node and all its parents are checked, whereas the
        ' icon needs only visibility.
        If Not Me.NodeAndAllParentsChecked Then Return

        Dim symRect = Me.GetNodeSymbologyRectangle()
        DrawNodeSymbology(g)
    End Sub
End Class
