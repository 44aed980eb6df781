' Holds a summary of a river and 2D geometry model: rivers own their reaches, reaches hold their
' cross sections, and connection elements link reaches at either end. The map's queries look
' elements up by name or ID. Ordering methods walk from the most downstream reach upstream through
' each reach's UpstreamConnection, keeping to reaches of the same river. Cross-section results are
' re-sorted by computed station. After RiverMap, small mapping types pair a storage area or mesh
' cell index with point indices and interpolation weights for a mesh map.
Imports RasMapperLib.Mapping

Namespace Mapping

''' <summary>
''' The lists are public and filled by callers. The queries here trust the cross-links between
''' elements (Reach.River, CrossSection.Reach, the connection reach lists) and do not check them.
''' </summary>
Public Class RiverMap

    Public Valid As Boolean
    Public InvalidMessage As String

    Public HasSpatialData As Boolean = False

    ''' <summary>
    ''' Reaches have no list of their own on the map; every reach lookup goes through each river's
    ''' Reaches.
    ''' </summary>
    Public Rivers As New List(Of River)
    Public Junctions As New List(Of Junction)
    Public D2Connections As New List(Of D2Connection)
    ''' <summary>
    ''' This flat list feeds GetCrossSection and GetCrossSectionsOnReach, while
    ''' River.GetCrossSections reads each Reach.CrossSections instead, so both must hold the same
    ''' cross sections for the queries to agree.
    ''' </summary>
    Public CrossSections As New List(Of CrossSection)
    Public Banklines As New List(Of Bankline)
    Public RiverStations As New List(Of RiverStation)
    Public FlowPathLines As New List(Of FlowPathLine)
    Public StorageAreas As New List(Of StorageArea)
    Public Meshes As New List(Of Mesh)

    'Errors
    Public IntersectionErrors As New List(Of GeometryIntersectionErrorCollection)

    Public Sub AddIntersectionError(ints As GeometryIntersectionErrorCollection)
        IntersectionErrors.Add(ints)
    End Sub

    ''' <summary>
    ''' Wraps one intersection into a collection holding a single error, with the intersection
    ''' points converted to a Points object.
    ''' </summary>
    Public Sub AddIntersectionError(lyr1 As FeatureLayer, lyr2 As FeatureLayer, fid1 As Integer, fid2 As Integer, intersectionPts As PointMs, geomError As GeometryError)
        IntersectionErrors.Add(New GeometryIntersectionErrorCollection(lyr1, lyr2, fid1, fid2, New Points(intersectionPts), New List(Of GeometryError)({geomError})))
    End Sub

    ''' <summary>
    ''' Divides the summed user-station spans by the summed computed-distance spans over consecutive
    ''' cross sections on every river. For example, user stations 1000, 800, 500 with distances
    ''' 1100, 850, 500 give 500 / 600 ≈ 0.833. If no river has two cross sections the divisor is 0
    ''' and the Double result is NaN. Any cross section left at its NaN default distance also makes
    ''' the result NaN.
    ''' </summary>
    Public Function Get1DLengthRatio() As Double
        Dim UserSTLen As Double = 0.0#
        Dim ComputedSTLen As Double = 0.0#

        For Each riv In Rivers
            Dim xss As List(Of CrossSection) = riv.GetCrossSections
            ' Pairs follow GetCrossSections order (highest computed station first), and a river
            ' with fewer than two cross sections adds nothing.
            For i = 0 To xss.Count - 2
                Dim us As CrossSection = xss(i)
                Dim ds As CrossSection = xss(i + 1)

                Dim segUserLen As Double = Math.Abs(us.RiverStationUser - ds.RiverStationUser)
                Dim CSTLen As Double = Math.Abs(us.DistanceFromEndOfRiver - ds.DistanceFromEndOfRiver)
                UserSTLen += segUserLen
                ComputedSTLen += CSTLen
            Next
        Next
        Return UserSTLen / ComputedSTLen
    End Function

    Public Function GetCrossSection(ByVal xsId As Integer) As RiverMap.CrossSection
        ' Returns the first cross section with that ID, or Nothing.
        Return CrossSections.Where(Function(xs) xs.ID = xsId).FirstOrDefault
    End Function

    Public Function GetCrossSectionsOnReach(ByVal rchName As String) As List(Of RiverMap.CrossSection)

        ' The null-conditional keeps a cross section with no Reach from throwing; its reach name
        ' reads as Nothing.
        Dim qryjoin = From xs In CrossSections
                      Where xs.Reach?.Name = rchName
                      Select xs

        Return qryjoin.ToList

    End Function

    Public Function GetCrossSectionsOnRiver(ByVal riverName As String) As List(Of RiverMap.CrossSection)
        ' GetRiver returns Nothing for an unknown name, so the river must exist or this line
        ' throws.
        Dim revReaches As List(Of RiverMap.Reach) = GetRiver(riverName).GetReachesUpstreamToDownstream
        Dim xss As New List(Of CrossSection)
        For Each rch In revReaches
            xss.AddRange(GetCrossSectionsOnReach(rch.Name))
        Next


        ' Sorting by computed station, highest first, sets the final order regardless of the order
        ' the reaches were visited in.
        xss = (From xs In xss Order By xs.RiverStationComputed_WithRMM Descending Select xs).ToList
        Return xss
    End Function

    Public Function GetXSonRiverbyRS(ByVal riverName As String, ByVal xsRS As Double) As RiverMap.CrossSection
        Dim xss As List(Of RiverMap.CrossSection) = GetCrossSectionsOnRiver(riverName)
        For Each xs In xss
            ' Matching is exact Double equality against the stored user station.
            If xs.RiverStationUser = xsRS Then
                Return xs
            End If
        Next
        Return Nothing
    End Function

    Public Sub RenameXS(ByVal riverName As String, ByVal xsRS As Double, ByVal newRS As Double)
        'Change the User entered River Station value
        Dim xss As List(Of RiverMap.CrossSection) = GetCrossSectionsOnRiver(riverName)
        For Each xs In xss
            ' Only the first cross section whose user station matches is changed. The list is not
            ' re-sorted afterwards.
            If xs.RiverStationUser = xsRS Then
                xs.RiverStationUser = newRS
                Exit Sub
            End If
        Next
    End Sub

    Public Function ContainsRiver(ByVal rivName As String) As Boolean
        Return (GetRiver(rivName) IsNot Nothing)
    End Function

    Public Function GetRiver(ByVal rivName As String) As River
        ' With duplicate names, the first river in Rivers wins.
        Return Rivers.Where(Function(r) r.Name = rivName).FirstOrDefault
    End Function

    Public Function ContainsReach(river As River, reachName As String) As Boolean
        Return (GetReach(river, reachName) IsNot Nothing)
    End Function

    Public Function GetReach(ByVal riverName As String, ByVal reachName As String) As RiverMap.Reach
        Return GetReach(GetRiver(riverName), reachName)
    End Function

    ''' <summary>
    ''' Searches by reach ID across every river's reaches and returns the first match, or Nothing.
    ''' </summary>
    Public Function GetReach(ByVal fid As Integer) As RiverMap.Reach
        For Each rv In Rivers
            For Each rch In rv.Reaches
                If rch.ID = fid Then
                    Return rch
                End If
            Next
        Next
        Return Nothing

    End Function

    Public Function GetReach(ByVal river As RiverMap.River, ByVal reachName As String) As RiverMap.Reach
        ' An unknown river arrives as Nothing, and the null-conditional then returns Nothing
        ' instead of throwing.
        Return river?.Reaches.Where(Function(r) r.Name = reachName).FirstOrDefault
    End Function

    Public Function Contains2DArea(d2Name As String) As Boolean
        Return (Get2DArea(d2Name) IsNot Nothing)
    End Function

    Public Function Get2DArea(d2Name As String) As Mesh
        Return Meshes.Where(Function(r) r.Name = d2Name).FirstOrDefault
    End Function

    <DebuggerDisplay("{Name}")>
    Public MustInherit Class PrimaryGeometricElement
        Public Name As String
        Public ID As Integer
        Public Errors As New List(Of GeometryError)
        Public Sub AddError(ByVal errMsg As String)
            Errors.Add(New GeometryError(errMsg, "", GeometryErrorLevel.Fatal))
        End Sub
    End Class

    Public Class StorageArea
        Inherits PrimaryGeometricElement
    End Class
    Public Class Mesh
        Inherits PrimaryGeometricElement
        Public CellCount As Integer
        Public NonVirtualCellCount As Integer
        Public FaceCount As Integer
        Public FacePointCount As Integer
        Public CellAverageSize As Double
        Public PropertyTablesState As RasMapperLib.Mesh.PropertyTablesState
    End Class

    <DebuggerDisplay("{Name}")>
    Public Class River
        Public Name As String
        Public Reaches As List(Of Reach)
        Public UserStationing As UserStationingComputer
        Public CombinedPolyline As Polyline
        ''' <summary>
        ''' Marks where each reach begins on this combined polyline.
        ''' </summary>
        Public CumulativeSegLengths As Double() 'length is number of points on combined polyline minus 1

        Public Sub New()
            Reaches = New List(Of Reach)
        End Sub

        ''' <summary>
        ''' Adds up reach lengths only. The connecting segments between reaches that
        ''' GetUpstreamDistanceAlongRiver counts are not included.
        ''' </summary>
        Public ReadOnly Property Length As Double
            Get
                Return Reaches.Sum(Function(rch) rch.Length)
            End Get
        End Property

        ''' <summary>
        ''' Walks reaches upstream to downstream. Each reach advances the index by its
        ''' CumulativeSegLengths count plus one joining segment. For example, if the first reach has
        ''' 3 entries, the second reach starts at index 4. Returns -1 when the reach is not on the
        ''' ordered chain or when an earlier reach has no lengths.
        ''' </summary>
        Public Function ReachStartingSegmentIndex(reach As Reach) As Integer
            Dim segIndex As Integer = 0
            For Each r In GetReachesUpstreamToDownstream()
                If r.Equals(reach) Then
                    Return segIndex
                End If
                If r.CumulativeSegLengths Is Nothing Then Return -1
                segIndex += r.CumulativeSegLengths.Count + 1
            Next
            Return -1
        End Function

        ''' <summary>
        ''' The downstream end is the first reach whose downstream connection is missing or does not
        ''' carry this river onward. From there the loop steps upstream, taking the first upstream
        ''' reach of the same river at each connection. Reaches not on that single chain are left
        ''' out. The single-reach case returns a copy, so callers may reverse the result without
        ''' touching Reaches.
        ''' </summary>
        Public Function GetReachesDownstreamToUpstream() As List(Of Reach)
            If Reaches.Count = 1 Then
                Return Reaches.ToList
            End If
            '1) Find most downstream Reach
            Dim dsReach As Reach = Reaches.FirstOrDefault(Function(rch) rch.DownstreamConnection.IsMissing OrElse Not rch.DownstreamConnection.ConnectsDownstream(Me))
            'Return a blank list if the downstream-most Reach cannot be determined.
            Dim revReaches As New List(Of Reach)
            If dsReach Is Nothing Then Return revReaches
            '2) Order Reaches from downstream upstream
            revReaches.Add(dsReach)
            Dim currentReach As Reach = dsReach


            Do
                Dim uscnx = currentReach.UpstreamConnection
                ' Reaching a missing connection or a Nothing connection ends the chain at the
                ' current reach.
                If uscnx Is Nothing OrElse uscnx.IsMissing Then Exit Do
                Dim nextUpReach = uscnx.USReaches.FirstOrDefault(Function(rch) rch.River Is Me)
                If nextUpReach Is Nothing Then Exit Do
                ' Stops a chain that loops back to its starting reach; without this check the loop
                ' would never end.
                If nextUpReach Is dsReach Then Exit Do 'this occurs in 3d circular rivers?
                revReaches.Add(nextUpReach)
                currentReach = nextUpReach
            Loop

            Return revReaches

        End Function

        Public Function GetReachesUpstreamToDownstream() As List(Of Reach)
            ' Reversing in place is harmless because GetReachesDownstreamToUpstream always returns
            ' a new list.
            Dim revReaches As List(Of Reach) = GetReachesDownstreamToUpstream()
            revReaches.Reverse()
            Return revReaches

        End Function

        Public Function GetCrossSections() As List(Of CrossSection)
            Dim revReaches As List(Of RiverMap.Reach) = GetReachesUpstreamToDownstream()
            Dim xss As New List(Of CrossSection)
            For Each rch In revReaches
                xss.AddRange(rch.CrossSections)
            Next

            ' Re-sorted by computed station, highest first, across all reaches.
            Return (From xs In xss Order By xs.RiverStationComputed_WithRMM Descending Select xs).ToList
        End Function

    End Class

    Public Class Reach
        Inherits PrimaryGeometricElement

        ''' <summary>
        ''' Back-reference to the owning river; GetUpstreamDistanceAlongRiver and
        ''' CrossSection.GetFullyQualifiedName read through it.
        ''' </summary>
        Public River As River
        Public Length As Double
        Public SegmentCount As Integer 'per River Mapper, not useful to think of a 2D Reach as tied to internal mesh
        Public CrossSections As New List(Of CrossSection)
        Public CumulativeSegLengths As Double()

        Public UpstreamConnection As ConnectionElement
        Public DownstreamConnection As ConnectionElement

        ''' <summary>
        ''' Sums the length of every reach above this one. After each reach it adds one connecting
        ''' segment of the river's combined polyline, found at the running segment count. For
        ''' example, a first reach of length 100 with 4 segments, followed by polyline segment 4 of
        ''' length 5, puts the second reach at 105. River.CombinedPolyline must be set. If this
        ''' reach is not on the chain, the full total is returned.
        ''' </summary>
        Public Function GetUpstreamDistanceAlongRiver() As Double
            Dim revReaches As List(Of Reach) = River.GetReachesDownstreamToUpstream
            revReaches.Reverse()

            Dim dist As Double = 0.0
            Dim compSegCount As Integer = 0
            For Each rch In revReaches
                If rch Is Me Then Return dist
                dist += rch.Length
                compSegCount += rch.SegmentCount
                ' The bounds check skips the connecting segment after the last reach, where no
                ' polyline segment remains.
                If compSegCount < River.CombinedPolyline.SegmentCount Then
                    dist += River.CombinedPolyline.Segment(compSegCount).Length
                    compSegCount += 1
                End If
            Next
            Return dist

        End Function

        Public Sub SortCrossSections()
            ' Orders by distance from the top of the reach, smallest first, breaking ties by user
            ' station, highest first. This upstream-first order is what UpstreamCrossSection,
            ' DownstreamCrossSection and the CrossSection neighbor methods rely on.
            CrossSections = (From xs In CrossSections Order By xs.DistanceFromTopOfReach, xs.RiverStationUser Descending Select xs).ToList
        End Sub

        Public Function UpstreamCrossSection() As CrossSection
            Return CrossSections.FirstOrDefault
        End Function

        Public Function DownstreamCrossSection() As CrossSection
            Return CrossSections.LastOrDefault
        End Function

        ''' <summary>
        ''' One shared instance for all callers, so its fields must not be changed.
        ''' </summary>
        Public Shared ReadOnly MissingReach As New Reach

    End Class
    Public MustInherit Class ConnectionElement
        Inherits PrimaryGeometricElement
        'Upstream
        Public USReaches As New List(Of Reach)

        'Downstream
        Public DSReaches As New List(Of Reach)

        Public Function IsMissing() As Boolean
            ' A negative ID marks a missing connection; MissingConnection uses -1.
            Return ID < 0
        End Function

        Public Overridable Function ConnectsUpstream(riv As River) As Boolean
            ' True when any upstream reach belongs to the given river.
            Return USReaches.Select(Function(rch) rch.River).Contains(riv)
        End Function

        Public Overridable Function ConnectsDownstream(riv As River) As Boolean
            Return DSReaches.Select(Function(rch) rch.River).Contains(riv)
        End Function
    End Class
    Public Class Junction
        Inherits ConnectionElement
    End Class
    Public Class D2Connection
        Inherits ConnectionElement
    End Class
    ''' <summary>
    ''' Never connects either way and reports IsMissing, so reach ordering treats it as the end of a
    ''' river.
    ''' </summary>
    Public Class MissingConnection
        Inherits ConnectionElement
        Public Sub New()
            Name = "MissingConnection"
            ID = -1

        End Sub
        Public Overrides Function ConnectsUpstream(riv As River) As Boolean
            Return False
        End Function
        Public Overrides Function ConnectsDownstream(riv As River) As Boolean
            Return False
        End Function
    End Class
    ''' <summary>
    ''' Also never connects, but its ID keeps the default 0, so IsMissing is False. The upstream
    ''' walk in GetReachesDownstreamToUpstream still reads its USReaches.
    ''' </summary>
    Public Class ExternalConnection
        Inherits ConnectionElement
        Public Overrides Function ConnectsUpstream(riv As River) As Boolean
            Return False
        End Function
        Public Overrides Function ConnectsDownstream(riv As River) As Boolean
            Return False
        End Function
    End Class

    Public Class CrossSection
        Inherits PrimaryGeometricElement

        Public Reach As Reach
        Public RiverStationUser As Double 'the river station entered by the user
        Public RiverStationComputed_WithRMM As Double 'Measure along river, in user units
        Public IsInterpolated As Boolean

        ''' <summary>
        ''' NaN means not computed yet, and any arithmetic with it yields NaN.
        ''' </summary>
        Public DistanceFromTopOfReach As Double = Double.NaN
        Public DistanceFromEndOfRiver As Double = Double.NaN

        Public ChannelStation As Double
        Public LeftBankStation As Single
        Public RightBankStation As Single
        Public LeftOBLength As Single
        Public RightOBLength As Single
        Public ChannelLength As Single

        Public IneffectiveFlowArea As List(Of IneffectiveAreas)
        Public ManningsNValues As List(Of NValues)
        Public Levees As List(Of Levees)
        Public BlockedObstructions As List(Of BlockedObstructions)

        Public Description As String

        Public Function GetFullyQualifiedName() As String
            ' Needs both Reach and Reach.River set; joins river name, reach name and user station
            ' with spaces.
            Return Reach.River.Name & " " & Reach.Name & " " & RiverStationUser.ToString
        End Function


        ''' <summary>
        ''' Finds the neighbor by position in the reach's sorted list, so it never crosses into
        ''' another reach. Returns Nothing at the last cross section, when there is no reach, or
        ''' when this cross section is not in the list.
        ''' </summary>
        Public Function DownstreamCrossSection() As CrossSection
            If Reach Is Nothing Then Return Nothing
            Dim currentXSIndex As Integer = Reach.CrossSections.IndexOf(Me)
            If currentXSIndex = -1 Then Return Nothing
            If currentXSIndex < Reach.CrossSections.Count - 1 Then
                Return Reach.CrossSections(currentXSIndex + 1)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Mirror of DownstreamCrossSection: returns Nothing at index 0, without a reach, or when
        ''' not found.
        ''' </summary>
        Public Function UpstreamCrossSection() As CrossSection
            If Reach Is Nothing Then Return Nothing
            Dim currentXSIndex As Integer = Reach.CrossSections.IndexOf(Me)
            If currentXSIndex = -1 Then Return Nothing
            If currentXSIndex > 0 Then
                Return Reach.CrossSections(currentXSIndex - 1)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Only the user station changes; the reach's list keeps its order until SortCrossSections
        ''' runs again.
        ''' </summary>
        Public Sub Rename(ByVal newXS As Double)
            'Change the User entered River Station value
            RiverStationUser = newXS
        End Sub

    End Class

    Public Class FlowPathLine
        Inherits PrimaryGeometricElement

        Public NPoints As Integer
        Public Length As Double

    End Class

    Public Class BankPoint

        Public Bankline As Bankline
        Public StationFraction As Double
        Public Point As PointM

    End Class

    Public Class Bankline
        Inherits PrimaryGeometricElement

        Public NPoints As Integer
        Public Length As Double

    End Class

    Public Class IneffectiveAreas

    End Class

    Public Class NValues

    End Class

    Public Class Levees

    End Class

    Public Class BlockedObstructions

    End Class

    Public Class RiverStation
        Inherits PrimaryGeometricElement

        Public RiverName As String
        Public UserStation As Single

        ''' <summary>
        ''' Sets only the river name and station; the inherited Name and ID keep their defaults.
        ''' </summary>
        Public Sub New(ByVal rivName As String, ByVal uSta As Single)
            RiverName = rivName
            UserStation = uSta

        End Sub

    End Class

