Imports Geospatial.GDALAssist
Imports Geospatial.IO

Public Class LakeIslandFeatureLayer
    Inherits PolygonFeatureLayer
    ''' <summary>
    ''' HashSet of polygons contained within the layer that represent lakes (ie. is in lake mode)
    ''' </summary>
    ''' <remarks>These layers are identified by a positive area</remarks>
    Private _lakes As New HashSet(Of Polygon)
    ''' <summary>
    ''' HashSet of polygons contained within the layer that represent holes thru lakes (in island mode)
    ''' </summary>
    ''' <remarks>These layers are identified by a negative area</remarks>
    Private _islands As New HashSet(Of Polygon)

    ''' <summary>
    ''' Lakes that exist in the layer
    ''' </summary>
    Public ReadOnly Property Lakes() As HashSet(Of Polygon)
        Get
            ' Returns a copy, so callers cannot add to or remove from the layer's own lake set.
            Return New HashSet(Of Polygon)(_lakes)
        End Get
    End Property

    ''' <summary>
    ''' Islands that exist in the layer 
    ''' </summary>
    Public ReadOnly Property Islands() As HashSet(Of Polygon)
        Get
            ' Returns a copy, so callers cannot add to or remove from the layer's own island set.
            Return New HashSet(Of Polygon)(_islands)
        End Get
    End Property

    ''' <summary>
    ''' True if the polygons currently being added to the layer are 
    ''' lakes
    ''' </summary>
    Private _lakeMode As Boolean = True
    ''' <summary>
    ''' Semaphore used by the CreateLakeorIslandfromParts to temporarily
    ''' ignore LakeOrIslandMode - rather than allow the addition of parts
    ''' of a multipart polygon - treated otherwise as being all lakes or
    ''' all islands, regardless of the setting of LakeMode or IslandMode
    ''' </summary>
    Public IgnoreLakeIslandModeSemaphore As Integer = 0

    ''' <summary>
    ''' True if the polygons currently being added to the layer are 
    ''' lakes
    ''' </summary>
    Public ReadOnly Property IsInLakeMode() As Boolean
        Get
            Return _lakeMode
        End Get
    End Property

    ''' <summary>
    ''' True if the polygons currently being added to the layer are 
    ''' holes/islands
    ''' </summary>
    Public ReadOnly Property IsInIslandMode() As Boolean
        Get
            Return Not _lakeMode
        End Get
    End Property

    ''' <summary>
    ''' Create a new lake feature layer
    ''' </summary>
    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    ''' <summary>
    ''' Create a new lake feature layer
    ''' </summary>
    Public Sub New()
        MyBase.New("Lakes and Islands")
    End Sub

    ''' <summary>
    ''' Tries to interpret the collection of Polygon parts as a LakeorIsland
    ''' polygon. Any all positive parts are treated as lakes, any negative parts
    ''' are treated as islands. Note that no evaluation of parts is made, so 
    ''' if a lake is added in a hole, or a hole is added in a lake it will be
    ''' treated without regards to the correctness of such.  One should first
    ''' split such polygons.
    ''' </summary>
    ''' <param name="pgonParts">List of polygons</param>
    Public Sub CreateLakesAndIslandsFromParts(ByVal pgonParts As IList(Of Polygon))
        ' While the counter is above zero, OnFeatureChanged sorts new features by the sign of
        ' their area and ignores the lake/island mode.
        IgnoreLakeIslandModeSemaphore += 1
        ' Largest area first, so all positive parts (lakes) are added before the negative parts
        ' (islands).
        AddFeatureRange(New List(Of Feature)(pgonParts.OrderByDescending(Function(pgon) pgon.Area)))
        ' Nested calls stay in area-sign mode until the outermost call brings the counter back to
        ' zero.
        IgnoreLakeIslandModeSemaphore -= 1
    End Sub

    ''' <summary>
    ''' Takes a complex polygon, which may be explicitly multipart or have 
    ''' interior rings, explodes and then interprets the exploded polygons
    ''' as lakes and islands.
    ''' </summary>
    Public Sub CreateLakesAndIslandsFromComplexPolygon(pgon As Polygon)
        Dim pgonParts As List(Of Polygon) = pgon.ExplodeMultipartPolygon(False)
        CreateLakesAndIslandsFromParts(pgonParts)
    End Sub

    ''' <summary>
    ''' Creates a complex polygon from the lakes and islands
    ''' </summary>
    Public Function GetComplexPolygonFromLakesAndIslands() As Polygon
        ' Islands are listed before lakes. Within each group the order is not defined, because it
        ' comes from enumerating a HashSet.
        Dim parts As New List(Of Polygon)
        For Each pgon As Polygon In _islands
            parts.Add(pgon)
        Next
        For Each pgon As Polygon In _lakes
            parts.Add(pgon)
        Next
        Return RasMapperLib.Polygon.MergeToMultipartPolygon(parts)
    End Function

    ''' <summary>
    ''' Clears the lakes and islands from the layer
    ''' </summary>
    Public Sub ClearLakesAndIslands()
        DeleteAllFeatures()
        ' The sets are also cleared here, so they end up empty no matter which deletions were
        ' reported back through OnFeatureChanged.
        _lakes.Clear()
        _islands.Clear()
    End Sub

    ''' <summary>
    ''' Loads the context menu items exclusive for the lake layer (i.e. Select All Lakes/Islands)
    ''' </summary>
    ''' <param name="sender">base contextmenu</param>
    ''' <param name="e">does not appear to be used</param>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        With Me.ContextMenuStrip.Items
            'Select All Lakes/Islands
            .Add(New ToolStripMenuItem("Select All Lakes", My.Resources.LakeSelected_16, Sub(ob, ev)
                                                                                              Me.SelectedFeatures.ClearSelection()
                                                                                              Dim selAry As New List(Of Integer)
                                                                                              For i% = 0 To Me.FeatureCount - 1
                                                                                                  ' A polygon with zero area is never selected by
                                                                                                  ' either "Select All" item.
                                                                                                  If Polygon(i).Area > 0 Then selAry.Add(i)
                                                                                              Next
                                                                                              ' Switching to lake mode makes the selected lakes
                                                                                              ' hit-testable, which matches FeatureIsHitTestable.
                                                                                              _lakeMode = True
                                                                                              Me.SelectedFeatures.AddRange(selAry)
                                                                                          End Sub))
            .Add(New ToolStripMenuItem("Select All Islands", My.Resources.IslandSelected_16, Sub(ob, ev)
                                                                                                 Me.SelectedFeatures.ClearSelection()
                                                                                                 Dim selAry As New List(Of Integer)
                                                                                                 For i% = 0 To Me.FeatureCount - 1
                                                                                                     If Polygon(i).Area < 0 Then selAry.Add(i)
                                                                                                 Next
                                                                                                 _lakeMode = False
                                                                                                 Me.SelectedFeatures.AddRange(selAry)
                                                                                             End Sub))

            'Selection/Edit Mode
            Dim toolSE As New ToolStripMenuItem("Selection/Edit Mode")
            Dim toolLake As New ToolStripMenuItem("Lake Mode", My.Resources.Lake_16, Sub(ob, ev)
                                                                                         ' Selection is cleared because features of the other
                                                                                         ' mode stop being hit-testable once the mode
                                                                                         ' changes.
                                                                                         Me.SelectedFeatures.ClearSelection()
                                                                                         _lakeMode = True
                                                                                     End Sub) With {.Checked = IsInLakeMode}
            Dim toolIsland As New ToolStripMenuItem("Island Mode", My.Resources.Island_16, Sub(ob, ev)
                                                                                               Me.SelectedFeatures.ClearSelection()
                                                                                               _lakeMode = False
                                                                                           End Sub) With {.Checked = IsInIslandMode}
            toolSE.DropDownItems.Add(toolLake)
            toolSE.DropDownItems.Add(toolIsland)
            .Add(toolSE)
        End With
    End Sub

    ''' <summary>
    ''' Maintains lake/islands after changing features
    ''' </summary>
    ''' <param name="args">information about the changed features</param>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            For Each fid% In args.FeatureIndicesChanged
                ' In area-sign mode a negative area becomes an island, and a zero or positive area
                ' becomes a lake.
                If IgnoreLakeIslandModeSemaphore > 0 Then
                    If Polygon(fid).Area < 0 Then
                        _islands.Add(Polygon(fid))
                    Else
                        _lakes.Add(Polygon(fid))
                    End If
                ElseIf IsInLakeMode Then
                    If Polygon(fid).Area < 0 Then ' NEED TO REVERSE Orientation
                        ' The old polygon instance is removed before SetFeature replaces it. The
                        ' replacement is then read back from the layer and added.
                        _lakes.Remove(Polygon(fid))
                        ' Reversing the vertex order flips the sign of the area, so the lake is
                        ' stored with a positive area.
                        SetFeature(fid, Polygon(fid).Reverse)
                    End If
                    _lakes.Add(Polygon(fid))
                ElseIf IsInIslandMode Then
                    If Polygon(fid).Area > 0 Then ' NEED TO REVERSE Orientation
                        ' The old polygon instance is removed before SetFeature replaces it. The
                        ' replacement is then read back from the layer and added.
                        _islands.Remove(Polygon(fid))
                        ' Reversing the vertex order flips the sign of the area, so the island is
                        ' stored with a negative area.
                        SetFeature(fid, Polygon(fid).Reverse)
                    End If
                    _islands.Add(Polygon(fid))
                End If
            Next
        ElseIf args.ChangeType = FeatureChangedType.FeatureDeleted Then
            For Each pgon As Polygon In args.FeaturesDeleted
                If _islands.Contains(pgon) Then _islands.Remove(pgon)
                If _lakes.Contains(pgon) Then _lakes.Remove(pgon)
            Next
        ElseIf args.ChangeType = FeatureChangedType.FeatureModified Then
            ' An updated feature goes into the set of the current mode, not the set that matches
            ' its area sign. OnFeatureChanging has already taken it out of both sets.
            For Each fid% In args.FeatureIndicesChanged
                If IsInLakeMode Then
                    _lakes.Add(Polygon(fid))
                ElseIf IsInIslandMode Then
                    _islands.Add(Polygon(fid))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs before the update, while Polygon(fid) still returns the old instance, so that instance
    ''' is taken out of both sets. OnFeatureChanged adds the new one.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanging(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanging(args)
        If args.ChangeType = FeatureChangedType.FeatureModified Then
            For Each fid As Integer In args.FeatureIndicesChanged
                Dim pgon = Polygon(fid)
                If _islands.Contains(pgon) Then
                    _islands.Remove(pgon)
                End If
                If _lakes.Contains(pgon) Then
                    _lakes.Remove(pgon)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Hit testy only those polygons of the current mode
    ''' </summary>
    ''' <param name="fid">feature to be tested</param>
    Public Overrides Function FeatureIsHitTestable(fid As Integer) As Boolean
        ' A feature that is in neither set is never hit-testable in either mode.
        If Me.IsInLakeMode Then
            Return _lakes.Contains(Polygon(fid))
        Else
            Return _islands.Contains(Polygon(fid))
        End If
    End Function

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EditLayers.LakeIslandFeatureEditor(Me)
    End Function

End Class
