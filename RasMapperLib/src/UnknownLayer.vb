''' <summary>
''' Stands in for a layer whose type is not understood. It keeps the layer's XML element so the
''' element can be written back unchanged when saving. Loading stores a clone of the element and
''' takes the display name from its Name attribute. Saving copies that clone's attributes and child
''' nodes into the new element. The layer draws nothing, and AllowEditing returns false.
''' </summary>
Public Class UnknownLayer
    Inherits Layer

    Private _AllowEditing As Boolean = False
    Public Overrides ReadOnly Property AllowEditing As Boolean
        Get
            Return _AllowEditing
        End Get
    End Property

    Sub New()
        MyBase.New("Unknown Layer")
    End Sub
    Sub New(name As String, sourceFilename As String)
        MyBase.New(name)
        _filename = sourceFilename
    End Sub
    Dim _filename As String
    Dim _xml As Xml.XmlElement
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        If SharedData.DebugMode Then
            Me.ContextMenuStrip.Items.Add("Reload from disk (Not Implemented)", Nothing, New EventHandler(
                Sub(ob As Object, ev As EventArgs)
                    MessageBox.Show("Reload Here")
                End Sub))
        End If
    End Sub

    Protected Overrides Sub XMLLoadMetadata(ByVal xmlLayer As System.Xml.XmlElement)
        Dim newName As String = Utilities.XML.StringAttribute(xmlLayer, "Name", DefaultLayerName)
        If Not String.IsNullOrEmpty(newName) Then
            SetDisplayName(newName)
        End If
        ' A clone is kept so that both save methods can replay the element later, apart from the
        ' document it was read from; both rely on this load having run first.
        _xml = CType(xmlLayer.Clone, Xml.XmlElement)

    End Sub

    ''' <summary>
    ''' Child elements are not parsed; they are kept inside _xml and written back by
    ''' XMLSaveChildren.
    ''' </summary>
    Protected Overrides Sub XMLLoadChildren(xmlEl As System.Xml.XmlElement)
        'nothing
    End Sub

    Protected Overrides Sub XMLSaveMetadata(doc As System.Xml.XmlDocument, xmlEl As System.Xml.XmlElement)
        ' Attributes are written back exactly as loaded, including the original Name.
        For Each attr As Xml.XmlAttribute In _xml.Attributes
            xmlEl.SetAttribute(attr.Name, attr.Value)
        Next
    End Sub

    Protected Overrides Sub XMLSaveChildren(doc As System.Xml.XmlDocument, xmlEl As System.Xml.XmlElement)
        For Each child As Xml.XmlNode In _xml.ChildNodes
            ' ImportNode makes a deep copy owned by the target document, which is needed because a
            ' node from another XmlDocument cannot be appended directly.
            Dim el = doc.ImportNode(child, True)
            xmlEl.AppendChild(el)
        Next
    End Sub

    Public Overrides Sub PlotLayer(plot As Plot, ByVal g As System.Drawing.Graphics)
        'nothing
    End Sub

End Class
