' Drives two velocity displays for a results layer: a cached bitmap of arrows drawn on a regular
' pixel grid, and a particle animation rendered on a BackgroundWorker. SetVelocityLayer must run
' first, because EnsurePreconditions throws without it; it captures the map raster and sizes the
' particle bitmap to it. StartParticleTracing builds a TracerField from the layer's velocities and
' starts the worker. Each finished frame is handed to the map and the worker is restarted, so the
' loop continues until StopParticleTracing sets the exit flag. Setters clamp values to the Min/Max
' constants and queue changes into the live field, while arrow settings mark the cached arrow
' bitmap stale.
Imports ParticleTracking

''' <summary>
''' Takes a layer and initializes the world-definition... Gives back the static arrow bitmap.
''' </summary>
Public Class VelocityController
    'Particle adjustments
    Public Const ParticleMaxDensity As Single = 20.0!
    ''' <summary>
    ''' SetIfAllowed clamps to these bounds rather than rejecting values: a density of 50 is stored
    ''' as 20, and 0.05 is stored as 0.1.
    ''' </summary>
    Public Const ParticleMinDensity As Single = 0.1!
    Public Const ParticleMaxTimestep As Single = 100.0!
    Public Const ParticleMinTimestep As Single = 0.1!
    Public Const ParticleMaxRadius As Single = 2.0!
    Public Const ParticleMinRadius As Single = 0.3!
    Public Const ParticleMaxLifetime As Integer = 300
    Public Const ParticleMinLifetime As Integer = 10
    ''' <summary>
    ''' SetParticleMethodology ignores a method outside these bounds.
    ''' </summary>
    Public Const ParticleMinMethod As Integer = 1
    ''' <summary>
    ''' These bounds match the two values of VelocityMethodology.
    ''' </summary>
    Public Const ParticleMaxMethod As Integer = 2


    ''' <summary>
    ''' The VelocityInterval setter assigns its value as given and does not check these bounds.
    ''' </summary>
    Public Const VelocityIntervalMinimum As Integer = 8
    Public Const VelocityIntervalMaximum As Integer = 64

    'Constant arrow display
    Const ArrowPenWidth As Single = 1.5
    ''' <summary>
    ''' This pen is Shared, so SetArrowColor on any instance replaces the pen that every instance
    ''' draws with.
    ''' </summary>
    Private Shared _arrowPen As New System.Drawing.Pen(Drawing.Brushes.Black, ArrowPenWidth)

    Public Property ParticleField As ParticleTracking.TracerField
    Public Property IsAnimating As Boolean = False
    ''' <summary>
    ''' One worker is created in the constructor and reused for every frame; DoWork renders a frame
    ''' and RunWorkerCompleted decides whether to start the next one.
    ''' </summary>
    Private _bwParticleRenderer As System.ComponentModel.BackgroundWorker


    'Particle adjustments
    Private _particleDensity As Single = ArrowPenWidth
    Private _particleTimestep As Single = 1.0F
    Private _particleLineRadius As Single = 0.75
    Private _particleLifetime As Single = ParticleMaxTimestep
    Private _particleMethod As Integer = 2
    ''' <summary>
    ''' DoWork replaces this bitmap on each frame and disposes the previous one first.
    ''' </summary>
    Private _particleBitmap As Bitmap
    ' Particle colour, white as the particle field starts; speed relative to zoom is off there too.
    Private _particleRed As Byte = 255
    Private _particleGreen As Byte = 255
    Private _particleBlue As Byte = 255
    Private _timestepRelativeToZoom As Boolean = False

    'Constant Arrow adjustments
    Private _velocityUseInterval As Boolean = True
    ''' <summary>
    ''' Arrows are placed every this many pixels in both directions, starting half an interval in
    ''' from the edge.
    ''' </summary>
    Private _velocityInterval As Integer = 32
    Public Property VelocityInterval As Integer
        Get
            Return _velocityInterval
        End Get
        Set(value As Integer)
            _velocityInterval = value
            ' Forces the next GetStaticArrowBitmap call to redraw, even when raster, layer and
            ' profile are unchanged.
            _staticInvalid = True
        End Set
    End Property

    ''' <summary>
    ''' Arrows are drawn on a regular pixel interval only while this is True.
    ''' </summary>
    Public Property VelocityUseInterval As Boolean
        Get
            Return _velocityUseInterval
        End Get
        Set(value As Boolean)
            _velocityUseInterval = value
            _staticInvalid = True
        End Set
    End Property

    ''' <summary>
    ''' This flag and the three fields after it form the cache key that StaticBitmapUpToDate
    ''' compares against.
    ''' </summary>
    Private _staticInvalid As Boolean = False
    Private _staticBitmap As Bitmap
    Private _staticRasterM As RasterM
    Private _staticProfileName As String
    Private _staticLayer As RasMapperLib.RASResultsMap

    ''' <summary>
    ''' The dimensions of this raster define the particle bitmap and the particle field.
    ''' </summary>
    Private _particleRasterM As RasMapperLib.RasterM = Nothing
    ''' <summary>
    ''' Set when the raster changes while a frame is rendering; ParticleRenderCompleted then resizes
    ''' the bitmap and rebuilds the field.
    ''' </summary>
    Private _frameInvalid As Boolean = False
    Private _exitRequested As Boolean = False
    Private frmVelocitySettings As ParticleTrackingParameters = Nothing
    Public Property ActiveLayer As RasMapperLib.RASResultsMap = Nothing

#Region "Basic Plumbing"
    Public Sub New()
        _bwParticleRenderer = New System.ComponentModel.BackgroundWorker
        AddHandler _bwParticleRenderer.DoWork, AddressOf ParticleRenderDoWork
        AddHandler _bwParticleRenderer.RunWorkerCompleted, AddressOf ParticleRenderCompleted
    End Sub
    ' Ras-dependent function to ensure that we're able to query velocities from that layer and ensure that the layer hasn't changed
    ' magically (invalid cached velocities).
    Public Sub SetVelocityLayer(res As RASResultsMap)
        Me.ActiveLayer = res
        _particleRasterM = New RasMapperLib.RasterM(SharedData.RasMapper.Raster)
        ' While the worker is busy it writes _particleBitmap, so a resize here is deferred through
        ' _frameInvalid instead of replacing the bitmap under it.
        If _bwParticleRenderer.IsBusy Then
            _frameInvalid = True
        Else
            ' An empty raster leaves the bitmap as it is.
            If _particleRasterM.Rows > 0 AndAlso _particleRasterM.Cols > 0 Then
                EnsureBitmapSize(_particleBitmap, _particleRasterM)
            End If
        End If
    End Sub

    Public Sub RefreshParams()
        SetVelocityLayer(_activeLayer)
    End Sub
    Public Sub StartParticleTracing()
        ' Throws if SetVelocityLayer has not been called yet.
        EnsurePreconditions()
        ' A second call while a frame is rendering or the animation is on does nothing.
        If _bwParticleRenderer.IsBusy = False AndAlso Me.IsAnimating = False Then
            Me.IsAnimating = True
            _exitRequested = False
            _frameInvalid = False
            ' The field's dimensions are read from the bitmap sized in SetVelocityLayer. A False
            ' return turns the animation off again without starting the worker.
            If Me.RefreshParticleField Then
                _bwParticleRenderer.RunWorkerAsync()
            Else
                Me.IsAnimating = False
            End If
        End If
    End Sub
    Public Sub EnsurePreconditions()
        If Me._particleRasterM Is Nothing OrElse ActiveLayer Is Nothing Then
            Throw New Exception("Need to call SetVelocityLayer")
        End If
    End Sub
    Private Sub EnsureBitmapSize(ByRef bmp As Bitmap, raster As RasMapperLib.RasterM)
        If (bmp Is Nothing) Then
            ' A bitmap that already has the right size is reused without being cleared. The
            ' parameter is ByRef, so the caller's field receives the new bitmap.
            bmp = New Bitmap(raster.Cols, raster.Rows)
        ElseIf bmp.Width <> raster.Cols OrElse bmp.Height <> raster.Rows Then
            bmp.Dispose()
            bmp = New Bitmap(raster.Cols, raster.Rows)
        End If
    End Sub

    Public Sub ExitRequst()
        _exitRequested = True
    End Sub

    Public Sub StopParticleTracing()
        If _bwParticleRenderer.IsBusy Then
            ' just request the exit and let the completion of the thread/animation do all necessary exit cleanup
            _exitRequested = True
        Else
            Me.IsAnimating = False
        End If
    End Sub

    Private Sub ParticleRenderDoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        ' Runs on the worker thread; the previous frame is disposed before Update returns the next
        ' one.
        If _particleBitmap IsNot Nothing Then
            _particleBitmap.Dispose()
        End If
        If Me.ParticleField IsNot Nothing Then
            _particleBitmap = Me.ParticleField.Update()
        End If
    End Sub
    Private Sub ParticleRenderCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' The exit path applies any deferred resize, turns animation off and clears both flags. It
        ' returns without restarting the worker, which ends the loop.
        If _exitRequested Then
            ' Applies any deferred resize, then clears every flag so a later StartParticleTracing
            ' begins from a clean state.
            If _frameInvalid Then
                EnsureBitmapSize(_particleBitmap, _particleRasterM)
            End If
            Me.IsAnimating = False
            _exitRequested = False
            _frameInvalid = False
            Return
        End If

        ' When the raster changed or the map no longer accepts the current bitmap, the bitmap is
        ' resized and the field rebuilt. Rendering resumes only if that rebuild succeeds.
        If _frameInvalid OrElse (Not SharedData.RasMapper.AnimationBitmapIsValid(_particleRasterM)) Then
            _frameInvalid = False
            EnsureBitmapSize(_particleBitmap, _particleRasterM)
            If Me.RefreshParticleField() Then
                _bwParticleRenderer.RunWorkerAsync()
            End If
            Return
        End If

        ' Normal path: the map receives the frame, and the next frame starts at once.
        SharedData.RasMapper.RenderParticleOverlay(_particleBitmap)
        _bwParticleRenderer.RunWorkerAsync()
    End Sub

    Private Function StaticBitmapUpToDate(raster As RasMapperLib.RasterM, layer As RasMapperLib.RASResultsMap) As Boolean
        ' The cache counts only when raster geometry, layer and non-empty profile name all match
        ' and no setting has invalidated it.
        If _staticRasterM IsNot Nothing _
            AndAlso _staticRasterM.EqualRasterM(raster) _
            AndAlso _staticLayer.Equals(layer) _
            AndAlso Not String.IsNullOrEmpty(_staticProfileName) AndAlso _staticProfileName = layer.ProfileName _
            AndAlso (Not _staticInvalid) Then

            Return True
        End If
        Return False
    End Function

    Public Function GetStaticArrowBitmap(raster As RasMapperLib.RasterM) As Drawing.Bitmap
        ' Returns Nothing instead of throwing when there is no raster or no active layer.
        If raster Is Nothing OrElse ActiveLayer Is Nothing Then
            Return Nothing
        ElseIf StaticBitmapUpToDate(raster, ActiveLayer) Then
            Return _staticBitmap
        End If

        'Rebuild the bitmap
        _staticRasterM = New RasterM(raster)
        _staticLayer = ActiveLayer
        _staticProfileName = ActiveLayer.ProfileName
        EnsureBitmapSize(_staticBitmap, _staticRasterM)

        Using g As Graphics = System.Drawing.Graphics.FromImage(_staticBitmap)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' Alpha 0 clears to full transparency, so only the arrows show over the map.
            g.Clear(Color.FromArgb(0, Color.White)) 'Clear the existing rendering
            Dim staticBitmap_VX As Single() = Nothing
            Dim staticBitmap_VY As Single() = Nothing
            Dim staticBitmap_VMag As Single() = Nothing
            ' The three arrays are filled ByRef with one value per cell in row-major order; -9999
            ' marks a cell with no velocity.
            _staticLayer.GetCurrentVelocities(staticBitmap_VX, staticBitmap_VY, staticBitmap_VMag)
            'Constant velocity arrows draw per interval
            If _velocityUseInterval AndAlso staticBitmap_VX IsNot Nothing AndAlso staticBitmap_VY IsNot Nothing Then
                ' Starting at half the interval centres each arrow in its block; with interval 32,
                ' arrows sit at pixels 16, 48, 80 and so on.
                Dim interval As Integer = VelocityInterval \ 2
                Dim maxV As Single = Single.MinValue
                Dim count As Integer = staticBitmap_VMag.Length
                ' The maximum is found in parallel over blocks of 4000 cells; for example, 10,001
                ' cells give 3 blocks, and the last one stops after 2,001 cells.
                Dim blockCount As Integer = CInt(Math.Ceiling(count / 4000.0))
                Dim maxLock As New Object()
                'Find the maximum velocity magnitude in blocks of 4000 cells
                Parallel.For(0, blockCount, Sub(iter As Integer)
                                                Dim blockMax As Single = Single.MinValue
                                                For offset As Integer = 0 To 3999
                                                    Dim index As Integer = iter * 4000 + offset
                                                    If index >= count Then Exit For
                                                    If staticBitmap_VMag(index) > blockMax Then
                                                        blockMax = staticBitmap_VMag(index)
                                                    End If
                                                Next
                                                ' Each block finds its maximum without locking, and
                                                ' only merging it into the shared maximum takes the
                                                ' lock.
                                                SyncLock maxLock
                                                    If blockMax > maxV Then
                                                        maxV = blockMax
                                                    End If
                                                End SyncLock
                                            End Sub)

                'Ensure no divide by zero errors
                If maxV > 0 Then
                    ' Scales the fastest cell to span 90% of the interval. Example: interval 32
                    ' and maxV 4 give arrowScale 32/4·0.9·0.5 = 3.6, so vx = 4 gives an offset of
                    ' CInt(14.4) = 14 and an arrow 28 px long.
                    Dim arrowScale As Single = CSng(CSng(VelocityInterval / maxV * 0.9) * 0.5)
                    For y As Integer = interval To _staticRasterM.Rows - 1 Step VelocityInterval
                        For x As Integer = interval To _staticRasterM.Cols - 1 Step VelocityInterval
                            ' Index into the row-major velocity arrays for pixel (x, y).
                            Dim cell As Integer = y * _staticRasterM.Cols + x
                            If staticBitmap_VX(cell) <> -9999 AndAlso staticBitmap_VY(cell) <> -9999 Then
                                Dim xOffset As Integer = CInt(staticBitmap_VX(cell) * arrowScale)
                                Dim yOffset As Integer = CInt(staticBitmap_VY(cell) * arrowScale)
                                ' The arrow is centred on the cell. The Y offset is negated
                                ' because bitmap rows grow downward, so a positive vy draws
                                ' upward.
                                Dim startPoint As System.Drawing.Point = New System.Drawing.Point(x - xOffset, y + yOffset)
                                Dim endPoint As System.Drawing.Point = New System.Drawing.Point(x + xOffset, y - yOffset)
                                Utility.Drawing.DrawArrowPixel(g, _arrowPen, startPoint, endPoint)
                            End If
                        Next
                    Next
                End If
            End If
        End Using
        ' Cleared only after a full redraw, so an early return above leaves the cache stale.
        _staticInvalid = False
        Return _staticBitmap
    End Function
    Public Function GetArrowBrush() As Drawing.Brush
        Return _arrowPen.Brush
    End Function

    Public Sub LaunchOrShowVelocitySettingsMenu()
        'Velocity based options
        If frmVelocitySettings Is Nothing Then
            frmVelocitySettings = New ParticleTrackingParameters(SharedData.RasMapper)
            frmVelocitySettings.LoadValues(Me)
            frmVelocitySettings.Show()
        Else
            frmVelocitySettings.BringToFront()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Controller should call this on close of forms or unloading resources.
    ''' </summary>
    Public Sub Close()
        If frmVelocitySettings IsNot Nothing Then
            frmVelocitySettings.Close()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the particle field from the active layer's current velocities.
    ''' </summary>
    ''' <returns>False if the velocities are missing or don't match the bitmap size.</returns>
    Public Function RefreshParticleField() As Boolean
        ' The wait cursor is restored when the Using block ends, including on both early False
        ' returns.
        Using New WaitCursor(SharedData.RasMapper)
            Dim width As Integer = Me._particleBitmap.Width
            Dim height As Integer = Me._particleBitmap.Height

            Dim liveVX As Single() = Nothing
            Dim liveVY As Single() = Nothing
            ' Only the X and Y components are used; the magnitude array is ignored.
            With ActiveLayer
                Dim snapshotVMag As Single() = Nothing
                .GetCurrentVelocities(liveVX, liveVY, snapshotVMag)
            End With

            If liveVX Is Nothing OrElse liveVY Is Nothing Then
                'no velocity component
                Return False
            End If

            Dim cellCount As Integer = width * height
            ' Example: an 800×600 bitmap needs exactly 480,000 values in each component array.
            If liveVX.Length <> cellCount OrElse liveVY.Length <> cellCount Then
                'velocities must cover every cell of the bitmap
                Return False 'bail without progressing
            End If

            ' Converts the flat arrays to a [row, column] grid, turning -9999 cells into
            ' NullVelocity.
            Dim snapshot(height - 1, width - 1) As Vector2D
            For iY As Integer = 0 To height - 1
                For iX As Integer = 0 To width - 1
                    Dim i As Integer = iY * width + iX
                    If liveVX(i) = -9999 OrElse liveVY(i) = -9999 Then
                        snapshot(iY, iX) = Vector2D.NullVelocity
                    Else
                        snapshot(iY, iX) = New Vector2D(liveVX(i), liveVY(i))
                    End If
                Next
            Next

            Dim flowFieldBounds As BoundingBox
            With _particleRasterM
                flowFieldBounds = New BoundingBox(CSng(.MaxY), CSng(.MinY), CSng(.MinX), CSng(.MaxX))
            End With
            Dim staticVectorField As New ArrayStaticVelocityField(snapshot, flowFieldBounds)
            ' Each rebuild replaces the previous field. The current settings are queued into the
            ' new field below, so user changes survive a rebuild.
            ParticleField = New TracerField(width, height, flowFieldBounds, staticVectorField, 1, False)

            With ParticleField
                'Field specific settings
                .QueueDensityUpdate(_particleDensity)
                .QueueMethodUpdate(_particleMethod)
                .QueueParticleLifetimeUpdate(CInt(_particleLifetime))
                .QueueRadiusUpdate(_particleLineRadius)
                .QueueTimestepUpdate(_particleTimestep)
                .QueueColorUpdate(_particleRed, _particleGreen, _particleBlue)
                .QueueTimestepRelativeToZoomUpdate(_timestepRelativeToZoom)
            End With
        End Using

        Return True
    End Function

    Public Sub SettingsFormClosed()
        frmVelocitySettings = Nothing
    End Sub

    Private Sub DebugExportToVXVY(v As Vector2D(,))
    End Sub

    ''' <summary>
    ''' Safely set a value if necessary
    ''' </summary>
    ''' <param name="val"></param>
    ''' <param name="minAllowable"></param>
    ''' <param name="maxAllowable"></param>
    ''' <param name="setThisValue"></param>
    ''' <param name="executeIfChanged"></param>
    Private Sub SetIfAllowed(val As Single, minAllowable As Single, maxAllowable As Single, ByRef setThisValue As Single, Optional executeIfChanged As Action(Of Single) = Nothing)
        ' A NaN input is ignored. Otherwise the value is clamped and stored, and the callback runs
        ' only when a field exists and the stored value changed. Example: a radius of 3.0 is
        ' stored as 2.0, and if it was already 2.0 nothing is queued.
        If Not Single.IsNaN(val) Then
            Dim oldValue = setThisValue
            If val < minAllowable Then
                setThisValue = minAllowable
            ElseIf val > maxAllowable Then
                setThisValue = maxAllowable
            Else
                setThisValue = val
            End If
            If Me.ParticleField IsNot Nothing Then
                If executeIfChanged IsNot Nothing Then
                    If oldValue <> setThisValue Then
                        executeIfChanged.Invoke(setThisValue)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Safely set a value if necessary... if the particle field is active (making changes that do not track invalidation through the class)
    ''' </summary>
    ''' <param name="val"></param>
    ''' <param name="minAllowable"></param>
    ''' <param name="maxAllowable"></param>
    ''' <param name="setThisValue"></param>
    ''' <param name="executeIfChanged"></param>
    Private Sub SetIfAllowed(val As Integer, minAllowable As Integer, maxAllowable As Integer, ByRef setThisValue As Integer, executeIfChanged As Action(Of Integer))
        ' Same clamping as the Single overload, without the NaN check.
        Dim oldValue As Integer = setThisValue
        If val < minAllowable Then
            setThisValue = minAllowable
        ElseIf val > maxAllowable Then
            setThisValue = maxAllowable
        Else
            setThisValue = val
        End If
        If Me.ParticleField IsNot Nothing Then
            If executeIfChanged IsNot Nothing Then
                If oldValue <> setThisValue Then
                    executeIfChanged.Invoke(setThisValue)
                End If
            End If
        End If
    End Sub

