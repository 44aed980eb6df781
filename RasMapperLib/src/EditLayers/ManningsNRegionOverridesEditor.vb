' Polygon editor for Manning's n override regions: closing a feature that still has a default name
' prompts for its name and n value, and the feature menu opens a table editor over the Name and
' n_Value columns.
Namespace EditLayers
    Public Class ManningsNRegionOverridesEditor : Inherits PolygonFeatureEditor

        Private _enforceUnique As Boolean
        Private _nRegions As ManningsNPolygonLayer

        Public Sub New(nRegionOverrides As ManningsNPolygonLayer, enforceUniqueNames As Boolean)
            MyBase.New(nRegionOverrides)

            _nRegions = nRegionOverrides
            _enforceUnique = enforceUniqueNames
        End Sub

        Public Overrides Sub OnTreeviewLayerRightClicked(cms As ContextMenuStrip)
            MyBase.OnTreeviewLayerRightClicked(cms)
        End Sub

        Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)

            cms.Items.Add("Edit Override Regions", Nothing, Sub(ob As Object, ev As EventArgs)

                                                                EditRegionsinTable(fid)

                                                            End Sub)

        End Sub

        Private Sub EditRegionsinTable(fid As Integer)
            '' Edit the selected feature in table
            Dim headers As New List(Of String)
            headers.Add("Name")
            headers.Add("n_Value")

            ' The table form is shown modally and disposed only after ShowDialog returns.
            Dim pltableForm As PolylineEditorTable = New PolylineEditorTable(Me, fid, headers)
            pltableForm.ShowDialog()
            pltableForm.Dispose()

        End Sub

        Protected Overrides Function OnFeatureClosing(fid As Integer) As Boolean

            ' A veto from the base class wins before any dialog is shown.
            If Not MyBase.OnFeatureClosing(fid) Then
                Return False
            End If

            If _nRegions.GetIsDefaultName(fid) Then
                ' The ordinal of the n_Value column is passed to the dialog together with the
                ' unique-name flag given to the constructor.
                Dim colIndex = _nRegions.FeatureTable().Columns("n_Value").Ordinal
                Dim nrDlg As ManningsNValuePolygonEditorDialog = New ManningsNValuePolygonEditorDialog(_nRegions, colIndex, _enforceUnique)
                nrDlg.ShowDialog()
                If nrDlg.Result Then
                    _nRegions.SetFeatureName(fid, nrDlg.Description)
                    _nRegions.SetManningNValue(fid, CSng(nrDlg.nValue))
                End If

                Dim accepted As Boolean = nrDlg.Result
                nrDlg.Dispose()
                ' Returns the dialog's Result, so cancelling reports False just as a base veto
                ' does; a feature whose name is not the default closes without a prompt.
                Return accepted
            Else
                Return True
            End If

        End Function

    End Class


End Namespace
