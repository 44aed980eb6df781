' Writes float raster tiles to a FloatTiffWriter on one background task while callers queue tiles
' from other threads. Data tiles carry their values and are written one at a time, each followed
' by the buffer callback. No-data tiles are queued by index only and are written together at the
' end from one prepared byte block. Call order: construct, Start, queue tiles, optionally
' WaitUntilBuffersDeplete to throttle, then WaitForExit.
Imports Utility
Imports TiffAssist

Public Class TileProcessingEngine
    ''' <summary>
    ''' Unordered bag, so data tiles are written in no particular index order.
    ''' </summary>
    Private _tileBag As New Concurrent.ConcurrentBag(Of Tuple(Of Integer, Single()))
    Private _noDataTileBag As New Concurrent.ConcurrentBag(Of Integer)
    Private _tw As FloatTiffWriter
    Private _noDataBytes() As Byte
    Private _stopRequested As Boolean = False
    Private _numTiles As Integer
    Private _tileProcessingTask As Task
    Private _reporter As Global.Utility.Progress.ProgressReporter
    Private _bufferWritten As Action(Of Single())

    ReadOnly Property QueuedTileCount As Integer
        Get
            Return _tileBag.Count
        End Get
    End Property

    Public Sub New(tw As FloatTiffWriter, bufferFlushed As Action(Of Single()), prog As Global.Utility.Progress.ProgressReporter)
        _tw = tw
        _numTiles = _tw.GetNumTiles()
        _reporter = prog
        _bufferWritten = bufferFlushed

        'Set up no-data tile bytes
        Dim tempTile(_tw.GetTileWidth * _tw.GetTileWidth - 1) As Single
        Utility.Math.ArraySetAll(tempTile, -9999.0F)
        ' Four bytes per Single, so a 256 by 256 tile gives 262144 bytes.
        ReDim _noDataBytes(tempTile.Count * 4 - 1)
        Buffer.BlockCopy(tempTile, 0, _noDataBytes, 0, _noDataBytes.Count)

        ' The returned array replaces the filled bytes and is the block later written for every
        ' no-data tile.
        _noDataBytes = _tw.GetRawTile(0, _noDataBytes) 'Initialize layout
    End Sub

    Sub Start()
        _tileProcessingTask = GetTileProcessingEngine()
        _tileProcessingTask.Start()
    End Sub

    Private Function GetTileProcessingEngine() As Task
        Return New Task(Sub()
                            Dim maxTileBufferCount As Integer = 0
                            Dim counter As Integer = 0

                            Do
                                ' Reached only once the data bag is empty, so all data tiles
                                ' queued before this point are written before any no-data tile.
                                If _stopRequested = True AndAlso _tileBag.Count = 0 Then
                                    Dim sw As Stopwatch = Stopwatch.StartNew
                                    Dim noDataTileCount As Integer = _noDataTileBag.Count
                                    Do While _noDataTileBag.Count > 0
                                        Dim n As Integer = 0
                                        If _noDataTileBag.TryTake(n) Then
                                            _tw.WriteRawTile(n, _noDataBytes)
                                        End If
                                    Loop
                                    sw.Stop()
                                    Exit Do
                                End If

                                If _tileBag.Count = 0 Then
                                    Threading.Thread.Sleep(50)
                                Else
                                    maxTileBufferCount = System.Math.Max(maxTileBufferCount, _tileBag.Count)
                                    counter += 1
                                    ' Counts tiles written plus no-data tiles still queued; e.g.
                                    ' 30 written, 20 queued, 100 tiles gives 50.
                                    _reporter.ReportProgress(CInt(100 * (counter + _noDataTileBag.Count) / _numTiles))

                                    Dim t As Tuple(Of Integer, Single()) = Nothing
                                    If _tileBag.TryTake(t) Then
                                        _tw.WriteTile(t.Item1, t.Item2)
                                        ' The callback receives the same array that was just
                                        ' written.
                                        _bufferWritten(t.Item2)
                                    End If

                                End If
                            Loop
                        End Sub)
    End Function

    Sub QueueTileForWriting(n As Integer, values() As Single)
        _tileBag.Add(New Tuple(Of Integer, Single())(n, values))
    End Sub
    Sub QueueNoDataTile(n As Integer)
        _noDataTileBag.Add(n)
    End Sub

    Sub WaitForExit()
        _stopRequested = True
        ' Start must have run first, since the task is created there.
        _tileProcessingTask.Wait()
    End Sub

    ''' <summary>
    ''' Blocks the caller while more than tileCount data tiles wait; no-data tiles are not counted.
    ''' </summary>
    Sub WaitUntilBuffersDeplete(Optional tileCount As Integer = 50)
        'Check to see if the tile count of the backlog is large
        'If it is, then pause data collection until there are fewer tiles queued
        Do While QueuedTileCount > tileCount
            Threading.Thread.Sleep(50)
        Loop
    End Sub


End Class
