' Junction point layer of the geometry: each feature is a junction with a name, a description and
' four Boolean options, all kept in managed attribute columns keyed by the string constants.
' Loading tells two HDF layouts apart by whether an Attributes dataset exists; saving always
' writes the newer layout, or deletes the group when there are no junctions. Rivers refer to
' junctions by name, so XSsAroundJunction finds connected rivers by comparing each river's
' upstream and downstream junction names with this one's. SetJunctionName prompts the user and
' checks input with EnsureValidJunctionName before renaming. OnFeatureChanged keeps names
' non-empty, which XSsAroundJunction relies on.
Option Strict On
Option Explicit On
Imports RasMapperLib.Utility
Imports System.Windows.Forms

Public Class RASJunction
    Inherits PointFeatureLayer
    Implements RasMapperLib.IGeometryLayer

    ''' <summary>
    ''' These constants are both the column keys created in LoadDefaultAttributeColumns and the keys
    ''' read and written by each Get/Set pair below, so the two must stay in step.
    ''' </summary>
    Public Const sDescription As String = "Description"
    Public Const sMomentum As String = "Use Momentum"
    Public Const sAddWeight As String = "Add Weight"
    Public Const sAddFriction As String = "Add Friction"
    Public Const sUnsteadyEnergy As String = "Unsteady Energy"

    Private Const HDFGroupName As String = "Geometry/Junctions"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Private _Geometry As RasMapperLib.RASGeometry

    Public ReadOnly Property Geometry() As RASGeometry Implements RasMapperLib.IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Private _SimpleFeatureTypeName As String
    Public Overrides Property SimpleFeatureTypeName() As String
        Get
            Return _SimpleFeatureTypeName
        End Get
        Set(ByVal Value As String)
            _SimpleFeatureTypeName = Value
        End Set
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Junctions"
        End Get
    End Property

    Public Sub New(ByVal geometry As RASGeometry)
        MyBase.New("Junctions", geometry.SourceFilename)
        SimpleFeatureTypeName = "Junction"
        _Geometry = geometry
    End Sub

    ''' <summary>
    ''' Leaves Geometry as Nothing, so members that use Geometry, such as XSsAroundJunction and
    ''' EnsureValidJunctionName, need the other constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New("Junctions")
        SimpleFeatureTypeName = "Junction"
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' Name is shown GrayedOut while the other columns are FreeRange; renaming goes through
        ' SetJunctionName. For the momentum column the second argument "Momentum" differs from the
        ' key "Use Momentum".
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sDescription, sDescription, GetType(String), Nothing, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sMomentum, "Momentum", GetType(Boolean), Nothing, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sAddWeight, sAddWeight, GetType(Boolean), Nothing, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sAddFriction, sAddFriction, GetType(Boolean), Nothing, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sUnsteadyEnergy, sUnsteadyEnergy, GetType(Boolean), Nothing, DataColumnViewState.FreeRange)
    End Sub

    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Assist.H5Reader)
        ' A file without a Junctions group leaves the table empty.
        If hr.ExistsAsGroup(HDFGroupName) Then
            Dim attrPath As String = HDFGroupName + "/Attributes"
            ' An Attributes dataset marks the newer layout. Without it, the older layout stores
            ' points under "Point" and only names can be restored, so the other columns keep their
            ' defaults.
            If hr.ExistsAsDataset(attrPath) Then
                HDF5Storage.ReadPointFeatures(Me, hr, HDFGroupName + "/Points")
                ReadManagedColumns(hr, attrPath)
            Else
                HDF5Storage.ReadPointFeatures(Me, hr, "Geometry/Junctions/Point")
                HDFLoadFeatureTable_504(hr)
            End If
        End If
    End Sub

    Private Sub IGeometryLayer_HDFLoadFeatureTable(ByVal hr As H5Assist.H5Reader) Implements RasMapperLib.IGeometryLayer.HDFLoadFeatureTable
        HDFLoadFeatureTable(hr)
    End Sub

    Protected Sub HDFSaveFeatureTable(ByVal hw As H5Assist.H5Writer)
        ' With no junctions the whole group is deleted, so the file keeps no junction data from an
        ' earlier save.
        If FeatureTable.Rows.Count = 0 Then
            hw.Delete(HDFGroupName)
        Else
            hw.CreateGroup(HDFGroupName)
            HDF5Storage.WritePointFeatures(Me, hw, HDFGroupName + "/Points")
            WriteManagedColumns(hw, HDFGroupName + "/Attributes")
        End If
    End Sub

    Private Sub IGeometryLayer_HDFSaveFeatureTable(ByVal hw As H5Assist.H5Writer) Implements RasMapperLib.IGeometryLayer.HDFSaveFeatureTable
        HDFSaveFeatureTable(hw)
    End Sub

    ''' <summary>
    ''' Reads only the Name column of the older layout, from a Names dataset beside the points.
    ''' </summary>
    Private Sub HDFLoadFeatureTable_504(ByVal hr As H5Assist.H5Reader)
        HDF5Storage.ReadStringColumn(Me, hr, "Geometry/Junctions/Names", "Name", Nothing)
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' Added and modified features get a unique name when theirs is empty.
        ' XSsAroundJunction returns nothing for an unnamed junction.
        If args.ChangeType = FeatureChangedType.FeatureAdded OrElse
           args.ChangeType = FeatureChangedType.FeatureModified Then
            For Each jxnIdx As Integer In args.FeatureIndicesChanged
                If String.IsNullOrEmpty(GetFeatureName(jxnIdx)) Then
                    SetFeatureName(jxnIdx, GetUniqueFeatureName())
                End If
            Next
        End If

    End Sub

    Private Sub ReevaluateConnections(ByVal jxnIdx As Integer)
        Dim limit As Double = 100

        Dim pnt As PointM = Point(jxnIdx).PointM
        Dim river As RASRiver = Geometry.River
        For lid As Integer = 0 To river.FeatureCount - 1
            Dim l As Polyline = river.GetPolyline(lid)
            If l IsNot Nothing AndAlso l.Count >= 2 Then
                Dim f1 As PointM = l.FirstPointM
                Dim f2 As PointM = l.LastPointM

                Dim d1 As Double = f1.DistanceTo(pnt)
                Dim d2 As Double = f1.DistanceTo(pnt)
                If d1 < d2 AndAlso d1 < limit Then
                ElseIf d2 < d1 Then
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds candidate junctions by grouping river endpoints that lie within limit of each other
    ''' in a NeighborhoodSpatialIndex. Each neighborhood becomes one JunctionShell centered on the
    ''' mean of its endpoints. Example: endpoints at (0,0) and (4,0) in one neighborhood give a
    ''' centroid of (2,0).
    ''' </summary>
    Private Function ComputePotentialJunctions() As List(Of JunctionShell)
        Dim limit As Double = 100
        Dim junctionShells As New List(Of JunctionShell)

        ' find any river eps that are within our threshold
        Dim river As RASRiver = Geometry.River
        ' No rivers gives an empty list, before any index is built.
        If river.FeatureCount = 0 Then Return junctionShells

        Dim spi As New Global.Utility.Spatial.NeighborhoodSpatialIndex(Of Tuple(Of Integer, Boolean))(limit)
        For lid As Integer = 0 To river.FeatureCount - 1
            Dim l As Polyline = river.GetPolyline(lid)
            ' Only polylines with at least two points have usable first and last points, so
            ' shorter ones are left out.
            If l IsNot Nothing AndAlso l.Count >= 2 Then
                Dim f1 As PointM = l.FirstPointM
                Dim f2 As PointM = l.LastPointM
                spi.Add(New Global.Utility.Spatial.Point(f1.X, f1.Y), New Tuple(Of Integer, Boolean)(lid, True))
                spi.Add(New Global.Utility.Spatial.Point(f2.X, f2.Y), New Tuple(Of Integer, Boolean)(lid, False))
            End If
        Next

        For Each ngh As Global.Utility.Spatial.Neighborhood(Of Tuple(Of Integer, Boolean)) In spi.Neighborhoods
            Dim js As New JunctionShell()
            Dim sumX As Double = 0
            Dim sumY As Double = 0
            For Each rv As Tuple(Of Global.Utility.Spatial.Point, Tuple(Of Integer, Boolean)) In ngh.Items
                sumX += rv.Item1.X
                sumY += rv.Item1.Y
                ' A river's first point in the shell means the river leaves from there, so it
                ' counts as downstream of the junction; a last point counts as upstream.
                If rv.Item2.Item2 Then
                    js.DownstreamRivers.Add(rv.Item2.Item1)
                Else
                    js.UpstreamRivers.Add(rv.Item2.Item1)
                End If
            Next
            Dim cnt As Integer = ngh.Items.Count
            js.Centroid = New PointM(sumX / cnt, sumY / cnt)
            junctionShells.Add(js)
        Next

        Return junctionShells


    End Function


    ''' <summary>
    ''' Returns one entry per river end bound to this junction, holding the cross section nearest
    ''' that end and the river points between them. An unnamed junction returns an empty list,
    ''' because matching is by name.
    ''' </summary>
    Public Function XSsAroundJunction(ByVal junctionID As Integer) As List(Of XStoJunction)
        Dim xsConnToJxn As New List(Of XStoJunction)


        Dim jxnName As String = GetFeatureName(junctionID)
        If String.IsNullOrEmpty(jxnName) Then Return xsConnToJxn

        ' regardless of start or end point of river polyline
        ' if the xs to river j is at a lower bearing angle than the polyline,
        ' then the river line is inbound to the junction bound to the xs.
        '
        ' Inbound rivers come before the junction reference point in bearing angle.
        ' Outbound rivers come after the junction reference point in bearing angle.

        Dim junctionPoint As PointM = Points.ElementAtOrDefault(junctionID).PointM()
        Dim geom As RASGeometry = Geometry
        Dim rivs As RASRiver = geom.River
        Dim xss As RASXS = geom.XS

        Dim xsToJxnPts As New PointMs

        ' first get all the Xs's that this river is connected to
        For i As Integer = 0 To rivs.FeatureCount - 1
            ' A river that names this junction as upstream starts at the junction, so its first
            ' cross-section intersection is the one nearest the junction. Its points before that
            ' intersection are reversed before being passed on.
            Dim riverUpstreamJunction As String = rivs.GetUpstreamJunction(i)
            If riverUpstreamJunction = jxnName Then
                ' this river has us as the upstream junction
                Dim upXSIntersections As List(Of PolylineIntersection) = geom.RiverXSIntersections(i)
                If upXSIntersections.Count > 0 Then
                    Dim init As PolylineIntersection = upXSIntersections(0)
                    Dim xsId As Integer = init.BPolylineIndex
                    Dim xs As Polyline = xss.GetPolyline(xsId)
                    rivs.GetPolyline(i).PointsBeforePoP(init.APointOnPolyline, xsToJxnPts)
                    xsToJxnPts.Reverse()

                    xsConnToJxn.Add(New XStoJunction(i, init, xsId, xs, False, xsToJxnPts, junctionPoint))
                End If
            End If

            ' A single river can match both tests and then contributes two entries.
            Dim riverDownstreamJunction As String = rivs.GetDownstreamJunction(i)
            If riverDownstreamJunction = jxnName Then
                ' this river has us as the downstream junction
                Dim dnXSIntersections As List(Of PolylineIntersection) = geom.RiverXSIntersections(i)
                If dnXSIntersections.Count > 0 Then
                    ' For a river that ends at this junction, the last intersection is the cross
                    ' section nearest the junction, and the points after it run on to the river's
                    ' end.
                    Dim fin As PolylineIntersection = dnXSIntersections.Last()
                    Dim xsId As Integer = fin.BPolylineIndex
                    Dim xs As Polyline = xss.GetPolyline(xsId)
                    rivs.GetPolyline(i).PointsAfterPoP(fin.APointOnPolyline, xsToJxnPts)

                    xsConnToJxn.Add(New XStoJunction(i, fin, xsId, xs, True, xsToJxnPts, junctionPoint))
                End If
            End If
        Next

        ' Sorting by bearing places inbound rivers before the junction reference point and
        ' outbound rivers after it, as described above.
        If xsConnToJxn.Count > 0 Then xsConnToJxn.Sort(AddressOf XStoJunction.CompareBearing)

        Return xsConnToJxn

    End Function

    ''' <summary>
    ''' Uses the feature's current name as the old name, which SetJunctionName looks up to find the
    ''' feature to rename.
    ''' </summary>
    Public Sub SetJunctionNameByFID(ByVal fid As Integer)
        Dim nm As String = GetFeatureName(fid)
        SetJunctionName(nm)
    End Sub

    ''' <summary>
    ''' The rename happens only if the user enters a name that validation leaves unchanged. While
    ''' validation alters the entry, for example by cutting a name longer than 16 characters or
    ''' replacing a duplicate, the prompt repeats. Entering the old name again ends the loop without
    ''' a rename.
    ''' </summary>
    Public Sub SetJunctionName(ByVal jxnName As String)
        Dim jxnNameOld As String = jxnName
        Dim userPrompt As String = "Provide a unique name for the Junction (16 char. max)"
        jxnName = Trim(ShowPrompt.GetUserInput("Junction Name", userPrompt, jxnNameOld))
        If jxnNameOld <> jxnName Then
            Dim repeat As Boolean = False
            Dim tempName As String = jxnName
            jxnName = EnsureValidJunctionName(jxnName)
            If tempName = jxnName Then
                repeat = True
            End If

            Do While (Not repeat)
                jxnName = Trim(ShowPrompt.GetUserInput("Junction Name", userPrompt, jxnNameOld))
                If jxnName = jxnNameOld Then Exit Do

                tempName = jxnName
                jxnName = EnsureValidJunctionName(jxnName)
                If tempName = jxnName Then
                    repeat = True
                End If
            Loop

            ' Empty input is never applied. Only the first feature carrying the old name is
            ' renamed, which relies on junction names being unique.
            If jxnName <> jxnNameOld AndAlso Not String.IsNullOrEmpty(jxnName) Then
                For i As Integer = 0 To FeatureCount - 1
                    If GetFeatureName(i) = jxnNameOld Then
                        SetFeatureName(i, jxnName)
                        Exit For
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Truncates to 16 characters, then trims. For example, "Confluence Junction A" (21 characters)
    ''' becomes "Confluence Junct". The duplicate test uses the name after truncation, and a
    ''' duplicate is replaced by a generated unique name. jxnName must not be
    ''' Nothing.
    ''' </summary>
    Public Function EnsureValidJunctionName(ByVal jxnName As String) As String
        ' make sure the name is 16 chars or less
        Dim validName As String = jxnName
        If jxnName.Length > RASGeometry.MaxJunctionNameLength Then
            validName = Trim(Left(validName, RASGeometry.MaxJunctionNameLength))
        End If

        ' The duplicate test runs against the geometry's Junctions layer, which need not be this
        ' instance.
        Dim jxnLayer As RASJunction = Geometry.Junctions
        If jxnLayer.ContainsFeatureName(validName) Then
            validName = jxnLayer.GetUniqueFeatureName()
        End If

        Return validName
    End Function


#Region "MenuCommands"
    ''' <summary>
    ''' Copies the name, description and all four flags from curFID in this layer onto otherFID in
    ''' otherLayer. Point geometry is not copied. The setters are Private, but they are reachable on
    ''' otherLayer because it is the same class.
    ''' </summary>
    Public Sub TransferJunctionTo(ByVal otherLayer As RASJunction, ByVal curFID As Integer, ByVal otherFID As Integer)
        otherLayer.SetFeatureName(otherFID, GetFeatureName(curFID))
        otherLayer.SetDescription(otherFID, GetDescription(curFID))
        otherLayer.SetMomentum(otherFID, GetMomentum(curFID))
        otherLayer.SetAddWeight(otherFID, GetAddWeight(curFID))
        otherLayer.SetAddFriction(otherFID, GetAddFriction(curFID))
        otherLayer.SetUnsteadyEnergy(otherFID, GetUnsteadyEnergy(curFID))

    End Sub

    ''' <summary>
    ''' A missing description reads as an empty string.
    ''' </summary>
    Public Function GetDescription(ByVal fid As Integer) As String
        Return FeatureTable.GetString(fid, sDescription, "")
    End Function

    Private Sub SetDescription(ByVal fid As Integer, ByVal description As String)
        FeatureRow(fid)(sDescription) = description
    End Sub

    Public Function GetMomentum(ByVal fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, sMomentum)
    End Function
    Private Sub SetMomentum(ByVal fid As Integer, ByVal value As Boolean)
        FeatureRow(fid)(sMomentum) = value
    End Sub

    Public Function GetAddWeight(ByVal fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, sAddWeight)
    End Function
    Private Sub SetAddWeight(ByVal fid As Integer, ByVal value As Boolean)
        FeatureRow(fid)(sAddWeight) = value
    End Sub

    Public Function GetAddFriction(ByVal fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, sAddFriction)
    End Function
    Private Sub SetAddFriction(ByVal fid As Integer, ByVal value As Boolean)
        FeatureRow(fid)(sAddFriction) = value
    End Sub
    Public Function GetUnsteadyEnergy(ByVal fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, sUnsteadyEnergy)
    End Function
    Private Sub SetUnsteadyEnergy(ByVal fid As Integer, ByVal value As Boolean)
        FeatureRow(fid)(sUnsteadyEnergy) = value
    End Sub

#End Region

    Public Overrides Function GetFeatureEditor() As RasMapperLib.EditLayers.FeatureEditor
        Return New RasMapperLib.EditLayers.JunctionFeatureEditor(Me)
    End Function

    ''' <summary>
    ''' Candidate junction from ComputePotentialJunctions: the river indices that end there
    ''' (upstream) or start there (downstream), plus the mean position of those endpoints.
    ''' </summary>
    Private Class JunctionShell
        Public UpstreamRivers As List(Of Integer)
        Public DownstreamRivers As List(Of Integer)
        Public Centroid As PointM

        Public Sub New()
            UpstreamRivers = New List(Of Integer)
            DownstreamRivers = New List(Of Integer)
        End Sub

        ''' <summary>
        ''' True if the river index is in either list, so a river with both ends in one shell is
        ''' found by either check.
        ''' </summary>
        Public Function HasRiver(ByVal rivID As Integer) As Boolean
            Return UpstreamRivers.Contains(rivID) OrElse DownstreamRivers.Contains(rivID)
        End Function
    End Class

End Class
