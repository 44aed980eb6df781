' Shows the products of a web-source inventory as polygons, in one of two roles chosen at
' construction: all available products, or the set picked for download. The role decides the
' outline and fill colours and which context-menu actions appear. Those actions pass feature ids
' to the controller, which does the actual adding to and removing from the download set. The layer
' cannot be removed or edited, and it is flagged as a debug layer.
Imports System.ComponentModel
Imports GeoSpatial.IO.Websource
'Polygon layer that spits out a selected set of box polygons 
'that represent products in a web-source inventory
''' <summary>
''' Polygon layer that acts as a visual map of products in a web-source dataset
''' </summary>
Public Class WebPolygonLayer
    Inherits PolygonFeatureLayer
    Private _layerType As LayerType
    Private _controller As IWebPolygonLayerController
    Private _symbology As Symbology = Nothing

    ''' <summary>
    ''' Shared by every instance: pens of width 2 in tan and in green, each with alpha 77 of 255, so
    ''' the outlines are partly see-through.
    ''' </summary>
    Private Shared _allAvailableLayerPen As New Pen(Color.FromArgb(77, Color.Tan.R, Color.Tan.G, Color.Tan.B), 2.0F)
    Private Shared _selectedForDownloadLayerPen As New Pen(Color.FromArgb(77, Color.Green.R, Color.Green.G, Color.Green.B), 2.0F)
    Public Enum LayerType
        AllAvailable
        SelectedForDownload
    End Enum

    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Built on first read from the base symbology using the role's pen. The all-available role
    ''' gets a transparent fill, showing outlines only, and the download role gets a solid brush
    ''' matching its pen colour. Assigning Nothing makes the next read rebuild it.
    ''' </summary>
    Public Overrides Property Symbology As Symbology
        Get
            If _symbology Is Nothing Then
                If _layerType = LayerType.AllAvailable Then
                    _symbology = MyBase.Symbology.GetModified(_allAvailableLayerPen)
                    _symbology = _symbology.GetModifiedPolyBrush(Brushes.Transparent)
                ElseIf _layerType = LayerType.SelectedForDownload Then
                    _symbology = MyBase.Symbology.GetModified(_selectedForDownloadLayerPen)
                    _symbology = _symbology.GetModifiedPolyBrush(Utilities.Drawing.GetSolidBrushEquivalent(_selectedForDownloadLayerPen.Color))
                End If
            End If
            Return _symbology
        End Get
        Set(ByVal value As Symbology)
            _symbology = value
        End Set
    End Property

    Public Sub New(name As String, lyrType As LayerType, controller As IWebPolygonLayerController)
        MyBase.New(name)      'All layers are extremely basic box polygon layers
        Me.IsDebugLayer = True
        Me._layerType = lyrType
        Me._controller = controller
    End Sub


    ''' <summary>
    ''' Load context menu (CMS) items specific to this layer type
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        Dim ocms As ContextMenuStrip = ContextMenuStrip
        'Find index of layer's zoom to layer item in cms for some consistency of layer cms structure
        Dim zoomIdx As Integer = ocms.Items.Count - 1
        ' zoomIdx starts at the last index, so when no item text contains sZoomToLayer, the new
        ' entries go before the last item. For example, items A, Z (the zoom item), B give zoomIdx
        ' 1, so the action is inserted at 1 and the separator at 2, giving A, action, separator,
        ' Z, B.
        For i As Integer = 0 To ocms.Items.Count - 1
            If ocms.Items(i).Text.Contains(sZoomToLayer) Then
                zoomIdx = i
                Exit For
            End If
        Next
        If _layerType = LayerType.AllAvailable Then
            ocms.Items.Insert(zoomIdx, New ToolStripMenuItem("Add all Products for Download", My.Resources.Add,
                Sub(ob, ev)
                    ' Passes ids 0 through FeatureCount − 1, for example [0, 1, 2] for three
                    ' features, so every feature is sent to the controller.
                    _controller.AddToSelectedSet(Me, Enumerable.Range(0, FeatureCount).ToList)
                End Sub))
        ElseIf _layerType = LayerType.SelectedForDownload Then
            ocms.Items.Insert(zoomIdx, New ToolStripMenuItem("Remove all Products for Download", My.Resources.Delete,
                Sub(ob, ev)
                    _controller.RemoveFromSelectedSet(Me, Enumerable.Range(0, FeatureCount).ToList)
                End Sub))
        End If
        ocms.Items.Insert(zoomIdx + 1, New ToolStripSeparator)
    End Sub

    ''' <summary>
    ''' Add download items to rightclick when feature is rightclicked
    ''' </summary>
    Protected Overrides Sub OnFeatureRightClicked(ByVal fid As Integer, ByVal hitPt As PointM, ByVal cms As ContextMenuStrip)
        ' The clicked fid is not used; the action works on the whole selection, whose ids are
        ' copied when the item is clicked. For example, 3 selected features give 'Selected
        ' Products (3)', while 0 or 1 keeps 'Selected Product'.
        Dim productsText As String = "Selected Product"
        If SelectedFeatures.Count > 1 Then
            productsText &= "s"
            productsText &= " (" & SelectedFeatures.Count.ToString & ")"
        End If
        If _layerType = LayerType.AllAvailable Then
            cms.Items.Add(New ToolStripMenuItem("  Add " & productsText & " for Download", My.Resources.Add,
                Sub(ob, ev)
                    _controller.AddToSelectedSet(Me, SelectedFeatures.CopyFIDs)
                End Sub))
        ElseIf _layerType = LayerType.SelectedForDownload Then
            cms.Items.Add(New ToolStripMenuItem("  Remove " & productsText & " for Download", My.Resources.Delete,
                Sub(ob, ev)
                    _controller.RemoveFromSelectedSet(Me, SelectedFeatures.CopyFIDs)
                End Sub))
        End If
    End Sub

End Class
