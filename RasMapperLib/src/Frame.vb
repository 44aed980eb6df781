''' <summary>
''' Holds one map view's raster grid and its layered bitmaps, and combines the layers into a cached
''' snapshot. Assign resizes the shared raster and passes each bitmap to the raster's size check. It
''' also clears the pan offset, the wheel rectangles and the snapshot flag, so the snapshot is
''' rebuilt on its next use. EnsureSnapshotValid rebuilds the snapshot from this frame's layers and
''' those of an optional insert frame. Callers mark it stale through InvalidateSnapshot after
''' drawing into the layers.
''' </summary>
Public Class Frame
    Implements IDisposable

    Public Plot As Plot

    ''' <summary>
    ''' Zero-sized rectangle that marks "no wheel in progress" for SourceRectangle and
    ''' DestRectangle; IsWheeling compares against it by value.
    ''' </summary>
    Private Shared EmptyBox As New Rectangle(0, 0, 0, 0)

    Public BitmapBase As Bitmap

    Public Bitmap2ndLevel As Bitmap
    Public BitmapOverlay As Bitmap
    ''' <summary>
    ''' Optional second frame whose base and second-level layers are stacked into this frame's
    ''' snapshot; a stale snapshot flag on it also forces a rebuild here.
    ''' </summary>
    Public InsertFrame As Frame
    Public Raster As RasterM
    Private _rasterSet As Boolean

    Public BitmapSnapshot As Bitmap
    Private _snapshotValid As Boolean

    'Render offset for panning
    Public RenderDX As Integer
    Public RenderDY As Integer

    'Source/Dest rectangles for wheeling
    Public SourceRectangle As Rectangle = EmptyBox
    Public DestRectangle As Rectangle = EmptyBox

    Public ReadOnly Property SnapshotValid() As Boolean
        Get
            Return _snapshotValid
        End Get
    End Property

    Public ReadOnly Property Width() As Integer
        Get
            Return Raster.Cols
        End Get
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Return Raster.Rows
        End Get
    End Property

    Public ReadOnly Property IsPanning() As Boolean
        Get
            Return RenderDX <> 0 OrElse RenderDY <> 0
        End Get
    End Property

    Public ReadOnly Property IsWheeling() As Boolean
        Get
            ' Both rectangles must be non-empty, so setting only one still reports no wheel.
            Return (SourceRectangle <> EmptyBox AndAlso DestRectangle <> EmptyBox)
        End Get
    End Property

    Public ReadOnly Property RasterSet() As Boolean
        Get
            Return _rasterSet
        End Get
    End Property

    Public Sub New()
        Raster = New RasterM()
        ' The plot is built over the same raster instance that both Assign overloads change in
        ' place.
        Me.Plot = New Plot(Raster)
        _rasterSet = False
    End Sub

    Public Sub Assign(ByVal rows As Integer, ByVal cols As Integer, ByVal ext As Extent)
        Raster.Assign(rows, cols, ext)
        RefreshData()
    End Sub

    Public Sub Assign(ByVal rast As RasterM)
        Raster.Assign(rast)
        RefreshData()
    End Sub

    Public Sub Unassign()
        ' Shrinks the raster to 0 by 0 with a zero extent; the bitmaps, offsets and snapshot flag
        ' are left unchanged.
        Raster.Assign(0, 0, New Extent(0, 0, 0, 0))
        _rasterSet = False
    End Sub

    Private Sub RefreshData()
        EnsureBitmaps()

        'Assume the customer wants to view the current frame at a different zoom level, with an actual rendering happening
        'in the very near future, so should reset all the image offsets, and invalidate the back in-memory snapshot
        RenderDX = 0
        RenderDY = 0
        SourceRectangle = EmptyBox
        DestRectangle = EmptyBox

        _snapshotValid = False
        _rasterSet = True
    End Sub

    ''' <summary>
    ''' BitmapOverlay is sized here along with the others, but ComputeSnapshot never draws it.
    ''' </summary>
    Private Sub EnsureBitmaps()
        Raster.EnsureBitmapSize(BitmapBase)
        Raster.EnsureBitmapSize(Bitmap2ndLevel)
        Raster.EnsureBitmapSize(BitmapOverlay)

        Raster.EnsureBitmapSize(BitmapSnapshot)
    End Sub

    Public Sub InvalidateSnapshot()
        _snapshotValid = False
    End Sub

    ''' <summary>
    ''' Because ComputeSnapshot marks only this frame valid, a stale insert frame makes every call
    ''' rebuild until that frame's own flag turns true.
    ''' </summary>
    Public Sub EnsureSnapshotValid()
        'overrides whether the frame knows that the insert frame has been drawn
        If _snapshotValid = False Then
            ComputeSnapshot()
        ElseIf Not InsertFrame Is Nothing AndAlso InsertFrame.SnapshotValid = False Then
            'Sometimes the insert frame is updated but the base frame isn't.  Need to redraw in this case
            ComputeSnapshot()
        End If
    End Sub

    Private Sub ComputeSnapshot()
        ' Layers are drawn unscaled at the origin, each over the last: white, base, insert base,
        ' second level, insert second level.
        Using g = Graphics.FromImage(BitmapSnapshot)
            g.Clear(Color.White)
            g.DrawImageUnscaled(BitmapBase, 0, 0)
            If Not InsertFrame Is Nothing AndAlso Not InsertFrame.BitmapBase Is Nothing Then
                g.DrawImageUnscaled(InsertFrame.BitmapBase, 0, 0)
            End If
            g.DrawImageUnscaled(Bitmap2ndLevel, 0, 0)
            If Not InsertFrame Is Nothing AndAlso Not InsertFrame.Bitmap2ndLevel Is Nothing Then
                g.DrawImageUnscaled(InsertFrame.Bitmap2ndLevel, 0, 0)
            End If
        End Using
        _snapshotValid = True
    End Sub

    Public Function DeviceAspectRatio() As Double
        ' Uses floating division, so a raster 300 high and 400 wide gives 0.75 even if both sizes
        ' are integers.
        Return Raster.Height / Raster.Width
    End Function

    Private disposedValue As Boolean 'To detect redundant calls 

    'IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If Not BitmapBase Is Nothing Then
                BitmapBase.Dispose()
            End If

            If Not Me.Bitmap2ndLevel Is Nothing Then
                Bitmap2ndLevel.Dispose()
            End If

            If Not Me.BitmapOverlay Is Nothing Then
                BitmapOverlay.Dispose()
            End If

            If Not BitmapSnapshot Is Nothing Then
                BitmapSnapshot.Dispose()
            End If
        End If

        ' Set outside the check, so repeated Dispose calls release each bitmap only once; the
        ' disposing argument does not change what is released.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
