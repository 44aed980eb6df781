Imports Geospatial.Vectors
Imports Utility.Extensions.StringExtensions
Imports Geospatial.Rasters.Classifications
Imports Geospatial.Core
Imports Utility.Extensions
Imports Utility.Files
Imports System.Data
Imports System.Math
Imports Geospatial.Utility.Extensions
Imports Utility
Imports Geospatial.Rendering
Imports TiffAssist

Imports Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables

Partial Public Class LandCoverLayer
    Inherits Layer

    ''' <summary>
    ''' Names serve as keys in the parameter tables. Empty names, names with / or \, and names
    ''' roughly equal to "NoData" are rejected.
    ''' </summary>
    Public Shared Function IsValidClassificationName(ByVal className As String) As Boolean
        If String.IsNullOrEmpty(className) Then Return False
        '  It can't have slashes in it or entire string can't equal "NoData".
        If className.Contains("/") OrElse className.Contains("\") Then Return False
        If className.RoughlyEquals("NoData") Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Empty names become "(Empty)" and slashes become dashes. A name matching "NoData" comes back
    ''' unchanged.
    ''' </summary>
    Public Shared Function SanitizeClassificationName(ByVal className As String) As String
        If IsValidClassificationName(className) Then Return className
        If String.IsNullOrEmpty(className) Then Return "(Empty)"
        className = className.Replace("/"c, "-"c).Replace("\"c, "-"c)
        Return className
    End Function

    ''' <summary>
    ''' Distinct valid class names used by the override polygons.
    ''' </summary>
    Private Function GetValidClassificationNames() As HashSet(Of String)
        Dim [set] = New HashSet(Of String)()
        For i As Integer = 0 To _overridePolygonLayer.FeatureCount() - 1
            Dim className = _overridePolygonLayer.GetClassificationName(i)
            If IsValidClassificationName(className) Then
                [set].Add(className)
            End If
        Next
        Return [set]
    End Function

#Region " static "

    '''<summary>Creates a table reflecting the given parameters and classification.</summary>
    ''' <param name="classification">The <see cref="IClassification">Classification</see> to include the variables for.</param>
    ''' <param name="parameters">The <see cref="ParameterSet">variables</see> to export.</param>
    ''' <returns>A DataTable with columns corresponding to the Classification ID, ClassName, and the variables in the ParameterSet.  Each row is filled in with the parameter values for each Classification.</returns>
    Public Shared Function GetClassificationVariablesAsDataTable(ByVal classification As IClassification, ByVal parameters As ParameterSet) As System.Data.DataTable
        If parameters Is Nothing Then parameters = New ParameterSet()
        '  Create a table.
        Dim tbl As New System.Data.DataTable()
        ' Name and ID are read-only so the editor changes only parameter values.
        Dim classNamecolumn As DataColumn = New DataColumn("Name", GetType(String))
        Dim UserIDColumn As DataColumn = New DataColumn(DTID, GetType(Integer))
        classNamecolumn.ReadOnly = True
        UserIDColumn.ReadOnly = True
        ' ID is added before Name, so the columns run ID, Name, then one per parameter.
        tbl.Columns.Add(UserIDColumn)
        tbl.Columns.Add(classNamecolumn)
        '  Create a column for each of the  parameters
        For i As Integer = 0 To parameters.Count - 1
            tbl.Columns.Add(New DataColumn(parameters(i).VariableName, GetType(Single)))
        Next

        If classification IsNot Nothing Then
            '  Fill the data.

            For Each Item In classification.GetAllClassifications()
                '  Add a new row to the table.
                Dim row As DataRow = tbl.NewRow()
                row(classNamecolumn) = Item.Value
                row(UserIDColumn) = Item.Key

                AssignColumnsInRow(row, Item.Value, parameters)

                '  Then add the row to the table.
                tbl.Rows.Add(row)
            Next
        End If

        Return tbl

    End Function

    ''' <summary>Assign values to row, based on the ParameterSet and the ClassName of the row.</summary>
    Private Shared Sub AssignColumnsInRow(ByVal row As DataRow, ByVal className As String, ByVal parameters As ParameterSet)
        For i As Integer = 0 To parameters.Count - 1
            AssignColumnInRow(row, className, parameters(i), parameters(i).VariableName)
        Next
    End Sub

    ''' <summary>
    ''' Missing classes and the values VariableNoData, Single.MaxValue, Single.MinValue and NaN
    ''' become DBNull.
    ''' </summary>
    Private Shared Sub AssignColumnInRow(ByVal row As DataRow, ByVal className As String, ByVal parameter As Parameter, ByVal colName As String)
        If (parameter.Values.ContainsKey(className)) Then
            Dim val As Single = parameter.Values(className)
            If (val = VariableNoData OrElse val = Single.MaxValue OrElse val = Single.MinValue OrElse Single.IsNaN(val)) Then
                row(colName) = DBNull.Value
            Else
                row(colName) = val
            End If
        Else
            row(colName) = DBNull.Value
        End If
    End Sub

    ''' <summary>
    ''' Copies only the variable names; the new parameters hold no values.
    ''' </summary>
    Public Shared Function CopyVariableNamesFromParameterSet(copyFrom As ParameterSet) As ParameterSet
        Return New ParameterSet((From [para] In copyFrom Select New Parameter([para].VariableName)).ToList)
    End Function

    ''' <summary>Creates a table reflecting the given parameters, parametervalues, and classification.</summary>
    ''' <param name="classification">The <see cref="IClassification">Classification</see> to include the variables for.</param>
    ''' <param name="parameterDefinitions">The <see cref="ParameterSet">variables</see> to export.</param>
    ''' <returns>A DataTable with columns corresponding to the Classification ID, ClassName, and the variables in the ParameterSet.  Each row is filled in with the parameter values for each Classification.</returns>
    Public Shared Function GetClassificationVariablesAsDataTable(ByVal classification As IClassification, ByVal parameterDefinitions As ParameterSet, parameterValues As ParameterSet) As System.Data.DataTable
        Dim table = GetClassificationVariablesAsDataTable(classification, parameterDefinitions)
        Dim paramDefsEmptyVals = CopyVariableNamesFromParameterSet(parameterDefinitions)

        '  Create "override" columns.
        For Each defPara In paramDefsEmptyVals
            ' A column with no type is String, so values are stored as text and parsed back by
            ' ParseClassificationTablesForBaseOverrides.
            Dim col = New DataColumn(BaseOverridePrefix & defPara.VariableName)
            table.Columns.Add(col)

            Dim ovrPara = parameterValues.Parameters.Find(Function(p) p.VariableName = defPara.VariableName)
            If (ovrPara IsNot Nothing) Then
                For Each row As DataRow In table.Rows
                    Dim className As String = row("Name").ToString()
                    AssignColumnInRow(row, className, ovrPara, col.ColumnName)
                Next
            End If

        Next

        Return table
    End Function


    ''' <summary>Tries to change the BaseOverrides to parameters, using the given DataTable.</summary>
    ''' <param name="dt">The <see cref="DataTable"/> to parse.</param>
    ''' <param name="parameterDefinitions">The <see cref="ParameterSearchLayer.Settings"/> to pick columns out of the DataTable.  If a ParameterSet is passed, the first parameter will determine which column is used for the first column (after ID and ClassName), the second will determine which column is used for the second parameter column, and so on.</param>
    ''' <param name="baseOverrideParams">The parsed <see cref="ParameterSearchLayer.Settings">Parameters</see>.</param>
    ''' <returns>True if the table was successfully parsed, else false.</returns>
    Public Shared Function ParseClassificationTablesForBaseOverrides(ByVal dt As System.Data.DataTable, parameterDefinitions As ParameterSet, ByRef baseOverrideParams As ParameterSet, Optional featureName As String = Nothing) As Boolean
        Try
            If (featureName Is Nothing) Then
                featureName = BaseOverridePrefix
            Else
                featureName &= " - "
            End If
            baseOverrideParams = New ParameterSet()

            For i As Integer = 0 To dt.Columns.Count - 1

                Dim varName = dt.Columns(i).ColumnName
                If (Not varName.RoughlyEquals(DTName) AndAlso Not varName.RoughlyEquals(DTID) AndAlso varName.Contains(featureName)) Then
                    varName = varName.Substring(featureName.Length)
                    baseOverrideParams.Add(New Parameter(varName))
                End If
            Next

            '  Cycle through the rows.
            For Each row As DataRow In dt.Rows
                Dim className As String = TryCast(row(DTName), String)
                Dim ID As Integer = CType(row(DTID), Integer)
                Dim currParam As Parameter

                '  Cycle through the columns.
                For i As Integer = 0 To dt.Columns.Count - 1
                    currParam = Nothing
                    Dim varName = dt.Columns(i).ColumnName
                    If (Not varName.RoughlyEquals(DTName) AndAlso Not varName.RoughlyEquals(DTID) AndAlso varName.Contains(featureName)) Then
                        varName = varName.Substring(featureName.Length)

                        Dim value As Object = row(i)

                        '  If the value isn't DBNull or nothing.
                        Dim f As Single
                        ' Cells are read as text, matching the untyped override columns.
                        If Not IsDBNull(value) AndAlso Not String.IsNullOrEmpty(CType(value, String)) AndAlso Single.TryParse(CType(value, String), f) AndAlso Not Single.IsNaN(f) Then
                            currParam = baseOverrideParams.First(Function(v) v.VariableName = varName)
                            currParam.Values(className) = f
                        End If
                    End If
                Next
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Tries to change the Classification and ParameterSet, using the given DataTable.</summary>
    ''' <param name="dt">The <see cref="DataTable"/> to parse.</param>
    ''' <param name="classification">The parsed <see cref="Geospatial.Rasters.Classifications.Classification">Classification</see>.</param>
    ''' <param name="vars">The parsed <see cref="ParameterSet">Parameters</see>.</param>
    ''' <returns>True if the table was successfully parsed, else false.</returns>
    Public Shared Function ParseClassificationTables(ByVal dt As System.Data.DataTable, ByRef classification As Classification, ByRef vars As ParameterSet, ByRef IDsToExclude As List(Of Integer)) As Boolean
        Try
            classification = New Classification
            vars = New ParameterSet
            IDsToExclude = New List(Of Integer)

            For i As Integer = 0 To dt.Columns.Count - 1
                Dim varName = dt.Columns(i).ColumnName
                If (Not varName.RoughlyEquals(DTName) AndAlso Not varName.RoughlyEquals(DTID)) Then
                    vars.Add(New Parameter(varName))
                End If
            Next

            '  Cycle through the rows.
            For Each row As DataRow In dt.Rows
                Dim className As String = TryCast(row(DTName), String)
                Dim ID As Integer = CType(row(DTID), Integer)
                Dim currParam As Parameter

                classification.Add(ID, className)
                '  Cycle through the columns.
                For i As Integer = 0 To dt.Columns.Count - 1
                    currParam = Nothing
                    Dim varName = dt.Columns(i).ColumnName
                    If (Not varName.RoughlyEquals(DTName) AndAlso Not varName.RoughlyEquals(DTID)) Then
                        Dim value As Object = row(i)

                        '  If the value isn't DBNull or nothing.
                        If Not IsDBNull(value) Then
                            ' A value that cannot be converted to Single throws, and the parse
                            ' returns False.
                            Dim f As Single = CSng(value)
                            currParam = vars.First(Function(v) v.VariableName = varName)
                            currParam.Values(className) = f
                        End If
                    End If
                Next
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region '

End Class
