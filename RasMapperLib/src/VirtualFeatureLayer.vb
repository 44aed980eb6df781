' Presents a filtered view of another feature layer. Features, the editor, context-menu items,
' plot options and unique column groups are fetched from the source layer. The capability flags
' and several display settings are copied from the source once in the constructor and then served
' from local fields. An optional row predicate, a replacement editor factory and an extra plot
' callback let callers adjust the view. When saved to XML, the layer writes its chain of parent
' names as an attribute, which GetParentIdentifierFromXML reads back.
Imports System.ComponentModel
Imports System.Xml

'Represents one "filter" of another layer.
Public Class VirtualFeatureLayer
    Inherits FeatureLayer
    Implements IVirtualFeatureLayer

    ''' <summary>
    ''' Name of the XML attribute written by XMLSaveMetadata and read by GetParentIdentifierFromXML;
    ''' both use this same text.
    ''' </summary>
    Const sParentIdentifiers As String = "ParentIdentifiers"
    Dim _sourceLayer As FeatureLayer
    Dim _countAttributeName As String

    Dim _uniqueColumnGroups As List(Of DataColumnGroup)

    ''' <summary>
    ''' When set, GetFeatureEditor returns this delegate's result instead of the source layer's
    ''' editor.
    ''' </summary>
    Public GetFeatureEditorOverride As Func(Of EditLayers.FeatureEditor)
    ''' <summary>
    ''' When set, this runs before the base feature drawing, so anything it draws lies beneath the
    ''' features.
    ''' </summary>
    Public PlotFeaturesAddendum As Action(Of Plot, IGraphics)


    ''' <summary>
    ''' Returns this instance typed as FeatureLayer, not the source layer.
    ''' </summary>
    Public ReadOnly Property Layer As FeatureLayer
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return _sourceLayer
        End Get
    End Property

    Public ReadOnly Property CountAttributeName As String
        Get
            Return _countAttributeName
        End Get
    End Property
    ''' <summary>
    ''' sourceLayer must not be Nothing, because its name and flags are read at once. The copied
    ''' flags are a snapshot: later changes on the source are not reflected, except in the members
    ''' that forward to SourceLayer on each call.
    ''' </summary>
    Public Sub New(sourceLayer As FeatureLayer, countAttributeName As String, Optional featureRowFilter As Predicate(Of DataRow) = Nothing)
        MyBase.New(sourceLayer.Name)
        Me._sourceLayer = sourceLayer
        Me._countAttributeName = countAttributeName
        Me.Symbology = Symbology.GetUserDefinedSymbology(Me)
        Me._FeatureRowFilter = featureRowFilter
        Me._ForwardEditRequestsToParent = _sourceLayer.ForwardEditRequestsToParent
        Me._CanMoveToAnotherLevel = _sourceLayer.CanMoveToAnotherLevel
        Me._CanMoveWithinLevel = _sourceLayer.CanMoveWithinLevel
        Me._CanRename = _sourceLayer.CanRename
        Me._CanRemove = _sourceLayer.CanRemove
        Me._UsesParentSourceFilename = _sourceLayer.UsesParentSourceFilename
        Me._BaseGroupType = _sourceLayer.BaseGroupType
        Me._CanChangeCheck = _sourceLayer.CanChangeCheck
        Me._CanEdit = _sourceLayer.CanEdit
        Me._CanExportAsPoints = _sourceLayer.CanExportAsPoints
        Me._CanExportAsShapefile = _sourceLayer.CanExportAsShapefile
        Me._CanFeaturesBeCopied = _sourceLayer.CanFeaturesBeCopied
        Me._CanLabelFeatures = _sourceLayer.CanLabelFeatures
        Me._CanRenderWithSiblings = _sourceLayer.CanRenderWithSiblings
        Me._CanZoomToLayer = _sourceLayer.CanZoomToLayer
        Me._UsesSurfaceFill = _sourceLayer.UsesSurfaceFill
        Me._FeatureColumnName = _sourceLayer.FeatureColumnName
        Me._LayerPropertiesText = _sourceLayer.LayerPropertiesText
        Me._RefreshOnNodeSelection = _sourceLayer.RefreshOnNodeSelection
        Me.SimpleFeatureTypeName = _sourceLayer.SimpleFeatureTypeName
        Me.SourceFilename = _sourceLayer.SourceFilename
        Me.SurfaceFill = _sourceLayer.SurfaceFill
        Me._UsesSurfaceFill = _sourceLayer.UsesSurfaceFill
        Me._UsesBrush = _sourceLayer.UsesBrush
        Me._UsesPen = _sourceLayer.UsesPen
        Me._UsesPointSymbol = _sourceLayer.UsesPointSymbol
        Me.Symbology = _sourceLayer.Symbology

        ' SourceLayer is already set here, so the static and default options come from the source
        ' layer. The available options start as a new collection holding the static list, if there
        ' is one.
        AvailablePlotOptions = New PlotOptionCollection
        Dim staticOpts As IList(Of PlotOption) = GetStaticPlotOptions()
        If staticOpts IsNot Nothing Then
            For Each plotOpt In staticOpts
                AvailablePlotOptions.Add(plotOpt)
            Next
        End If

        ' Unlike the static list, this list is iterated without a Nothing check, so
        ' GetDefaultPlotOptions must return a list.
        Dim deflts As List(Of PlotOption) = GetDefaultPlotOptions()
        For Each plotOpt In deflts
            SelectedPlotOptions.Add(plotOpt)
        Next

    End Sub

    ''' <summary>
    ''' SourceLayer is Nothing until the constructor assigns it, so any call made before then falls
    ''' back to the base behaviour.
    ''' </summary>
    Protected Friend Overrides Function GetCMSTitle(fid As Integer) As String
        If SourceLayer Is Nothing Then
            Return MyBase.GetCMSTitle(fid)
        Else
            Return SourceLayer.GetCMSTitle(fid)
        End If
    End Function

    ''' <summary>
    ''' Uses the same fallback as GetCMSTitle when SourceLayer is not yet set.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        If SourceLayer Is Nothing Then
            Return MyBase.GetStaticPlotOptions
        Else
            Return SourceLayer.GetStaticPlotOptions()
        End If
    End Function
    Public Overrides Function GetDefaultPlotOptions() As Generic.List(Of PlotOption)
        If SourceLayer Is Nothing Then
            Return MyBase.GetDefaultPlotOptions
        Else
            Return SourceLayer.GetDefaultPlotOptions()
        End If
    End Function

    ''' <summary>
    ''' Without an override, this path reads SourceLayer with no Nothing check, so it relies on the
    ''' source being set.
    ''' </summary>
    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        If GetFeatureEditorOverride IsNot Nothing Then
            Return GetFeatureEditorOverride.Invoke()
        Else
            Return SourceLayer.GetFeatureEditor
        End If
    End Function

    ''' <summary>
    ''' The addendum is drawn first, so the base features paint over it.
    ''' </summary>
    Friend Overrides Sub PlotFeatures(plot As Plot, g As IGraphics)
        If PlotFeaturesAddendum IsNot Nothing Then
            PlotFeaturesAddendum.Invoke(plot, g)
        End If

        MyBase.PlotFeatures(plot, g)
    End Sub

    ''' <summary>
    ''' Feature ids are the source layer's ids, and the lookup is passed straight through;
    ''' FeatureRowFilter is not consulted here.
    ''' </summary>
    Public Overrides Function Feature(fId As Integer) As Feature
        Return SourceLayer.Feature(fId)
    End Function

    ''' <summary>
    ''' Saves the base metadata first, then adds the parent chain under the sParentIdentifiers
    ''' attribute.
    ''' </summary>
    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlEl As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlEl)

        Dim sParentNames As String = GetParentIdentifiers()

        xmlEl.SetAttribute(sParentIdentifiers, sParentNames)
    End Sub

    ''' <summary>
    ''' Walks up from Parent, appending each name followed by '|', and stops right after the first
    ''' ancestor that is not a VirtualFeatureLayer, where i becomes 1. For example, parent V2
    ''' (virtual) under group G under Root gives 'V2|G|', which is trimmed to 'V2|G'. With no
    ''' parent, the result is empty.
    ''' </summary>
    Public Overrides Function GetParentIdentifiers() As String
        Dim parNames As String = ""
        Dim par As TreeNode = Parent
        Dim i As Integer = 0
        While par IsNot Nothing AndAlso i = 0
            If TypeOf par IsNot VirtualFeatureLayer Then i += 1 'This parent is not a virtual featureLayer
            parNames &= par.Name & "|"
            par = par.Parent
        End While
        parNames = parNames.TrimEnd("|"c)
        Return parNames
    End Function

    ''' <summary>
    ''' Reads the attribute written by XMLSaveMetadata, passing an empty string as the default.
    ''' </summary>
    Public Shared Function GetParentIdentifierFromXML(xmlEl As XmlElement) As String
        Return RasMapperLib.Utilities.XML.StringAttribute(xmlEl, sParentIdentifiers, "")
    End Function

    ''' <summary>
    ''' The base items are added first, then the source layer adds its own items to the same strip,
    ''' so both sets appear in one menu.
    ''' </summary>
    Public Overrides Sub RightClickContextMenuStripItems(row As Integer, col As Integer, point As PointM, nearDistance As Double, cms As Windows.Forms.ContextMenuStrip)
        MyBase.RightClickContextMenuStripItems(row, col, point, nearDistance, cms)
        SourceLayer.RightClickContextMenuStripItems(row, col, point, nearDistance, cms)
    End Sub

    ''' <summary>
    ''' Not cached: each call returns what the source layer reports at that moment.
    ''' </summary>
    Public Overrides Function GetUniqueColumnGroups() As System.Collections.Generic.List(Of DataColumnGroup)
        Return _sourceLayer.GetUniqueColumnGroups
    End Function

    ''' <summary>
    ''' Copies are taken from the source on the first call and cached. Later calls return the same
    ''' list, so edits to it persist and later changes on the source are not seen.
    ''' </summary>
    Public Overrides Function GetUniqueColumnGroupCopies() As Generic.List(Of DataColumnGroup)
        If _uniqueColumnGroups Is Nothing Then _uniqueColumnGroups = _sourceLayer.GetUniqueColumnGroupCopies
        Return _uniqueColumnGroups
    End Function

#Region "Delegations to parent layer"
    ''' <summary>
    ''' The backing fields in this region are filled from the source layer in the constructor, and
    ''' the read-only overrides return them unchanged.
    ''' </summary>
    Dim _ForwardEditRequestsToParent As Boolean
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Dim _CanMoveToAnotherLevel As Boolean
    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            Return _CanMoveToAnotherLevel
        End Get
    End Property
    Dim _CanMoveWithinLevel As Boolean
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean
        Get
            Return _CanMoveWithinLevel
        End Get
    End Property
    Dim _CanRename As Boolean
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property
    Dim _CanRemove As Boolean
    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            Return _CanRemove
        End Get
    End Property
    Dim _UsesParentSourceFilename As Boolean
    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean
        Get
            Return _UsesParentSourceFilename
        End Get
    End Property
    Dim _BaseGroupType As Type
    Public Overrides ReadOnly Property BaseGroupType As System.Type
        Get
            Return _BaseGroupType
        End Get
    End Property
    Dim _CanChangeCheck As Boolean
    Public Overrides ReadOnly Property CanChangeCheck As Boolean
        Get
            Return _CanChangeCheck
        End Get
    End Property
    Dim _CanEdit As Boolean
    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property
    Dim _CanExportAsPoints As Boolean
    Public Overrides ReadOnly Property CanExportAsPoints As Boolean
        Get
            Return _CanExportAsPoints
        End Get
    End Property
    Dim _CanExportAsShapefile As Boolean
    Public Overrides ReadOnly Property CanExportAsShapefile As Boolean
        Get
            Return _CanExportAsShapefile
        End Get
    End Property
    Dim _CanFeaturesBeCopied As Boolean
    Public Overrides ReadOnly Property CanFeaturesBeCopied As Boolean
        Get
            Return _CanFeaturesBeCopied
        End Get
    End Property
    Dim _CanLabelFeatures As Boolean
    Public Overrides ReadOnly Property CanLabelFeatures As Boolean
        Get
            Return _CanLabelFeatures
        End Get
    End Property
    Dim _CanRenderWithSiblings As Boolean
    Public Overrides ReadOnly Property CanRenderWithSiblings As Boolean
        Get
            Return _CanRenderWithSiblings
        End Get
    End Property
    Dim _CanZoomToLayer As Boolean
    Public Overrides ReadOnly Property CanZoomToLayer As Boolean
        Get
            Return _CanZoomToLayer
        End Get
    End Property


    ''' <summary>
    ''' Fixed text, not copied from the source layer.
    ''' </summary>
    Dim _DefaultLayerName As String = "Virtual Feature Layer"
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return _DefaultLayerName
        End Get
    End Property
    Dim _FeatureColumnName As String
    Public Overrides ReadOnly Property FeatureColumnName As String
        Get
            Return _FeatureColumnName
        End Get
    End Property
    Dim _LayerPropertiesText As String
    Public Overrides ReadOnly Property LayerPropertiesText As String
        Get
            Return _LayerPropertiesText
        End Get
    End Property
    Dim _RefreshOnNodeSelection As Boolean
    Public Overrides ReadOnly Property RefreshOnNodeSelection As Boolean
        Get
            Return _RefreshOnNodeSelection
        End Get
    End Property
    ''' <summary>
    ''' Unlike the read-only flags, SimpleFeatureTypeName, SourceFilename and SurfaceFill can be set
    ''' after construction, so they may drift from the source layer's values.
    ''' </summary>
    Dim _SimpleFeatureTypeName As String
    Public Overrides Property SimpleFeatureTypeName As String
        Get
            Return _SimpleFeatureTypeName
        End Get
        Set(value As String)
            _SimpleFeatureTypeName = value
        End Set
    End Property
    Dim _SourceFilename As String
    Public Overrides Property SourceFilename As String
        Get
            Return _SourceFilename
        End Get
        Set(value As String)
            _SourceFilename = value
        End Set
    End Property
    Dim _SurfaceFill As ISurfaceFill
    Public Overrides Property SurfaceFill As ISurfaceFill
        Get
            Return _SurfaceFill
        End Get
        Set(value As ISurfaceFill)
            _SurfaceFill = value
        End Set
    End Property
    Dim _UsesSurfaceFill As Boolean
    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property
    Dim _UsesBrush As Boolean
    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return _UsesBrush
        End Get
    End Property
    Dim _UsesPen As Boolean
    Public Overrides ReadOnly Property UsesPen As Boolean
        Get
            Return _UsesPen
        End Get
    End Property
    Dim _UsesPointSymbol As Boolean
    Public Overrides ReadOnly Property UsesPointSymbol As Boolean
        Get
            Return _UsesPointSymbol
        End Get
    End Property
    ''' <summary>
    ''' Nothing when the constructor received no predicate.
    ''' </summary>
    Dim _FeatureRowFilter As Predicate(Of DataRow)
    Public Overrides ReadOnly Property FeatureRowFilter As Predicate(Of DataRow)
        Get
            Return _FeatureRowFilter
        End Get
    End Property

    ''' <summary>
    ''' ComputeExtent runs on every read, before the base value is returned, rather than once.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            ComputeExtent()
            Return MyBase.Extent
        End Get
    End Property

#End Region
End Class
