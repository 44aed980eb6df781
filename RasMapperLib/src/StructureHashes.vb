''' <summary>
''' This defines a row in a structure list.  It is currently implemented as a folder that contains modern structure layers, but can also be obtained from a legacy project data file.
''' </summary>
Public Class StructureIdentifier
    ''' <summary>
    ''' An identifier names either a connection or a river, reach and station. A non-empty
    ''' Connection decides which, and Matches then ignores the other fields.
    ''' </summary>
    Public River As String
    Public Reach As String
    Public RiverStation As String
    Public Connection As String
    Public PumpStation As String
    Public Sub New(ByVal riv As String, ByVal rch As String, ByVal rs As String, ByVal conn As String, ByVal pumpStationName As String)
        Me.New(riv, rch, rs, conn)
        PumpStation = pumpStationName
    End Sub
    ''' <summary>
    ''' A pump station is identified by its name alone.
    ''' </summary>
    Public Shared Function FromPumpStationName(ByVal pumpStationName As String) As StructureIdentifier
        Return New StructureIdentifier(Nothing, Nothing, Nothing, Nothing, pumpStationName)
    End Function
    Public Shared Function NewPumpStationID(ByVal pumpStationName As String) As StructureIdentifier
        Return FromPumpStationName(pumpStationName)
    End Function
    Public Sub New(ByVal riv As String, ByVal rch As String, ByVal rs As String, ByVal conn As String)
        River = riv
        Reach = rch
        RiverStation = rs
        Connection = conn
    End Sub
    Public Sub New(ByVal riv As String, ByVal rch As String, ByVal rs As String)
        River = riv
        Reach = rch
        RiverStation = rs
    End Sub
    Public Sub New(ByVal conn As String)
        Connection = conn
    End Sub
    Public Function IsConnection() As Boolean
        ' Only a null or empty Connection counts as no connection. IsLateralStructure is the plain
        ' negation, so every identifier without a connection name is treated as lateral.
        If String.IsNullOrEmpty(Connection) Then Return False Else Return True
    End Function
    Public Function IsLateralStructure() As Boolean
        Return Not (IsConnection)
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' Hashes only what Matches compares, trimmed, so identifiers that match hash alike.
        If Not String.IsNullOrEmpty(PumpStation) Then Return PumpStation.Trim.GetHashCode
        If String.IsNullOrEmpty(Connection) Then Return (River?.Trim & Reach?.Trim & RiverStation?.Trim).GetHashCode
        Return Connection.Trim.GetHashCode
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Matches(TryCast(obj, StructureIdentifier))
    End Function
    ''' <summary>
    ''' Text is compared after Trim, so surrounding spaces never matter. This instance's Connection
    ''' alone picks the branch, and the other identifier's missing fields read as empty.
    ''' </summary>
    Public Function Matches(ByVal otherStructure As StructureIdentifier) As Boolean
        If otherStructure Is Nothing Then Return False
        If Not String.IsNullOrEmpty(PumpStation) OrElse Not String.IsNullOrEmpty(otherStructure.PumpStation) Then
            Return PumpStation?.Trim = otherStructure.PumpStation?.Trim
        End If
        If String.IsNullOrEmpty(Connection) Then
            If River.Trim = otherStructure.River?.Trim AndAlso Reach.Trim = otherStructure.Reach?.Trim AndAlso RiverStation.Trim = otherStructure.RiverStation?.Trim Then
                Return True
            Else
                Return False
            End If
        Else
            If Connection.Trim = otherStructure.Connection?.Trim Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
End Class
''' <summary>
''' Item defines an output structure at one river station.  It can be the combination of the original structure (plus whatever ineffective and other internal results are 
''' imported). It also can used to define an individual group of open culverts, bridge openingas, etc..
''' </summary>
Public Class StructureGroupIdentifier
    Public StructureID As StructureIdentifier
    Public GroupName As String
    Public Sub New(ByVal structureID As StructureIdentifier, ByVal groupName As String)
        Me.StructureID = structureID
        Me.GroupName = groupName
    End Sub
    Public Sub New(ByVal riv As String, ByVal rch As String, ByVal rs As String, ByVal conn As String, ByVal groupname As String)
        StructureID = New StructureIdentifier(riv, rch, rs, conn)
        Me.GroupName = groupname
    End Sub
    Public Overrides Function GetHashCode() As Integer
        Return (StructureID.GetHashCode & GroupName).GetHashCode
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Matches(TryCast(obj, StructureGroupIdentifier))
    End Function
    Public Function Matches(ByVal otherGroup As StructureGroupIdentifier) As Boolean
        If otherGroup Is Nothing Then Return False
        ' On top of the structure match, group names must match exactly, with no trimming.
        If StructureID.Matches(otherGroup.StructureID) AndAlso GroupName = otherGroup.GroupName Then
            Return True
        Else
            Return False
        End If
    End Function


End Class