End Class

''' <summary>
''' Pairs a storage area ID with a list of integer point indices that callers fill.
''' </summary>
<DebuggerDisplay("Storage Area {ID}: {MPs.Count} points")>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class SAMap
    Public ID As Integer
    Public MapPoints As New List(Of Integer)
    Public Sub New(ByVal ID As Integer)
        Me.ID = ID
    End Sub
End Class
<DebuggerDisplay("Cell {Index}: {MapPoints.Count} points")>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class SlopingCellMap
    Public Index As Integer
    Public MapPoints As List(Of SlopingCellPoint)
    ''' <summary>
    ''' Keeps the caller's list by reference, so later changes to it show up here.
    ''' </summary>
    Public Sub New(ByVal cellIndex As Integer, ByVal D2MapCellPoints As List(Of SlopingCellPoint))
        Index = cellIndex
        MapPoints = D2MapCellPoints
    End Sub
End Class
<System.Runtime.InteropServices.ComVisible(False)>
Public Structure SlopingCellPoint
    Dim Index As Integer
    Dim FPPrevWeights As Single()
    Dim VelocityWeights As Single()
    ''' <summary>
    ''' If no velocity weights are given, VelocityWeights stays Nothing.
    ''' </summary>
    Public Sub New(ByVal index As Integer, ByVal fpWeights As Single(), Optional ByVal velocityWeights As Single() = Nothing)
        Me.Index = index
        Me.FPPrevWeights = fpWeights
        Me.VelocityWeights = velocityWeights
    End Sub
End Structure
<System.Runtime.InteropServices.ComVisible(False)>
Public Class SlopingMeshMap
    Inherits MeshMap


    Public Cells As List(Of SlopingCellMap)

    ''' <summary>
    ''' Faces and facepoints go to the MeshMap base; the cells are kept here.
    ''' </summary>
    Public Sub New(ByVal meshIndex As Integer, ByVal d2MapCells As List(Of SlopingCellMap), faces As List(Of Integer), facepoints As List(Of Integer))
        MyBase.New(meshIndex, faces, facepoints)
        Me.Cells = d2MapCells
    End Sub

    Public Overrides Function UniqueCells() As List(Of Integer)
        ' Returns one index per entry, in Cells order; nothing is removed here.
        Return (From cell In Cells Select cell.Index).ToList
    End Function

    ''' <summary>
    ''' True when the facepoint is one of this area's unique facepoints.
    ''' </summary>
    Public Function Contains(fpIdx As Integer) As Boolean
        Return UniqueFacePoints.Contains(fpIdx)
    End Function

End Class

End Namespace
