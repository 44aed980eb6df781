' Shows the geometry validation errors of a RASGeometry as a read-only feature layer, with one row
' per error collection. AddError adds the collection's feature, fills the layer name, feature name
' and description columns, and keeps the collection object in a hidden column. Balloon text
' prefers that object's one-message-per-line text and falls back to the description column. Only
' polylines and descriptions are read from and written to HDF5, so the hidden column is empty
' after a load. Checking the layer on, or choosing the added menu item, reruns validation on the
' owning geometry.
Imports System.ComponentModel
Imports System.Windows.Forms
Public Class RASErrors
    Inherits FeatureLayer
    Implements IGeometryLayer

    Public Readonly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    Public Const sDescription = "Description"
    Public Const sErrorCollection = "Errors"
    Public Const sLayerName = "Layer Name"
    Public Const sFeatureName = "Feature Name"

    Public Const HDFGroupName As String = "Geometry/Errors"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public Overrides ReadOnly Property AllowEditing As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return sErrorCollection
        End Get
    End Property
    Public Sub New(geometry As RASGeometry)
        MyBase.New(sErrorCollection)
        Me.Geometry = geometry
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Me.AddAttributeColumn(sLayerName, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(sFeatureName, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sDescription, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        ' The column is typed as the base class so that both single-feature and intersection
        ' collections fit, and Invisible keeps the raw object out of the attribute view.
        AddAttributeColumn(sErrorCollection, GetType(GeometryErrorCollectionBase), Nothing, DataColumnViewState.Invisible)

    End Sub

    Protected Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader)
        HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName + "/Polyline", False, False)
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName + "/" + sDescription, sDescription, Nothing)
    End Sub

    Private Sub IGeometryLayer_HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        HDFLoadFeatureTable(hr)
    End Sub

    Protected Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer)
        HDF5Storage.WritePolylineFeatures(Me, hw, HDFGroupName + "/Polyline")
        HDF5Storage.WriteStringColumn(Me, hw, HDFGroupName + "/" + sDescription, sDescription)
    End Sub

    Private Sub IGeometryLayer_HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        HDFSaveFeatureTable(hw)
    End Sub

    Protected Overrides Sub OnLayerCheckChanged()
        MyBase.OnLayerCheckChanged()
        If Checked Then
            ' Validation runs only when the layer becomes checked; unchecking it does not
            ' validate.
            Geometry.ValidateGeometry(False)
        End If
    End Sub

    Public Sub AddError(errors As GeometryErrorCollectionBase)
        Dim feat = errors.GetCurrentFeature()
        ' A Nothing feature skips EnsureImmutable but is still passed to AddFeature.
        If Not feat Is Nothing Then feat.EnsureImmutable()
        AddFeature(feat)
        ' The columns are written to the last row, FeatureCount() - 1; with three error rows
        ' already present, this is index 3.
        Dim idx = FeatureCount() - 1
        SetDescription(idx, errors.GetErrorDescription())
        SetLayerName(idx, errors.GetLayerNames())
        SetFeatureName(idx, errors.GetFeatureNames())

        SetErrors(FeatureCount() - 1, errors)
    End Sub

    Public Sub ClearErrors()
        ClearFeatureTable()
    End Sub

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        ' Inserting at index 4 places the item after the base menu's first four items and needs at
        ' least four items to be present.
        Dim idx As Integer = 4
        Dim tmp As New ToolStripMenuItem("Validate Geometry", My.Resources.Validate_16, Sub(ob, ev)

                                                                                            ' The menu passes True, where the check-change
                                                                                            ' handler passes False.
                                                                                            Geometry.ValidateGeometry(True)
                                                                                        End Sub)
        ContextMenuStrip.Items.Insert(idx, tmp)

    End Sub

    Public Function GetDescription(errFid As Integer) As String
        Return FeatureTable().GetString(errFid, sDescription, "")
    End Function

    Public Sub SetDescription(errFid As Integer, desc As String)
        FeatureRow(errFid).Item(sDescription) = desc
    End Sub

    Public Function GetErrors(errFid As Integer) As GeometryErrorCollectionBase
        ' TryCast yields Nothing for an empty (DBNull) cell, such as rows read from HDF5, and
        ' GetBalloonText relies on this.
        Return TryCast(FeatureRow(errFid).Item(sErrorCollection), GeometryErrorCollectionBase)
    End Function

    Public Sub SetErrors(errFid As Integer, errors As GeometryErrorCollectionBase)
        FeatureRow(errFid).Item(sErrorCollection) = errors
    End Sub

    Public Function GetLayerName(fid As Integer) As String
        Return FeatureTable().GetString(fid, sLayerName, "")
    End Function

    Public Sub SetLayerName(fid As Integer, lyrName As String)
        FeatureRow(fid).Item(sLayerName) = lyrName
    End Sub


    ''' <summary>
    ''' Overridden to read the stored Feature Name column, so the name is that of the feature in
    ''' error.
    ''' </summary>
    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return FeatureTable().GetString(fid, sFeatureName, "")
    End Function

    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        FeatureRow(fid).Item(sFeatureName) = newName
    End Sub

    Protected Overrides Function GetBalloonText(fid As Integer) As String
        Dim errs = GetErrors(fid)
        ' Without a stored collection, the single-line description from the table is shown
        ' instead.
        If errs Is Nothing Then Return GetDescription(fid)
        Return errs.GetParsedErrorDescription()
    End Function
End Class
