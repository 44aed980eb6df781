' Deletes a set of features and keeps every attribute value of each removed row so Undo can put
' the rows back at their old FIDs. Apply and Undo both sort the FIDs from the same stored
' selection, so a slot in the saved row array always matches the same FID.
Namespace EditLayers.EditOperations
    ''' <summary>
    ''' Deletes one or more features from a feature editor. Deletes in reverse order so the lowest..
    ''' ..numbered index is done last.
    ''' </summary>
    Public Class DeleteFeatures
        Inherits EditOperation

        ''' <summary>
        ''' One entry per deleted FID, in ascending FID order, each holding every column value of
        ''' that row. It is filled only by Apply.
        ''' </summary>
        Private _rowData As List(Of Object)()

        Public Sub New(editLayer As FeatureEditor, selectedFeaturesToDelete As SelectedFeatureCollection)
            MyBase.New(editLayer, selectedFeaturesToDelete)
        End Sub

        Public Sub New(editLayer As FeatureEditor, selectedFeatureToDelete As SelectedFeature)
            MyBase.New(editLayer, selectedFeatureToDelete)
        End Sub

        Public Sub New(editLayer As FeatureEditor, fid As Integer)
            MyBase.New(editLayer, New SelectedFeature(fid))
        End Sub

        Public Overrides Sub Apply()
            ' Sorts ascending so that slot i pairs with fids(i). Example: the selection {7, 2, 5}
            ' becomes [2, 5, 7], and row 2's values go in slot 0.
            Dim fids() As Integer = Me._selectedFeatureCollection.FIDs.OrderBy(Function(f) f).ToArray
            ReDim _rowData(fids.Length - 1)
            ' Reads the rows from the highest FID down, but each row is stored in its sorted slot,
            ' so the order of reads does not change the pairing.
            For i As Integer = fids.Count - 1 To 0 Step -1
                Dim fid As Integer = fids(i)
                Dim dr As DataRow = Me._ftEditor.ActiveLayer.FeatureRow(fid)
                _rowData(i) = New List(Of Object)
                For j As Integer = 0 To Me._ftEditor.ActiveLayer.FeatureTable.Columns.Count - 1
                    _rowData(i).Add(dr(j))
                Next
            Next
            ' The rows are captured before the delete because they cannot be read once removed.
            Me._ftEditor.ActiveLayer.DeleteFeatureRange(fids)
        End Sub

        Public Overrides Sub Undo()
            Dim tbl As DataTable = Me._ftEditor.ActiveLayer.FeatureTable
            ' Re-sorts the same selection, giving the identical order Apply used to fill the saved
            ' rows.
            Dim fids() As Integer = Me._selectedFeatureCollection.FIDs.OrderBy(Function(f) f).ToArray
            Dim rowMap As New Dictionary(Of Integer, IList(Of Object))
            For i As Integer = 0 To fids.Count - 1
                Dim rowValues As List(Of Object) = _rowData(i)
                rowMap.Add(fids(i), rowValues)
            Next
            Me._ftEditor.ActiveLayer.InsertDatarowRange(rowMap)
        End Sub

        Public Overrides Function Label() As String
            Return "Delete Features: " & Me._selectedFeatureCollection.Count.ToString & ": "
        End Function

    End Class

End Namespace
