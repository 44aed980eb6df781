' Adds structure checks to polyline editing, so that each line on the layer crosses exactly one
' structure of the type being edited. After a line is drawn, pasted or moved,
' UpdateStructureElement tests it against the geometry's structures and may reverse its point
' order to suit the structure's upstream connection. It also leaves the crossed structure's index
' in _intersectionFID and any failure text in _errorMessage. Drawing and pasting remove lines that
' fail, while moves keep them. Subclasses supply AssignProperties, which receives the valid pasted
' feature IDs, and a RiverMap is built from the layer's geometry on first use and cached.
Option Strict On
Option Explicit On
Imports System.Windows.Forms
Imports Geospatial.IO
Imports Geospatial.Core

Namespace EditLayers
    Public MustInherit Class StructureElementFeatureEditor(Of StructureElementLayer As {PolylineFeatureLayer, Structures.IStructurePolylineLayer, IGeometryLayer}) _
                        : Inherits PolylineFeatureEditor

        ''' <summary>
        ''' Set from the layer's SimpleFeatureTypeName in Init and used to name the feature in every
        ''' error message.
        ''' </summary>
        Private _groupedItemName As String
        ''' <summary>
        ''' Rebuilt at the start of each UpdateStructureElement call, so a caller must read it right
        ''' after a failing call, before validating another feature.
        ''' </summary>
        Protected _errorMessage As String
        ''' <summary>
        ''' Index into geom.Structures of the crossed structure; it is -1 while a check runs and is
        ''' put back to its previous value when the crossing count is zero or more than one.
        ''' </summary>
        Protected _intersectionFID As Integer
        Private _layer As StructureElementLayer
        ''' <summary>
        ''' Init seeds Bridge, Connection, Inline and Lateral with 0; being protected, it is left to
        ''' subclasses to read or advance.
        ''' </summary>
        Protected _lastGroupIDPerStructureType As New Dictionary(Of StructureLayer.StructureType, Integer)

        ''' <summary>
        ''' Compared, by its enum name, with each structure's type string to decide which structures
        ''' count as crossings.
        ''' </summary>
        Private _editingStructureType As StructureLayer.StructureType

        Public Property StructureTypeWeAreEditing() As StructureLayer.StructureType
            Get
                Return _editingStructureType
            End Get
            Set(ByVal value As StructureLayer.StructureType)
                _editingStructureType = value
            End Set
        End Property

        ''' <summary>
        ''' Paste calls this once with all features that passed validation and showForm False, and
        ''' only when at least one passed.
        ''' </summary>
        Protected MustOverride Function AssignProperties(ByVal groupedFids As List(Of Integer), ByVal showForm As Boolean) As Boolean

        Private _riverMap As Mapping.RiverMap
        ''' <summary>
        ''' Only ever set True in this class, so once built the river map is reused for the editor's
        ''' lifetime.
        ''' </summary>
        Private _riverMapUpToDate As Boolean = False

        Protected ReadOnly Property RiverMap() As Mapping.RiverMap
            Get
                ' The map is built lazily on first access, so editors that never hit an "XS"
                ' upstream case never pay for it.
                If _riverMap Is Nothing OrElse _riverMapUpToDate = False Then
                    _riverMap = _layer.Geometry.CreateRiverMapWithWaitCursor(True)
                    _riverMapUpToDate = True
                End If
                Return _riverMap
            End Get
        End Property

        ''' <summary>
        ''' The base editor gets the source layer through TryCast, which yields Nothing for a
        ''' non-polyline source; the type checks below then reject sources that do not fit the
        ''' generic constraints with an ArgumentException.
        ''' </summary>
        Public Sub New(ByVal virtualLayer As VirtualFeatureLayer)
            ' Edits go to the source layer's features (see VirtualFeatureLayer.GetFeatureEditor).
            MyBase.New(TryCast(virtualLayer.SourceLayer, PolylineFeatureLayer))

            'Make sure our layer type is appropriate
            If Not TypeOf virtualLayer.SourceLayer Is StructureElementLayer Then
                Throw New ArgumentException("Source layer must be a StructureElementLayer")
            End If
            _layer = DirectCast(virtualLayer.SourceLayer, StructureElementLayer)

            'Make sure it's as expected
            If Not TypeOf _layer Is IGeometryLayer OrElse Not TypeOf _layer Is FeatureLayer Then
                Throw New ArgumentException("The given layer must be an IGeometryLayer and a FeatureLayer")
            End If

            ' Both constructors finish with Init, so the group-ID table and the item name are
            ' ready before any edit.
            Me.Init()

        End Sub

        Private Sub Init()
            _lastGroupIDPerStructureType(StructureLayer.StructureType.Bridge) = 0
            _lastGroupIDPerStructureType(StructureLayer.StructureType.Connection) = 0
            _lastGroupIDPerStructureType(StructureLayer.StructureType.Inline) = 0
            _lastGroupIDPerStructureType(StructureLayer.StructureType.Lateral) = 0

            _groupedItemName = DirectCast(_layer, FeatureLayer).SimpleFeatureTypeName
        End Sub

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="layer">The layer which this FeatureEditor will be able to modify</param>
        Public Sub New(ByVal layer As StructureElementLayer)
            ' The generic constraints already guarantee the interfaces here, so no runtime type
            ' checks are needed.
            MyBase.New(layer)
            _layer = layer
            Me.Init()
        End Sub


        Protected Overrides Function FinishAddingPoints() As Boolean

            If Not MyBase.FinishAddingPoints Then
                Return False
            End If

            ' Relies on the base having appended the new line, e.g. with 5 features now present
            ' the new one is FID 4.
            Dim fid As Integer = _layer.FeatureCount - 1 'the added line is at the end

            If Not UpdateStructureElement(fid) Then

                ' A line that fails validation is withdrawn, so a drawn line never stays on the
                ' layer invalid.
                Me.CancelLastFeatureAdded()
                Return False

            End If

            Return True

        End Function

        ''' <summary>
        ''' Paste structure element feature to the end
        ''' of the current editing layer 
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub PasteFeaturesFromSharedData()

            Using consolidator As New PlotLayerConsolidator(SharedData.RasMapper)

                Dim noPasteReasons As List(Of Feature) = Nothing
                Dim added As List(Of Integer) = Me.AddFeaturesFromSharedData(noPasteReasons, True, Nothing, Nothing, Nothing)

                Dim showMessage As Boolean = False
                ' Each invalid feature's reason is appended on its own line, giving one combined
                ' message for the whole paste.
                Dim errorMessage As String = "Could not paste some " + ActiveLayer.SimpleFeatureTypeName + "(s) because: "

                Dim validFIDs As New List(Of Integer)
                Dim invalidFIDs As New List(Of Integer)

                For i = 0 To added.Count - 1

                    Dim fid As Integer = added(i)
                    If UpdateStructureElement(fid) Then
                        validFIDs.Add(fid)
                    Else

                        invalidFIDs.Add(fid)
                        ' _errorMessage still holds this feature's reasons because no other
                        ' validation has run since the failing call.
                        errorMessage = errorMessage + vbNewLine + "" + _errorMessage
                        showMessage = True

                    End If

                Next

                If validFIDs.Count > 0 Then
                    AssignProperties(validFIDs, False)
                End If


                ' Deleting from the end of the list removes later entries first; if deletion
                ' renumbers features after the removed one, the IDs still waiting in the list stay
                ' correct, e.g. invalid [7, 9] deletes 9 and then 7.
                For i = invalidFIDs.Count - 1 To 0 Step -1
                    DeleteFeature(invalidFIDs(i))
                Next

                If showMessage = True Then
                    MessageBox.Show(errorMessage, "Could not paste some features", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If


            End Using

        End Sub

        ''' <summary>
        ''' See the documentation for this method on the base class.
        ''' </summary>
        ''' <param name="raster"></param>
        ''' <param name="delta"></param>
        ''' <param name="selFts"></param>
        ''' <param name="allowToleranceRejections"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function MoveEntireFeatures(raster As RasterM, delta As PointM, selFts As SelectedFeatureCollection, Optional allowToleranceRejections As Boolean = True) As Boolean

            ' If the base move is rejected nothing is revalidated and no feature is reversed.
            If Not MyBase.MoveEntireFeatures(raster, delta, selFts, allowToleranceRejections) Then
                Return False
            End If

            For Each selFt As SelectedFeature In selFts

                ' Each moved line is revalidated and may be reversed, but the result is ignored,
                ' so a move can leave a line that crosses no structure or several.
                UpdateStructureElement(selFt.FID)

            Next

            Return True

        End Function

        ''' <summary>
        ''' See the documentation for this method on the base class.
        ''' </summary>
        ''' <param name="raster"></param>
        ''' <param name="delta"></param>
        ''' <param name="selFt"></param>
        ''' <param name="acknowledgeFeatureNotOpen"></param>
        ''' <param name="allowToleranceRejections"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function MovePointsOnFeature(raster As RasterM, delta As PointM, selFt As SelectedFeature, Optional acknowledgeFeatureNotOpen As Boolean = False, Optional allowToleranceRejections As Boolean = True) As Boolean

            If Not MyBase.MovePointsOnFeature(raster, delta, selFt, acknowledgeFeatureNotOpen, allowToleranceRejections) Then
                Return False
            End If

            ' The point move is kept even if validation fails; only direction fixing and
            ' _intersectionFID take effect.
            Me.UpdateStructureElement(selFt.FID)
            Return True

        End Function


        ''' <summary>
        ''' Updates the group properties and upstream stream station.
        ''' 
        ''' Make sure the FID feature points in the right direction.  As in downstream to upstream is progressively decreasing in down stream Station
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Function UpdateStructureElement(ByVal fid As Integer) As Boolean

            ' Every structure whose type matches the edited type counts as a crossing; for each
            ' one the line's direction is fixed from the structure's upstream connection, and the
            ' total count decides success.
            Dim geomLayer As IGeometryLayer = DirectCast(_layer, IGeometryLayer)
            Dim geom As RASGeometry = geomLayer.Geometry


            Dim pline As PolylineFeatureLayer = DirectCast(_layer, PolylineFeatureLayer)


            'Assign the intersecting structure ID
            Dim intersectionCount As Integer = 0

            'Save the intersection FID in case we need to reset _intersectionFID
            Dim existingSelectionFID As Integer = _intersectionFID

            'get the direction we'd like to traverse this stream
            _intersectionFID = -1
            ' Endpoints are taken once, before any reversal, and all direction tests below use
            ' these original ends.
            Dim firstpt As PointM = pline(fid)(0)
            Dim lastPt As PointM = pline(fid)(pline(fid).Count - 1)

            _errorMessage = "This " + _groupedItemName + " is invalid for the following reasons:"


            ' Structures of other types are passed over even if the line crosses them.
            For i = 0 To geom.Structures.FeatureCount - 1

                If pline(fid).Intersects(geom.Structures(i)) Then

                    If geom.Structures.GetStructureType(i) = _editingStructureType.ToString() Then


                        _intersectionFID = i

                        'check for multiple intersections
                        Dim fPline As Polyline = pline(fid)
                        Dim sPline As Polyline = geom.Structures(i)
                        Dim sInd As SpatialIndex(Of Integer) = Nothing

                        ' Crossing one structure at two or more points fails at once; this early
                        ' return does not restore _intersectionFID.
                        If (fPline.GetLineIntersectionMulti(sPline).Count > 1) Then
                            _errorMessage += " The " + _groupedItemName + " intersects a structure multiple times.  It is only allowed to intersect a structure once."
                            Return False
                        End If

                        ' Upstream "XS": the reach is found from the upstream river and reach
                        ' names, and the cross section is matched by its station name.
                        If geom.Structures.GetUSType(i) = "XS" Then
                            'If the US part of the structure is tagged to an XS, then the surface line point order should be in the upstream
                            'direction (i.e. downstream to upstream)
                            Dim riv As Mapping.RiverMap.River = RiverMap.GetRiver(geom.Structures.GetUSRiverName(i))
                            Dim reach As Mapping.RiverMap.Reach = RiverMap.GetReach(riv, geom.Structures.GetUSReachName(i))

                            For xsI = 0 To reach.CrossSections.Count - 1

                                Dim xs As Mapping.RiverMap.CrossSection = reach.CrossSections(xsI)

                                'Match the right XS
                                If xs.Name = geom.Structures.GetUSRiverStationName(i) Then

                                    ' The line is reversed when its first point is farther from
                                    ' that cross section than its last, e.g. distances 120 and 30
                                    ' give a reversal, so the line then starts at the end nearest
                                    ' the cross section.
                                    If geom.XS(xs.ID).DistanceToPoint(firstpt) > geom.XS(xs.ID).DistanceToPoint(lastPt) Then
                                        'need to change direction
                                        Dim edit As New EditOperations.ReplaceFeature(Me, fid, pline(fid).Reverse)
                                        edit.Apply()

                                    End If

                                    Dim del As Double = geom.XS(xs.ID).DistanceToPoint(pline(fid)(0))

                                End If

                            Next
                        ElseIf geom.Structures.GetUSType(i) = "SA" OrElse geom.Structures.GetUSType(i) = "2D" Then

                            ' The same name field serves both cases; it is looked up among storage
                            ' areas for "SA" and among 2D flow areas for "2D".
                            Dim saOr2DName As String = geom.Structures.GetUSSA2DName(i)

                            If geom.Structures.GetUSType(i) = "SA" Then

                                Dim storageAreaId As Integer = geom.StorageArea.GetFeatureByName(saOr2DName)

                                ' Reversal happens only when the line starts outside the storage
                                ' area and ends inside it; if both ends are inside or both
                                ' outside, the order is left unchanged.
                                If Not geom.StorageArea.Item(storageAreaId).Contains(firstpt) AndAlso geom.StorageArea.Item(storageAreaId).Contains(lastPt) Then
                                    'need to change direction
                                    Dim edit As New EditOperations.ReplaceFeature(Me, fid, pline(fid).Reverse)
                                    edit.Apply()
                                End If
                            Else

                                ' The 2D flow area ID found by name is used as the index into
                                ' MeshPerimeters, whose polygon supplies the containment test.
                                Dim fltAreaId As Integer = geom.D2FlowArea.GetFeatureByName(saOr2DName)


                                If Not geom.MeshPerimeters.Item(fltAreaId).Contains(firstpt) AndAlso geom.MeshPerimeters.Item(fltAreaId).Contains(lastPt) Then
                                    'need to change direction
                                    Dim edit As New EditOperations.ReplaceFeature(Me, fid, pline(fid).Reverse)
                                    edit.Apply()
                                End If

                            End If
                        Else
                            ' Any other upstream connection type stops validation with an
                            ' exception instead of a false result.
                            Throw New NotImplementedException
                        End If

                        ' A reversal made above is already applied, even if the count check below
                        ' later rejects the line.
                        intersectionCount += 1
                    End If
                End If
            Next

            ' E.g. a line crossing two Bridge structures while editing bridges ends with a count
            ' of 2 and fails here.
            If intersectionCount > 1 Then
                _errorMessage += " The " + _groupedItemName + " intersects multiple structures.  It is only allowed to intersect one structure. "
                _intersectionFID = existingSelectionFID
                Return False

            ElseIf intersectionCount = 0 Then
                _errorMessage += " The " + _groupedItemName + " does not intersect a " + StructureTypeWeAreEditing.ToString() + " Structure."
                _intersectionFID = existingSelectionFID
                Return False
            End If

            ' On success _intersectionFID is left as the one structure crossed.
            Return True
        End Function


    End Class

End Namespace
