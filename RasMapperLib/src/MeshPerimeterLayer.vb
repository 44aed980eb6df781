' Perimeters of 2D flow areas as a polygon layer tied to the flow area layer it wraps. New
' features get a unique name flagged as default; modified ones make the geometry's flow area mark
' its mesh inputs as changed. An explicit rename clears the default flag, and saving always goes
' through the 503 routine.
Imports H5Assist
Imports RasMapperLib.EditLayers
Imports System.Drawing.Drawing2D



''' <summary>
''' This is used to create multiple perimeters.
''' </summary>
Public Class MeshPerimeterLayer
    Inherits MeshPolygonLayer
    Implements IVirtualFeatureLayer

    Private Const sPerimeter As String = "Perimeter"

    ''' <summary>
    ''' Uses the flow areas' HDF group rather than one of its own.
    ''' </summary>
    Private _HDFGroupName As String = "Geometry/2D Flow Areas"
    Public Overrides ReadOnly Property HDFGroupName() As String
        Get
            Return _HDFGroupName
        End Get
    End Property

    Public Overrides Property SimpleFeatureTypeName As String = sPerimeter


    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Perimeters"
        End Get
    End Property

    Private _meshLayer As RASD2FlowArea
    Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return _meshLayer
        End Get
    End Property

    Private _FeatureColumnName As String = sPerimeter
    Public Overrides ReadOnly Property FeatureColumnName() As String
        Get
            Return _FeatureColumnName
        End Get
    End Property


    Public Sub New(ByVal meshLyr As RASD2FlowArea)
        MyBase.New("Perimeters", meshLyr.Geometry)
        _meshLayer = meshLyr
    End Sub


    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' The polygon column is named with the same constant FeatureColumnName returns, so the two
        ' stay equal.
        AddAttributeColumn(sPerimeter, GetType(Polygon), Nothing, DataColumnViewState.FreeRange)
    End Sub

    Public Overrides Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer)
        HDFSaveFeatureTable_503(hw)
    End Sub



    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' Only adds and modifications are handled here; deletions are processed by the base only.
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            For Each fid In args.FeatureIndicesChanged
                SetupNewPerimeter(fid)
            Next
        ElseIf args.ChangeType = FeatureChangedType.FeatureModified Then
            For Each fid In args.FeatureIndicesChanged
                ' If Geometry is Nothing, the whole call is skipped.
                Geometry?.D2FlowArea.NotifyMeshInputsChanged(fid)
            Next
        End If
    End Sub
    Protected Overrides Sub ResetFeatureAttributes(ByVal fid As Integer)
        MyBase.ResetFeatureAttributes(fid)
    End Sub

    Public Overrides Sub SetFeatureName(ByVal fid As Integer, ByVal newName As String)
        ' Writes the Name column directly and clears the default flag, so the name is from then on
        ' treated as chosen by the user.
        Me.FeatureRow(fid).Item("Name") = newName
        SetIsDefaultName(fid, False)
    End Sub


    Private Sub SetupNewPerimeter(ByVal fid As Integer)
        SetUniqueFeatureName(fid)
        SetIsDefaultName(fid, True)
    End Sub

    Public Overrides Function GetFeatureEditor() As RasMapperLib.EditLayers.FeatureEditor
        ' Each call returns a new editor bound to this layer.
        Return New EditLayers.MeshPerimeterEditor(Me)
    End Function

End Class
