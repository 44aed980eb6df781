' Exposes a feature layer whose features are two-dimensional meshes. On top of the base layer it
' adds read-only cell, face and facepoint count columns and the mesh plot options. Lookups by
' feature id go through Mesh, which substitutes a null mesh for any feature that is not a
' MeshFV2D. ResetFeatureAttributes copies that mesh's three counts into the feature's row.
Option Strict On

Public Class MeshFeatureLayer
    Inherits FeatureLayer

#Region "Column Names"
    ''' <summary>
    ''' These column names are shared by LoadDefaultAttributeColumns, which creates the columns, and
    ''' ResetFeatureAttributes, which fills them, so a rename here changes both at once.
    ''' </summary>
    Const sCellCount As String = "Cells"
    Const sFaceCount As String = "Faces"
    Const sFacePointCount As String = "Facepoints"

#End Region

    Public Overrides Property SimpleFeatureTypeName As String = "Mesh"

    Public ReadOnly Property MeshCount As Integer
        Get
            Return Me.FeatureCount()
        End Get
    End Property

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        ' All three count columns are grayed out and are filled from the mesh's own counts by
        ' ResetFeatureAttributes.
        AddAttributeColumn(sCellCount, GetType(Integer), _featureColumnGroup,
                           DataColumnViewState.GrayedOut)
        AddAttributeColumn(sFaceCount, GetType(Integer), _featureColumnGroup,
                           DataColumnViewState.GrayedOut)
        AddAttributeColumn(sFacePointCount, GetType(Integer), _featureColumnGroup,
                           DataColumnViewState.GrayedOut)
    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim options As List(Of PlotOption) = MyBase.GetStaticPlotOptions()
        options.AddRange(MeshFV2D.GetAvailablePlotOptions(SharedData.DebugMode))
        Return options
    End Function

    Default Public ReadOnly Property Item(index As Integer) As MeshFV2D
        Get
            Return Me.Mesh(index)
        End Get
    End Property

    Public Function Mesh(fid As Integer) As MeshFV2D
        ' TryCast gives Nothing both for an empty slot and for a feature of another type, and in
        ' either case callers receive NullMesh() instead of Nothing.
        Dim m As MeshFV2D = TryCast(Me.Feature(fid), MeshFV2D)
        If m Is Nothing Then
            Return MeshFV2D.NullMesh()
        Else
            Return m
        End If
    End Function


    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Dim lst As New List(Of Type) From {
            GetType(MeshFV2D)
            }
        Return lst
    End Function

    Protected Overrides Sub ResetFeatureAttributes(fid As Integer)
        ' Each row is written from Mesh(fid), so a non-mesh feature gets the null mesh's counts
        ' rather than raising an error here.
        Me.FeatureRow(fid).Item(sCellCount) = Me.Mesh(fid).CellCount
        Me.FeatureRow(fid).Item(sFaceCount) = Me.Mesh(fid).FaceCount
        Me.FeatureRow(fid).Item(sFacePointCount) = Me.Mesh(fid).FacePointCount
    End Sub

    ''' <summary>
    ''' Draws from FeaturesOfType(Of MeshFV2D) instead of looping over feature ids, so the null-mesh
    ''' substitution in Mesh is not applied to this sequence.
    ''' </summary>
    Public Iterator Function Meshes() As IEnumerable(Of MeshFV2D)
        For Each mfv2 As MeshFV2D In Me.FeaturesOfType(Of MeshFV2D)()
            Yield mfv2
        Next
    End Function

End Class
