' Serves stitch segments from one of two sources, chosen by the constructor: rows of an HDF5
' dataset read through a row cache, or a list already in memory. Count and Stitches behave the
' same for both, and a Nothing _stitches selects the file source.
Imports H5Assist

Namespace Terrain
    Public Class StitchCache
        Private _rowCache As H5RowCache(Of Double)
        Private _nRows As Int32
        Private _dsetIdx As Int32
        Private _stitches As List(Of SegmentM)

        Public Sub New(filename As String, stitchDataset As String)
            _rowCache = New H5RowCache(Of Double)(filename)
            _rowCache.AddDataset(stitchDataset, False)
            _dsetIdx = _rowCache.GetIndex(stitchDataset)
            ' One stitch per row of the dataset's first dimension.
            _nRows = CInt(_rowCache.DatasetDimensions(_dsetIdx)(0))
        End Sub

        Public Sub New(stitches As List(Of SegmentM))
            _stitches = stitches
            If _stitches Is Nothing Then
                ' With a Nothing list the iterator yields nothing, because its loop runs from 0 to
                ' -1 and never touches the absent row cache.
                _nRows = 0
            Else
                _nRows = _stitches.Count
            End If
        End Sub

        Public ReadOnly Property Count As Int32
            Get
                Return _nRows
            End Get
        End Property

        Public Iterator Function [Stitches]() As IEnumerable(Of SegmentM)
            If _stitches Is Nothing Then
                'The rowCache must not be nothing.
                Dim nrows As Int32 = _nRows - 1
                For i As Int32 = 0 To nrows
                    ' Each row holds two end points as x, y, z, then a cell size stored as M on
                    ' both points.
                    Dim stitchRow = _rowCache(_dsetIdx, i)
                    Dim x1 As Double = stitchRow(0)
                    Dim y1 As Double = stitchRow(1)
                    Dim z1 As Double = stitchRow(2)
                    Dim x2 As Double = stitchRow(3)
                    Dim y2 As Double = stitchRow(4)
                    Dim z2 As Double = stitchRow(5)
                    Dim cellSize As Double = stitchRow(6)
                    Yield New SegmentM(New PointM(x1, y1, z1, cellSize), New PointM(x2, y2, z2, cellSize))
                Next
            Else
                For Each segM In _stitches
                    Yield segM
                Next
            End If
        End Function
    End Class

End Namespace
