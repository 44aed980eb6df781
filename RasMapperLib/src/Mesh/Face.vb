' Face links two cells (cellA, cellB) and two facepoints (fpA, fpB) by index, and its methods
' resolve orientation relative to whichever cell asks. Seen from cellA, the face runs fpA to fpB;
' seen from cellB it runs fpB to fpA, so the two neighbouring cells walk the shared face in
' opposite directions. Most lookups throw ArgumentException when the given index is not one of the
' face's own. FaceValues pairs two single values with a HydraulicConnection that decides whether
' one or both are meaningful.
Option Strict On
Imports System.Runtime.InteropServices

Namespace Mesh

    ''' <summary>
    ''' Represents a frictional face between two cells (the infamous 'K' line)
    ''' </summary>
    ''' <remarks></remarks>
    <ComVisible(False)> _
    <DebuggerDisplay("(Cell: {cellA}->{cellB}, FacePoint: {fpA}->{fpB})")> _
    Public Class Face
        ' Really just a pointer to a facepoint

        Public fpA, fpB As Integer

        ''' <summary>
        ''' Both cells are Integer.MinValue, and a new instance is built on every call, so test with
        ''' IsNull rather than by reference.
        ''' </summary>
        Public Shared Function NullFace() As Face
            Return New Face(Integer.MinValue, Integer.MinValue)
        End Function

        Public InternalPoints As PointMs

        ''' <summary>
        ''' -1 in every index slot marks it as unassigned.
        ''' </summary>
        Public Sub New()
            fpA = -1
            fpB = -1
            InternalPoints = Nothing
            cellA = -1
            cellB = -1
        End Sub

        ''' <summary>
        ''' Facepoints stay -1 until SetFPPrev and SetFPNext fill them.
        ''' </summary>
        Public Sub New(ByVal cellA As Integer, ByVal cellB As Integer)
            Me.cellA = cellA
            Me.cellB = cellB
            InternalPoints = Nothing
            fpA = -1
            fpB = -1
        End Sub

        ''' <summary>
        ''' Example: with cellA=3, cellB=7, fpA=10 and fpB=11, GetFPNext(3) returns 11 and
        ''' GetFPNext(7) returns 10.
        ''' </summary>
        Public Function GetFPNext(ByVal cellIdx As Integer) As Integer
            'facepointA -> facepointB -> facepointA
            If cellA = cellIdx Then Return fpB
            If cellB = cellIdx Then Return fpA
            Throw New ArgumentException("Err: myIdx '" & cellIdx.ToString & "' is not a member of this face.")
        End Function

        ''' <summary>
        ''' Mirror of GetFPNext: with the numbers above, GetFPPrev(3) returns 10 and GetFPPrev(7)
        ''' returns 11.
        ''' </summary>
        Public Function GetFPPrev(ByVal cellIdx As Integer) As Integer
            If cellA = cellIdx Then Return fpA
            If cellB = cellIdx Then Return fpB
            Throw New ArgumentException("Err: myIdx '" & cellIdx.ToString & "' is not a member of this face.")
        End Function

        ''' <summary>
        ''' Writes the slot that GetFPPrev reads for the same cell, so SetFPPrev(c, p) followed by
        ''' GetFPPrev(c) returns p.
        ''' </summary>
        Public Sub SetFPPrev(ByVal cellIdx As Integer, ByVal setTo As Integer)
            ' cellA is tested first, so if both cells hold the same index only fpA is ever written
            ' here.
            If cellA = cellIdx Then
                fpA = setTo
                Return
            End If
            If cellB = cellIdx Then
                fpB = setTo
                Return
            End If
            Throw New ArgumentException("Err: myIdx '" & cellIdx.ToString & "' is not a member of this face.")
        End Sub

        ''' <summary>
        ''' Writes the slot that GetFPNext reads for the same cell, which is the opposite slot from
        ''' SetFPPrev.
        ''' </summary>
        Public Sub SetFPNext(ByVal cellIdx As Integer, ByVal setTo As Integer)
            If cellA = cellIdx Then
                fpB = setTo
                Return
            End If
            If cellB = cellIdx Then
                fpA = setTo
                Return
            End If
            Throw New ArgumentException("Err: myIdx '" & cellIdx.ToString & "' is not a member of this face.")
        End Sub

        ''' <summary>
        ''' Throws rather than returning a sentinel when the index is not on this face.
        ''' </summary>
        Public Function OtherCell(ByVal cellIdx As Integer) As Integer
            'cellA -> cellB -> cellA
            If cellA = cellIdx Then Return cellB
            If cellB = cellIdx Then Return cellA
            Throw New ArgumentException("Err: myIdx '" & cellIdx.ToString & "' is not a member of this face.")
        End Function

        ''' <summary>
        ''' Unlike the lookups above, this check never throws.
        ''' </summary>
        Public Function IsEitherCell(ByVal cellIdx As Integer) As Boolean
            'cellA -> cellB -> cellA
            If cellA = cellIdx Then Return True
            If cellB = cellIdx Then Return True
            Return False
        End Function

        Public Function OtherFacepoint(ByVal fpIdx As Integer) As Integer
            If fpA = fpIdx Then Return fpB
            If fpB = fpIdx Then Return fpA
            Throw New ArgumentException("Err: myIdx '" & fpIdx.ToString & "' is not a member of this face.")
        End Function

        ''' <summary>
        ''' If the faces share both cells, cellA wins. Two unset faces match on -1, which cannot be
        ''' told apart from the no-match result.
        ''' </summary>
        Public Function CommonCell(ByVal otherFace As Face) As Integer
            ' no exception. Returns -1 if there is no common cell

            If cellA = otherFace.cellA OrElse cellA = otherFace.cellB Then Return cellA
            If cellB = otherFace.cellB OrElse cellB = otherFace.cellA Then Return cellB
            Return -1
        End Function

        ''' <summary>
        ''' Represents the index of the 'east' 2D area (left in a plan view) or edge-line
        ''' </summary>
        ''' <remarks></remarks>
        Public cellA As Integer

        ''' <summary>
        ''' Represents the index of the 'west' 2D area (right in a plan view) or edge-line
        ''' </summary>
        ''' <remarks></remarks>
        Public cellB As Integer

        Public MinimumElevation As Single

        ''' <summary>
        ''' Only the two cell indices are compared, so facepoints, internal points and elevation
        ''' play no part.
        ''' </summary>
        Public Function IsNull() As Boolean
            Dim nullFaceRef As Face = NullFace()
            If cellA = nullFaceRef.cellA AndAlso cellB = nullFaceRef.cellB Then Return True
            Return False
        End Function


    End Class

    <DebuggerDisplay("{DebuggerString}")> _
    Public Structure FaceValues
        ' V3 storage for the face-normal velocities and depths.

        Public ValueA, ValueB As Single
        Public HydraulicConnection As HydraulicConnection

        ''' <summary>
        ''' Every connection type except None and Levee counts as connected.
        ''' </summary>
        Public ReadOnly Property IsHydraulicallyConnected As Boolean
            Get
                Return HydraulicConnection <> HydraulicConnection.None AndAlso
                       HydraulicConnection <> HydraulicConnection.Levee
            End Get
        End Property

        Private ReadOnly Property DebuggerString As String
            Get
                ' When connected only ValueA is shown; otherwise both sides are shown, since they
                ' can differ.
                If IsHydraulicallyConnected Then
                    Return ValueA.ToString
                Else
                    Return "Disc: " & ValueA.ToString & " / " & ValueB.ToString
                End If
            End Get
        End Property

    End Structure

End Namespace
