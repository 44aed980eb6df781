Imports H5Assist
Imports Geospatial.VectorFeatures

Namespace Structures

    Public Module IStructurePolylineLayerExtensions

        ''' <summary>
        ''' Adds default structure feature columns to your <see cref="FeatureLayer"/>.
        ''' </summary>
        ''' <remarks>
        ''' To use this you should:
        ''' 1. Add IStructurePolylineLayer to your pline layer definition
        ''' 2. Create an extensions module for your pline layer type and call this function only during the feature layer initialize phase
        ''' 3. Maybe create wrapper functions for some of these methods
        ''' </remarks>
        <Runtime.CompilerServices.Extension()>
        Public Sub InitializeCommonStructurePolylineColumns(Of T As {FeatureLayer, IStructurePolylineLayer})(lyr As T)
            'common columns for all structure
            lyr.AddAttributeColumn("US Segment", GetType(SegmentM), Nothing, DataColumnViewState.Invisible)
            lyr.AddAttributeColumn("DS Segment", GetType(SegmentM), Nothing, DataColumnViewState.Invisible)
            lyr.AddAttributeColumn("US Cells Crossed", GetType(List(Of MeshFV2D.ProfileCellRange)), Nothing, DataColumnViewState.Invisible)
            lyr.AddAttributeColumn("DS Cells Crossed", GetType(List(Of MeshFV2D.ProfileCellRange)), Nothing, DataColumnViewState.Invisible)

            'monitor when features are updated and trip the common us/ds properties of the structure
            AddHandler lyr.FeatureChanged, Sub(ob, args)
                                               ' Only model edits clear the cached segments and
                                               ' cell lists; other change types leave them as they
                                               ' are.
                                               If args.ChangeType = FeatureChangedType.FeatureModified Then
                                                   For Each fid In args.FeatureIndicesChanged
                                                       NotifyStructurePolylineChanged(lyr, fid)
                                                   Next
                                               End If
                                           End Sub
        End Sub

        ''' <summary>
        ''' Clears the cached US/DS cell lists and segments of one feature, so the next segment read
        ''' recomputes them from the current geometry and width.
        ''' </summary>
        Private Sub NotifyStructurePolylineChanged(Of T As {FeatureLayer, IStructurePolylineLayer})(lyr As T, fID As Integer)
            SetUSCellList(lyr, fID, Nothing)
            SetDSCellList(lyr, fID, Nothing)
            ' GetSegmentInternal treats both DBNull and Nothing as unset, which makes it
            ' recompute.
            lyr.FeatureRow(fID)("US Segment") = DBNull.Value
            lyr.FeatureRow(fID)("DS Segment") = DBNull.Value
        End Sub

        <Runtime.CompilerServices.Extension()>
        Public Function GetUSCellList(Of T As {FeatureLayer, IStructurePolylineLayer})(ByVal lyr As T, ByVal fID As Integer) As List(Of MeshFV2D.ProfileCellRange)
            Dim ob = lyr.FeatureRow(fID)("US Cells Crossed")
            ' Returns Nothing when the column is unset, and also when it holds something other
            ' than a cell range list.
            If ob Is Nothing OrElse IsDBNull(ob) Then
                Return Nothing
            Else
                Return TryCast(ob, List(Of MeshFV2D.ProfileCellRange))
            End If
        End Function

        <Runtime.CompilerServices.Extension()>
        Public Sub SetUSCellList(Of T As {FeatureLayer, IStructurePolylineLayer})(ByVal lyr As T, ByVal fID As Integer, ByVal list As List(Of MeshFV2D.ProfileCellRange))
            lyr.FeatureRow(fID)("US Cells Crossed") = list
        End Sub

        <Runtime.CompilerServices.Extension()>
        Public Function GetDSCellList(Of T As {FeatureLayer, IStructurePolylineLayer})(ByVal lyr As T, ByVal fID As Integer) As List(Of MeshFV2D.ProfileCellRange)
            Dim ob = lyr.FeatureRow(fID)("DS Cells Crossed")
            If ob Is Nothing OrElse IsDBNull(ob) Then
                Return Nothing
            Else
                Return TryCast(ob, List(Of MeshFV2D.ProfileCellRange))
            End If
        End Function

        <Runtime.CompilerServices.Extension()>
        Public Sub SetDSCellList(Of T As {FeatureLayer, IStructurePolylineLayer})(ByVal lyr As T, ByVal fID As Integer, ByVal list As List(Of MeshFV2D.ProfileCellRange))
            lyr.FeatureRow(fID)("DS Cells Crossed") = list
        End Sub

#Region " US/DS Segments "

        ''' <summary>
        ''' Gets the US Segment of the Structure
        ''' </summary>
        ''' <param name="fid">Structure ID</param>
        ''' <remarks>Will return SegmentM.NullSegment() if values are unassigned</remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function GetUSSegment(Of T As {PolylineFeatureLayer, IStructurePolylineLayer})(ByVal lyr As T, ByVal fid As Integer) As SegmentM
            Return GetSegmentInternal(lyr, "US Segment", fid)
        End Function

        ''' <summary>
        ''' Private, so segments are only written by SetCachedSegments and always come from the
        ''' geometry.
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Private Sub SetUSSegment(Of T As {PolylineFeatureLayer, IStructurePolylineLayer})(ByVal lyr As T, ByVal fID As Integer, ByVal seg As SegmentM)
            lyr.FeatureRow(fID)("US Segment") = seg
        End Sub

        ''' <summary>
        ''' Gets the DS Segment of the Structure
        ''' </summary>
        ''' <param name="fid">Structure ID</param>
        ''' <remarks>Will return SegmentM.NullSegment() if values are unassigned</remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function GetDSSegment(Of T As {PolylineFeatureLayer, IStructurePolylineLayer})(ByVal lyr As T, ByVal fid As Integer) As SegmentM
            Return GetSegmentInternal(lyr, "DS Segment", fid)
        End Function

        <Runtime.CompilerServices.Extension()>
        Private Sub SetDSSegment(Of T As {PolylineFeatureLayer, IStructurePolylineLayer})(ByVal lyr As T, ByVal fID As Integer, ByVal seg As SegmentM)
            lyr.FeatureRow(fID)("DS Segment") = seg
        End Sub

        ''' <summary>
        ''' Fills the segment columns on demand. When a column is empty, both US and DS segments are
        ''' computed and stored, so reading one also caches the other. If they cannot be computed,
        ''' nothing is stored and NullSegment is returned, so the next call tries again.
        ''' </summary>
        Public Function GetSegmentInternal(Of T As {PolylineFeatureLayer, IStructurePolylineLayer})(ByVal lyr As T, ByVal colName As String, ByVal fid As Integer) As SegmentM
            Dim obj = lyr.FeatureRow(fid)(colName)
            If obj Is Nothing OrElse IsDBNull(obj) Then
                If SetCachedSegments(lyr, fid) Then
                    Return CType(lyr.FeatureRow(fid)(colName), SegmentM)
                Else
                    Return SegmentM.NullSegment
                End If
            Else
                Return CType(obj, SegmentM)
            End If
        End Function

        Private Function SetCachedSegments(Of T As {PolylineFeatureLayer, IStructurePolylineLayer})(ByVal lyr As T, ByVal fid As Integer) As Boolean
            ' Get width
            Dim width = lyr.GetWidth(fid)
            ' An offset polygon needs a positive width. NaN has its own test because every
            ' comparison with NaN is false.
            If Single.IsNaN(width) OrElse width <= 0 Then
                Return False
            End If

            'Get Pline
            Dim pline = lyr.GetPolyline(fid)
            ' A single point has no direction to offset from.
            If pline.Count <= 1 Then
                Return False
            End If

            ' Get offset polygon
            Dim pleft As PointMs = Nothing, pRight As PointMs = Nothing
            ' The US segment joins the first points of the left and right offset lines and the DS
            ' segment joins their last points, so the start of the polyline is treated as
            ' upstream.
            pline.GetOffsetPolygon(width, pleft, pRight)

            'Create US and DS Segments
            Dim us = New SegmentM(pleft.FirstPointM, pRight.FirstPointM)
            Dim ds = New SegmentM(pleft.LastPointM, pRight.LastPointM)

            'Set US Segment
            lyr.SetUSSegment(fid, us)

            'Set DS Segment
            lyr.SetDSSegment(fid, ds)

            Return True
        End Function
#End Region

    End Module
End Namespace
