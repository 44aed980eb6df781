' Adds a range of features through the base operation, then copies attribute values from matching
' data rows onto them. The constructor requires exactly one data row per feature. Apply assumes
' the new features sit at the end of the layer and pairs them with the rows from the last one
' backwards; Undo is left entirely to the base operation.
Imports RasMapperLib.EditLayers

Namespace EditLayers.EditOperations
Public Class AddFeatureRangeWithAttributes
    Inherits AddFeatureRange

    Private _dataRowsToAdd As List(Of DataRow)
    Private _pasteInvalidValues As Boolean

    Public Sub New(editLayer As FeatureEditor, features As List(Of Feature), dataRows As List(Of DataRow), Optional pasteInvalidValues As Boolean = True)
        MyBase.New(editLayer, features)

        _pasteInvalidValues = pasteInvalidValues

        Dim success = True
        If Not features.Count = dataRows.Count Then success = False
        ' Throws ArgumentException when the counts differ, e.g. 3 features with 2 rows.
        If Not success Then Throw New ArgumentException("features and dataRows must be 1:1")

        _dataRowsToAdd = dataRows
    End Sub

    Public Overrides Sub Apply()
        MyBase.Apply()

        'Get the column names of what to restore
        Dim columnsToUpdate = _ftEditor.ActiveLayer.ColumnNames(GetType(Integer), GetType(Double), GetType(Single), GetType(String),
                                                                GetType(Int16), GetType(Byte), GetType(Decimal))

        Dim iCntr As Integer = 0
        ' Walks features from the end while stepping through rows from their end: with 10 features
        ' and 3 rows, features 9, 8 and 7 get rows 2, 1 and 0, and the loop stops after the third.
        For i = _ftEditor.ActiveLayer.FeatureCount - 1 To 0 Step -1
            'Restore the data value for this feature. Start at the last row
            If iCntr = _dataRowsToAdd.Count Then Exit For

            Dim dataRow = _dataRowsToAdd(_dataRowsToAdd.Count - 1 - iCntr)

            For j = 0 To columnsToUpdate.Count - 1
                ' Only numeric and string columns are copied, skipping the feature column, FID,
                ' blacklisted columns and any column the source row lacks.
                If columnsToUpdate(j) <> _ftEditor.ActiveLayer.FeatureColumnName AndAlso columnsToUpdate(j) <> "FID" AndAlso
                    Not _ftEditor.ActiveLayer.PasteAttributeBlackList.Contains(columnsToUpdate(j)) AndAlso dataRow.Table.Columns.Contains(columnsToUpdate(j)) Then
                    'If we aren't pasting invalid values, then if the datasource possesses a db null value, then we'll just skip this index
                    If _pasteInvalidValues OrElse Not IsDBNull(dataRow(columnsToUpdate(j))) Then _ftEditor.ActiveLayer.FeatureRow(i)(columnsToUpdate(j)) = dataRow(columnsToUpdate(j))

                    ' After a name is copied, layers that require unique names may rename the
                    ' feature, and any rename is reported.
                    If columnsToUpdate(j) = "Name" Then
                        Dim oldName = _ftEditor.ActiveLayer.GetFeatureName(i)
                        Dim newName = oldName
                        If _ftEditor.ActiveLayer.FeaturesRequireUniqueNames Then newName = _ftEditor.ActiveLayer.EnsureValidName(i, oldName)
                        If Not newName = oldName Then SharedData.ReportMessage("Renamed '" & oldName & "' to '" & newName & "' since unique names are required for this layer", False, False)
                        _ftEditor.ActiveLayer.SetFeatureName(i, newName)
                    End If
                End If
            Next

            iCntr += 1
        Next


    End Sub

    Public Overrides Sub Undo()
        MyBase.Undo()
    End Sub
End Class
End Namespace
