' Draws a small coverage map into the picture box: a user-chosen extent, the product geometries,
' and an optional backdrop that is either a RAS geometry or a shapefile. A shared instance is
' reused while its form stays open. Callers set layers through the setter methods, then call
' UpdatePBMapImage, which renders on a background task and hands the finished bitmap to the UI
' thread. Each backdrop setter that succeeds clears the other backdrop choices. The output size
' comes from the picture box's size at construction, not its current size.
Imports RasMapperLib.Mapping
Imports RasMapperLib.ParticleTracking
Imports System.Drawing
Imports System.Threading.Tasks

Public Class WebTerrainProductCoverage

    ''' <summary>
    ''' Captured once in the constructor; the replot reads only the width and height, which set the
    ''' raster and bitmap size.
    ''' </summary>
    Private _PBMapOriginalWidth As Integer
    Private _PBMapOriginalHeight As Integer
    Private _PBMapOriginalPositionX As Integer
    Private _PBMapOriginalPositionY As Integer
    Private _userExtentLayer As FeatureLayer
    Private _productGeometriesCheckedLayer As FeatureLayer
    Private _productGeometriesSelectionLayer As FeatureLayer
    ''' <summary>
    ''' Set by UpdatePBMapImage when a replot is already running; the running task reads and clears
    ''' it under _replotLock.
    ''' </summary>
    Private _replotRequestedWhileReplotting As Boolean = False
    Private _replotTask As Task
    Private ReadOnly _replotLock As New Object

    Private _geom As RASGeometry
    Private _shpLayer As FeatureLayer
    Private _plotAll As Boolean

    Private Shared _singleton As WebTerrainProductCoverage

    ''' <summary>
    ''' A new instance is made when none exists or the form has been closed, because a closed form
    ''' cannot be shown again.
    ''' </summary>
    Public Shared Function ShowWebTerrainProductCoverage() As WebTerrainProductCoverage
        If _singleton Is Nothing OrElse Not IsCoverageMapOpen() Then
            _singleton = New WebTerrainProductCoverage
        End If
        If Not IsCoverageMapOpen() Then _singleton.Show()
        Return _singleton
    End Function

    ''' <summary>
    ''' Private, so instances come only from ShowWebTerrainProductCoverage.
    ''' </summary>
    Private Sub New()
        '   This call is required by the Windows Form Designer.
        InitializeComponent()

        '  Get starting size and location for MapForm so we can restore to its original screen position later if desired.
        _PBMapOriginalWidth = Me.pbMap.Size.Width
        _PBMapOriginalHeight = Me.pbMap.Size.Height
        _PBMapOriginalPositionX = Me.pbMap.Location.X
        _PBMapOriginalPositionY = Me.pbMap.Location.Y

    End Sub

    ''' <summary>
    ''' Returns True only when exactly one form of this type is open; with zero or two open it
    ''' returns False.
    ''' </summary>
    Public Shared Function IsCoverageMapOpen() As Boolean
        With Application.OpenForms
            Dim coverageform = From form As WebTerrainProductCoverage In .OfType(Of WebTerrainProductCoverage)()
            Return coverageform.Count = 1
        End With
    End Function

    Public Sub UpdatePBMapImage()
        ' At most one replot runs at a time. Requests made during a run are collapsed into a
        ' single extra replot after it finishes, so a burst of changes during one run costs at most one extra redraw.
        SyncLock _replotLock
            If _replotTask Is Nothing OrElse _replotTask.IsCompleted Then
                _replotTask = Task.Run(New Action(Sub()
                                                        Do
                                                            Call ReplotTaskInternal()
                                                            ' The task checks the flag and clears _replotTask
                                                            ' under the same lock the callers use. A caller that
                                                            ' arrives just before the task exits either sees a
                                                            ' live task and sets the flag, so the loop runs
                                                            ' again, or sees Nothing and starts a new task.
                                                            SyncLock _replotLock
                                                                If Not _replotRequestedWhileReplotting Then
                                                                    _replotTask = Nothing
                                                                    Exit Do
                                                                End If
                                                                _replotRequestedWhileReplotting = False
                                                            End SyncLock
                                                        Loop
                                                    End Sub))
            Else
                _replotRequestedWhileReplotting = True
            End If
        End SyncLock
    End Sub

    Private Sub ReplotTaskInternal()

        ' With no user extent nothing is drawn, and the previous image stays.
        If _userExtentLayer IsNot Nothing Then
            Dim displayEnv = _userExtentLayer.Extent
            Dim productEnv As Extent = Nothing
            If _productGeometriesCheckedLayer IsNot Nothing Then productEnv = _productGeometriesCheckedLayer.Extent
            displayEnv = Extent.Union(displayEnv, productEnv)
            displayEnv = displayEnv.Ratio(1.2)
            '  Figure out reference output image height and width.
            Dim height As Double = _PBMapOriginalHeight
            Dim width As Double = _PBMapOriginalWidth
            ' A zero-sized picture box skips rendering entirely.
            If height <> 0 AndAlso width <> 0 Then
                ' RasterM takes rows (height) first and then columns, while Bitmap takes columns
                ' (width) first; for example, 300 high by 400 wide gives Bitmap(400, 300).
                Dim refCoverageMap As New RasterM(CInt(height), CInt(width), displayEnv)
                Dim bmp As New Bitmap(refCoverageMap.Cols, refCoverageMap.Rows)
                Dim CoverageMapPlot As New Plot(refCoverageMap)
                ' Layers are drawn in order, with the backdrop first, then the user extent, then
                ' the products, so later layers paint over earlier ones.
                Using g = IGraphics.FromImage(bmp)
                    If _shpLayer IsNot Nothing Then
                        _shpLayer.PlotLayer(CoverageMapPlot, g)
                    End If
                    If _geom IsNot Nothing Then
                        _geom.D2FlowArea.PlotLayer(CoverageMapPlot, g)
                        _geom.StorageArea.PlotLayer(CoverageMapPlot, g)
                        _geom.River.PlotLayer(CoverageMapPlot, g)
                        _geom.XS.PlotLayer(CoverageMapPlot, g)
                    End If
                    If _plotAll Then
                        Dim rasMapper = SharedData.RasMapper
                    End If
                    _userExtentLayer.PlotLayer(CoverageMapPlot, g)
                    If _productGeometriesCheckedLayer IsNot Nothing OrElse _productGeometriesSelectionLayer IsNot Nothing Then
                        ' The checked layer contributes only its selected features, while the
                        ' selection layer is drawn whole.
                        If _productGeometriesCheckedLayer IsNot Nothing Then _productGeometriesCheckedLayer.PlotSelectedFeatures(CoverageMapPlot, g)
                        If _productGeometriesSelectionLayer IsNot Nothing Then _productGeometriesSelectionLayer.PlotLayer(CoverageMapPlot, g)
                    End If
                    ' Invoke runs the swap on the UI thread and blocks this task until it
                    ' finishes. The old image is disposed only after the new one is assigned, so
                    ' the picture box never holds a disposed image.
                    Invoke(Sub()
                               Dim oldImage = Me.pbMap.Image
                               Me.pbMap.Image = bmp
                               If oldImage IsNot Nothing Then oldImage.Dispose()
                           End Sub)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setters only store references; the map changes only after UpdatePBMapImage is called.
    ''' </summary>
    Public Sub UserDesiredExtentChanged(userDefinedFeatLayer As FeatureLayer)
        _userExtentLayer = userDefinedFeatLayer
    End Sub

    Public Sub ProductGeometryChanged(productGeometriesCheckedLayer As FeatureLayer, productGeometriesSelectionLayer As FeatureLayer)
        _productGeometriesCheckedLayer = productGeometriesCheckedLayer
        _productGeometriesSelectionLayer = productGeometriesSelectionLayer
    End Sub

    ''' <summary>
    ''' Reloads the geometry from its source file instead of keeping the passed object, then checks
    ''' the whole node tree so every sublayer plots.
    ''' </summary>
    Public Sub SetPlotGeometry(geom As RASGeometry)
        _geom = New RASGeometry(geom.SourceFilename)
        _geom.CheckAllTheWayUp()
        Dim lowerNodes = _geom.AllLowerNodes()
        For Each node In lowerNodes
            node.Checked = True
        Next
        _plotAll = False
        _shpLayer = Nothing
    End Sub

    Public Sub SetPlotShapefile(shapefilename As String)
        ' Only the first layer loaded from the file is used. If it is missing or not a feature
        ' layer, the previous backdrop settings are left unchanged.
        Dim lyr As Layer = Layer.FromFiles(New String() {shapefilename}).FirstOrDefault()
        If lyr IsNot Nothing AndAlso TypeOf lyr Is FeatureLayer Then
            _shpLayer = DirectCast(lyr, FeatureLayer)
            _geom = Nothing
            _plotAll = False
        End If
    End Sub

    Public Sub SetPlotCurrentRASMapperView()
        _plotAll = True
        _geom = Nothing
        _shpLayer = Nothing
    End Sub

    Public Sub SetPlotNothing()
        _plotAll = False
        _geom = Nothing
        _shpLayer = Nothing
    End Sub

    Private Sub btnClose_Click(sender As System.Object, e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub WebTerrainProductCoverage_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Marks every key press as handled.
        e.Handled = True
    End Sub
End Class