#Region "Particle and Arrow Settings accessors"
    Public Sub SetParticleWidth(val As Single)
        If Me.ParticleField IsNot Nothing Then
            ' The callback is bound to the field that exists at the time of the call.
            SetIfAllowed(val, ParticleMinRadius, ParticleMaxRadius, Me._particleLineRadius, AddressOf Me.ParticleField.QueueRadiusUpdate)
        Else
            SetIfAllowed(val, ParticleMinRadius, ParticleMaxRadius, Me._particleLineRadius, Nothing)
        End If
        ' Refreshes the open form so it shows the clamped value rather than what was typed.
        If Me.frmVelocitySettings IsNot Nothing Then Me.frmVelocitySettings.RefreshSettingsFromPlot()
    End Sub
    Public Function GetParticleWidth() As Single
        Return Me._particleLineRadius
    End Function
    Public Sub SetParticleDensity(val As Single)
        If Me.ParticleField IsNot Nothing Then
            SetIfAllowed(val, ParticleMinDensity, ParticleMaxDensity, Me._particleDensity, AddressOf Me.ParticleField.QueueDensityUpdate)
        Else
            SetIfAllowed(val, ParticleMinDensity, ParticleMaxDensity, Me._particleDensity, Nothing)
        End If
        If Me.frmVelocitySettings IsNot Nothing Then Me.frmVelocitySettings.RefreshSettingsFromPlot()
    End Sub
    Public Function GetParticleDensity() As Single
        Return Me._particleDensity
    End Function

    Public Sub SetParticleTimestep(val As Single)
        If Me.ParticleField IsNot Nothing Then
            SetIfAllowed(val, ParticleMinTimestep, ParticleMaxTimestep, Me._particleTimestep, AddressOf Me.ParticleField.QueueTimestepUpdate)
        Else
            SetIfAllowed(val, ParticleMinTimestep, ParticleMaxTimestep, Me._particleTimestep, Nothing)
        End If
        If Me.frmVelocitySettings IsNot Nothing Then Me.frmVelocitySettings.RefreshSettingsFromPlot()
    End Sub
    Public Function GetParticleTimestep() As Single
        Return Me._particleTimestep
    End Function

    Public Sub SetParticleLifetime(s As String)
        Dim particleLifetimeInt As Integer
        ' Text that does not parse as an integer is ignored.
        If Integer.TryParse(s, particleLifetimeInt) Then
            SetParticleLifetime(particleLifetimeInt)
        End If
    End Sub
    Public Function GetParticleLifetime() As Single
        Return Me._particleLifetime
    End Function
    Public Sub SetParticleLifetime(val As Integer)
        If Me.ParticleField IsNot Nothing Then
            SetIfAllowed(val, ParticleMinLifetime, ParticleMaxLifetime, Me._particleLifetime, AddressOf Me.ParticleField.QueueParticleLifetimeUpdate)
        Else
            SetIfAllowed(val, ParticleMinLifetime, ParticleMaxLifetime, Me._particleLifetime, Nothing)
        End If
        If Me.frmVelocitySettings IsNot Nothing Then Me.frmVelocitySettings.RefreshSettingsFromPlot()
    End Sub
    Public Function GetParticleMethodology() As Integer
        Return _particleMethod
    End Function
    Public Sub SetParticleMethodology(method As Integer)
        ' Unlike the other setters, an out-of-range method is dropped rather than clamped.
        If method < ParticleMinMethod OrElse method > ParticleMaxMethod Then Return
        _particleMethod = method
        If Me.ParticleField IsNot Nothing Then
            Me.ParticleField.QueueMethodUpdate(_particleMethod)
        End If
        If Me.frmVelocitySettings IsNot Nothing Then Me.frmVelocitySettings.RefreshSettingsFromPlot()
    End Sub
    Public Function GetRedValue() As Byte
        Return _particleRed
    End Function
    Public Sub SetRedValue(val As Byte)
        _particleRed = val
        ' Byte already limits the value to 0–255, so no clamping is needed, and the colour setters
        ' do not refresh the settings form.
        Me.ParticleField?.QueueRedUpdate(val)
    End Sub
    Public Function GetGreenValue() As Byte
        Return _particleGreen
    End Function
    Public Sub SetGreenValue(val As Byte)
        _particleGreen = val
        Me.ParticleField?.QueueGreenUpdate(val)
    End Sub
    Public Function GetBlueValue() As Byte
        Return _particleBlue
    End Function
    Public Sub SetBlueValue(val As Byte)
        _particleBlue = val
        Me.ParticleField?.QueueBlueUpdate(val)
    End Sub
    Public Function GetWhetherSpeedIsRelativeToZoom() As Boolean
        Return _timestepRelativeToZoom
    End Function
    ''' <summary>
    ''' When on, the particle time step scales with the map zoom.
    ''' </summary>
    Public Sub SetTimestepRelativeToZoom(value As Boolean)
        _timestepRelativeToZoom = value
        Me.ParticleField?.QueueTimestepRelativeToZoomUpdate(value)
    End Sub
    Public Sub SetArrowColor(color As System.Drawing.Color)
        Using brushColor As New System.Drawing.SolidBrush(color)
            Me.SetArrowColor(brushColor)
        End Using
    End Sub
    Public Sub SetArrowColor(brush As System.Drawing.Brush)
        ' create a new pen with the given brush and redraw the arrows
        Dim oldPen As System.Drawing.Pen = _arrowPen
        ' The pen is replaced before the old one is disposed, and the arrow cache is marked stale
        ' so the next request draws with the new colour.
        Me._arrowPen = New System.Drawing.Pen(brush, ArrowPenWidth)
        If oldPen IsNot Nothing Then oldPen.Dispose()
        Me._staticInvalid = True
    End Sub
#End Region


End Class

''' <summary>
''' How particle tracks are drawn (VelocityController particle methodology 1 or 2).
''' </summary>
Public Enum VelocityMethodology
    ''' <summary>
    ''' These values are the particle methodology codes that SetParticleMethodology accepts.
    ''' </summary>
    Triangles = 1
    LinearInterpolation = 2
End Enum
