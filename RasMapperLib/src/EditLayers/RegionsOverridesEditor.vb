' Edits override polygons for one of three kinds of layer: Manning's n regions, land cover
' overrides, or interpretation overrides. Each constructor sets exactly one of _nRegions, _lcLayer
' and _ioLayer, and every menu, save and finish-polygon step branches on whichever of them is not
' Nothing. Parameter editing goes through GetParameterOverridesTableEditor, which turns the
' classification and per-feature values into a grid and shows it modally. EditRegionsInTable and
' EditInterpretationOverrideInTable then parse the grid back into base and per-feature overrides,
' matching features by name. A new polygon is kept only if its naming or classification prompt
' succeeds; otherwise it is removed again.
Imports Geospatial.Rasters
Imports Geospatial.Rasters.Classifications
Imports System.Windows.Forms
Imports System.Data

Namespace EditLayers
Public Class RegionsOverridesEditor
    Inherits PolygonFeatureEditor

    ''' <summary>
    ''' Set only by the Manning's n constructor, and not read by any code here.
    ''' </summary>
    Private _enforceUnique As Boolean
    Private _nRegions As ManningsNPolygonLayer
    Private _lcLayer As LandCoverLayer
    Private _ioLayer As InterpretationOverrideLayer

    ''' <summary>
    ''' Remembered between calls so that a newly drawn land cover polygon starts with the previous
    ''' choice.
    ''' </summary>
    Private _lastUsedLCClassification As String = "" 'e.g., 'grass' landcover value
    Private _lastUsedManningsClassification As String = "" 'e.g., 'bare soil' manning's n value


    Public Sub New(ByVal nRegionOverrides As ManningsNPolygonLayer, ByVal enforceUniqueNames As Boolean)
        MyBase.New(nRegionOverrides)
        Me._nRegions = nRegionOverrides
        Me._enforceUnique = enforceUniqueNames
    End Sub

    Public Sub New(ByVal lcl As LandCoverLayer)
        MyBase.New(lcl.OverridePolygonLayer)
        Me._lcLayer = lcl
    End Sub

    Public Sub New(ByVal ioLayer As InterpretationOverrideLayer)
        MyBase.New(ioLayer)
        Me._ioLayer = ioLayer
    End Sub

    Public Overrides Sub OnTreeviewLayerRightClicked(ByVal cms As ContextMenuStrip)
        MyBase.OnTreeviewLayerRightClicked(cms)

        Dim strStopEditing As String = "Stop Editing"
        ' If "Stop Editing" is not found, the index is -1 + 1 = 0, so the new items go at the top
        ' of the menu.
        Dim iInsertIndexStart As Integer = -1
        For i As Integer = 0 To cms.Items.Count - 1
            If cms.Items(i).Text.Contains(strStopEditing) Then
                iInsertIndexStart = i
                Exit For
            End If
        Next
        iInsertIndexStart += 1

        ' The n value table needs the land cover layer associated with the geometry. Without an
        ' association the item is still shown, but disabled and marked "(No Association)".
        If Me._nRegions IsNot Nothing AndAlso TypeOf Me._nRegions Is RasLandCoverRegions Then
            Dim rlcRegions As RasLandCoverRegions = CType(Me._nRegions, RasLandCoverRegions)
            Dim lcl As LandCoverLayer = TryCast(rlcRegions.Geometry.NValueAssociation.Layer, LandCoverLayer)
            Dim tsmiEditNValues As New ToolStripMenuItem("Edit Manning's n Values", My.Resources.Edit_table_16, Sub(ob, ev) EditRegionsInTable(rlcRegions, -1, False))
            If lcl Is Nothing OrElse lcl.Classification Is Nothing Then
                tsmiEditNValues.Text &= " (No Association)"
                tsmiEditNValues.Enabled = False
            End If
            cms.Items.Insert(iInsertIndexStart, tsmiEditNValues)
        End If

        If Me._ioLayer IsNot Nothing Then
            Dim cls As Classifications.IClassification = Me._ioLayer.ClassificationLayer?.Classification
            Dim tsmiEditPValues As New ToolStripMenuItem("Edit Parameter Values", My.Resources.Edit_table_16, Sub(ob, ev) EditInterpretationOverrideInTable(Me._ioLayer, cls, -1, False))
            If cls Is Nothing Then
                tsmiEditPValues.Text &= " (No Association)"
                tsmiEditPValues.Enabled = False
            End If
            cms.Items.Insert(iInsertIndexStart, tsmiEditPValues)
        End If

    End Sub

#Region " Table Editors "

    Public Shared Sub EditInterpretationOverrideInTable(ByVal ioLayer As InterpretationOverrideLayer, ByVal cls As Geospatial.Rasters.Classifications.IClassification, Optional ByVal showFID As Integer = -1, Optional ByVal onlyRead As Boolean = False)
        ' This call shows the dialog modally before it returns, so DialogResult is already final
        ' on the next line.
        Dim deRegions = RegionsOverridesEditor.GetParameterOverridesTableEditor(ioLayer, cls, ioLayer.ClassificationLayer.Parameters, ioLayer.IgnoreParams, ioLayer._baseVariableOverrides, AddressOf ioLayer.GetParameterTable, showFID, onlyRead)

        If deRegions.DialogResult = DialogResult.OK Then
            Dim newDataTable As DataTable = deRegions.ResultTable

            'Parse Base Overrides
            Dim base As ParameterSet = Nothing
            ' A feature name of Nothing parses the "Base Override" columns; the loop below parses
            ' each feature's own columns by feature name.
            If LandCoverLayer.ParseClassificationTablesForBaseOverrides(newDataTable, ioLayer.ClassificationLayer.Parameters, base, Nothing) Then
                ioLayer._baseVariableOverrides = base
            Else
                MessageBox.Show("Error Parsing Table")
            End If

            'Parse Feature Overrides
            For fid As Integer = 0 To ioLayer.FeatureCount - 1
                base = Nothing
                If LandCoverLayer.ParseClassificationTablesForBaseOverrides(newDataTable, ioLayer.ClassificationLayer.Parameters, base, ioLayer.GetFeatureName(fid)) Then
                    ioLayer.SetParameterTable(fid, base)
                Else
                    MessageBox.Show("Error Parsing Table")
                End If
            Next

            ' Raised once, after all features have been updated.
            ioLayer.DataChanged()
        End If
        ' Reached on both OK and Cancel, because the editor form is created and shown inside
        ' GetParameterOverridesTableEditor.
        deRegions.Dispose()
    End Sub

    Public Shared Sub EditRegionsInTable(ByVal rlcRegions As RasLandCoverRegions, Optional ByVal showFID As Integer = -1, Optional ByVal onlyRead As Boolean = False)
        ' Passed as a delegate so the temporary override layer can look up the associated land
        ' cover layer itself.
        Dim fGetLCL As Func(Of LandCoverLayer) = Function() TryCast(rlcRegions.Geometry.NValueAssociation.Layer, LandCoverLayer)
        Dim lcl As LandCoverLayer = fGetLCL.Invoke()
        If lcl IsNot Nothing Then
            Dim cls As Classifications.IClassification = lcl.Classification

            Dim lParams As New ParameterSet(New Parameter() {rlcRegions.GetBaseNValueClassificationVariable()})

            ' Wraps the n regions in a temporary override layer with a single parameter, the base
            ' n value, and hides "Percent Impervious". This lets the same table editor serve both
            ' layer kinds.
            Dim ioLayer As New InterpretationOverrideLayer(rlcRegions.Geometry, rlcRegions.LayerName, "Manning's n", fGetLCL, {"Percent Impervious"}.ToList, lParams)

            ' Builds a feature's values from its land cover mapping, class by class. Classes that
            ' are missing or NaN are left unset, so their cells stay empty.
            Dim fGetTable = Function(fid As Integer)
                                Dim l As ParameterSet = Nothing
                                l = LandCoverLayer.CopyVariableNamesFromParameterSet(ioLayer.ClassificationLayer.Parameters)

                                For Each param As Parameter In l
                                    For Each cl As String In ioLayer.ClassificationLayer.Classification.Classes
                                        If rlcRegions.GetLandCoverMapping(fid) IsNot Nothing AndAlso rlcRegions.GetLandCoverMapping(fid).ContainsKey(cl) Then
                                            Dim val As Single = rlcRegions.GetLandCoverMapping(fid)(cl)
                                            If Not Single.IsNaN(val) Then
                                                param.Values(cl) = val
                                            End If
                                        End If
                                    Next
                                Next
                                Return l
                            End Function

            Dim deRegions = RegionsOverridesEditor.GetParameterOverridesTableEditor(rlcRegions, cls, ioLayer.ClassificationLayer.Parameters, ioLayer.IgnoreParams, ioLayer._baseVariableOverrides, fGetTable, showFID, onlyRead)

            If deRegions.DialogResult = DialogResult.OK Then
                Dim newDataTable As DataTable = deRegions.ResultTable

                'Parse Base Overrides
                Dim base As ParameterSet = Nothing
                If LandCoverLayer.ParseClassificationTablesForBaseOverrides(newDataTable, ioLayer.ClassificationLayer.Parameters, base, Nothing) Then
                    ' Only one parameter exists here, so base(0) is the base n value set.
                    rlcRegions.SetBaseNValueFromClassificationVariable(base(0))
                Else
                    MessageBox.Show("Error Parsing Table")
                End If

                'Parse Feature Overrides
                For fid As Integer = 0 To rlcRegions.FeatureCount - 1
                    base = Nothing
                    If LandCoverLayer.ParseClassificationTablesForBaseOverrides(newDataTable, ioLayer.ClassificationLayer.Parameters, base, rlcRegions.GetFeatureName(fid)) Then

                        ' The full class-to-value map is stored. The code below also finds whether
                        ' it reduces to a single n value.
                        rlcRegions.SetLandCoverMapping(fid, base(0).Values)
                        ' A single value is used only when every class has a value and all of them
                        ' are equal. For example, grass 0.035 and forest 0.035 give 0.035. Grass
                        ' 0.035 and forest 0.1, or only grass set out of two classes, give NaN.
                        Dim mult As Boolean = ioLayer.ClassificationLayer.Parameters(0).Values.Count = base(0).Values.Count
                        Dim val As Nullable(Of Single) = Nothing
                        If mult Then
                            For Each tmp As Single In base(0).Values.Values
                                If Not val.HasValue Then val = tmp
                                If val.Value <> tmp Then
                                    mult = False
                                    ' Leaving the loop at the first differing value; mult is
                                    ' already False.
                                    GoTo NextFID
                                End If
                            Next
                        End If
NextFID:
                        ' If there are no class values at all, val never gets a value, so NaN is
                        ' stored.
                        If mult AndAlso val.HasValue Then
                            rlcRegions.SetManningNValue(fid, val.Value)
                        Else
                            rlcRegions.SetManningNValue(fid, Single.NaN)
                        End If
                    Else
                        MessageBox.Show("Error Parsing Table")
                    End If
                Next
            End If
            deRegions.Dispose()
        End If
    End Sub

    Private Shared Function GetParameterOverridesTableEditor(ByVal layer As FeatureLayer, ByVal cls As Classifications.IClassification, ByVal parameters As ParameterSet, ByVal ignoreParams As List(Of String), ByVal baseVariableOverrides As ParameterSet, ByVal getParameterTable As Func(Of Integer, ParameterSet), ByVal showFID As Integer, ByVal onlyRead As Boolean) As DataTableEditor
        ' The starting table has one row per class and columns for the shared variables and their
        ' base overrides. Per-feature columns are appended below.
        Dim newDataTable As DataTable = LandCoverLayer.GetClassificationVariablesAsDataTable(cls, parameters, baseVariableOverrides)

        ' Features are matched by name. When several features share a name, only the first one
        ' gets columns, so the others have none.
        Dim childFIDs As HashSet(Of String) = New HashSet(Of String)
        Dim uniqueFIDs As New List(Of String)

        Dim hideableClasses As New HashSet(Of String)
        Dim groups As New List(Of List(Of String))
        Dim vars As New List(Of String)
        ' Each parameter that is not ignored starts a column group: the variable, its "Base
        ' Override - " column, and later each feature's column for it. Columns of ignored
        ' parameters are collected to be hidden.
        For Each param As Parameter In parameters
            If ignoreParams.Contains(param.VariableName) Then
                hideableClasses.Add(param.VariableName)
                hideableClasses.Add("Base Override - " & param.VariableName)
            Else
                vars.Add(param.VariableName)
                groups.Add(New List(Of String))
                groups(groups.Count - 1).Add(param.VariableName)
                groups(groups.Count - 1).Add("Base Override - " & param.VariableName)
            End If
        Next

        For fid As Integer = 0 To layer.FeatureCount - 1
            If Not childFIDs.Contains(layer.GetFeatureName(fid)) Then
                childFIDs.Add(layer.GetFeatureName(fid))
                uniqueFIDs.Add(layer.GetFeatureName(fid))

                'Add Columns
                Dim l As ParameterSet = getParameterTable.Invoke(fid)
                ' A feature with no stored table still gets columns, made from the variable names,
                ' so every unique feature appears in the grid.
                If l.Count = 0 Then l = LandCoverLayer.CopyVariableNamesFromParameterSet(parameters)

                For Each Param As Parameter In l
                    Dim colName As String = layer.GetFeatureName(fid) & " - " & Param.VariableName
                    If ignoreParams.Contains(Param.VariableName) Then
                        hideableClasses.Add(colName)
                    Else
                        Dim idx As Integer = vars.IndexOf(Param.VariableName)
                        If idx <> -1 Then groups(idx).Add(colName)
                    End If
                    Dim column As New DataColumn(colName)
                    newDataTable.Columns.Add(column)

                    For r As Integer = 0 To newDataTable.Rows.Count - 1
                        ' Cells are filled by matching each row's "Name" value to the class keys
                        ' of the parameter. Classes without a value stay empty.
                        If Param.Values.ContainsKey(newDataTable.Rows(r).Item("Name").ToString) Then
                            newDataTable.Rows(r).Item(column) = Param.Values(newDataTable.Rows(r).Item("Name").ToString)
                        End If
                    Next
                Next
            End If
        Next

        Dim deParams As DataTableEditor
        If TypeOf layer Is InterpretationOverrideLayer Then
            Dim extraLines As Tuple(Of String, Single) = Nothing


            Dim lcl As LandCoverLayer = DirectCast(layer, InterpretationOverrideLayer).ClassificationLayer
            ' Only SCS curve number layers pass an extra line to the editor. It holds the initial
            ' loss reset time, or NaN if the property cannot be read.
            If lcl.LCType = LandCoverLayer.LandCoverType.InfiltrationSCSCurveNumber Then
                Dim initLoss As Single = Single.NaN
                lcl?.TryGetPropertyValue("SCS Initial Loss Reset Time", initLoss)
                extraLines = New Tuple(Of String, Single)("SCS Initial Loss Reset Time", initLoss)
            End If


            deParams = New DataTableEditor(newDataTable, vars, groups, uniqueFIDs, True, onlyRead, extraLines)
        Else
            deParams = New DataTableEditor(newDataTable, vars, groups, uniqueFIDs, True, onlyRead, Nothing)
        End If
        ' Rows and columns stay fixed so that the parse step finds exactly the class rows and
        ' column names it expects.
        deParams.CanAddRows = False
        deParams.CanAddColumns = False
        deParams.HideColumnNames.AddRange(hideableClasses)
        If showFID <> -1 Then
            ' The editor opens on the given feature's entry, selected by the feature's name.
            deParams.cbRegions.SelectedItem = layer.GetFeatureName(showFID)
        End If
        deParams.Text = "Layer Parameter Values"
        ' Shown modally. The caller reads DialogResult and ResultTable and must dispose of the
        ' returned form.
        deParams.ShowDialog()

        Return deParams
    End Function

#End Region

    Public Overrides Sub OnFeatureRightClicked(ByVal fid As Integer, ByVal hitPt As PointM, ByVal cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        If Me._nRegions IsNot Nothing Then
            Dim strRM As String = Me._nRegions.SimpleFeatureTypeName & ":"

            'If we did add a menu, then we don't need to add a separator b/c the StopEditing function adds one
            Dim iInsertIndexStart As Integer = 0
            ' Finds the item titled for this feature. If none matches, the index becomes 0 + 1 =
            ' 1, so the new items go after the first item.
            For i As Integer = 0 To cms.Items.Count - 1
                If cms.Items(i).Text.Contains(Me.ActiveLayer.GetCMSTitle(fid)) Then
                    iInsertIndexStart = i
                    Exit For
                End If
            Next
            iInsertIndexStart += 1

            Dim rlcRegions As RasLandCoverRegions = TryCast(Me._nRegions, RasLandCoverRegions)
            If rlcRegions IsNot Nothing Then
                Dim lcl As LandCoverLayer = TryCast(rlcRegions.Geometry.NValueAssociation.Layer, LandCoverLayer)
                ' Unlike the layer menu, the feature menu leaves the item out entirely when there
                ' is no land cover association.
                If lcl IsNot Nothing AndAlso lcl.Classification IsNot Nothing Then
                    Dim tsmiEditNValues As New ToolStripMenuItem("  Edit Manning's n Values", My.Resources.Edit_table_16, Sub(ob, ev) EditRegionsInTable(rlcRegions, fid, False))
                    cms.Items.Insert(iInsertIndexStart, tsmiEditNValues)

                    'Insert a separator between features - there are enough options here that it looks better this way.
                    iInsertIndexStart += 1
                    Dim tssSep As ToolStripSeparator = New ToolStripSeparator
                    cms.Items.Insert(iInsertIndexStart, tssSep)
                End If
            End If

        End If

        If Me._lcLayer IsNot Nothing Then
            Dim strLCO As String = Me._lcLayer.OverridePolygonLayer.SimpleFeatureTypeName & ":"

            'If we did add a menu, then we don't need to add a separator b/c the StopEditing function adds one
            Dim iInsertIndexStart As Integer = 0
            For i As Integer = 0 To cms.Items.Count - 1
                If cms.Items(i).Text.Contains(Me.ActiveLayer.GetCMSTitle(fid)) Then
                    iInsertIndexStart = i
                    Exit For
                End If
            Next
            iInsertIndexStart += 1

            ' Opens the classification dialog on the feature's current name, not on the last value
            ' used.
            Dim tsmiSetLCValue As New ToolStripMenuItem("  Edit Classification Value", My.Resources.Edit_table_16, Sub(ob, ev) SetClassification(fid, False))
            cms.Items.Insert(iInsertIndexStart, tsmiSetLCValue)
            'Insert a separator between features - there are enough options here that it looks better this way.
            iInsertIndexStart += 1
            Dim tssSep As ToolStripSeparator = New ToolStripSeparator
            cms.Items.Insert(iInsertIndexStart, tssSep)
        End If

        If Me._ioLayer IsNot Nothing Then
            Dim cls As Classifications.IClassification = Me._ioLayer.ClassificationLayer?.Classification
            Dim tsmiEditTable As New ToolStripMenuItem("Edit Override Table", My.Resources.Edit_table_16, Sub(ob, ev) EditInterpretationOverrideInTable(Me._ioLayer, cls, fid, False))
            If cls Is Nothing Then
                tsmiEditTable.Text &= " (No Association)"
                tsmiEditTable.Enabled = False
            End If
            ' Appended at the bottom of the menu rather than placed by the feature title.
            cms.Items.Add(tsmiEditTable)
        End If

    End Sub

    ''' <summary>
    ''' This function is called when the user right clicks on a feature and chooses 'Edit Classification Value'.  This function handles the setting of the values.
    ''' </summary>
    ''' <param name="fId">The currently selected polygon feature to be edited</param>
    ''' <param name="useLastClassification">If true, the dialog starts with the last classification value used by the user.  Else if false it starts with the feature's current classification</param>
    ''' <returns>True if the operation was successful, else False</returns>
    Private Function SetClassification(ByVal fId As Integer, ByVal useLastClassification As Boolean) As Boolean

        ' The feature's name is its classification, so the current name is used as the starting
        ' value.
        Dim ClassificationValue As String = If(useLastClassification, _lastUsedLCClassification, _lcLayer.OverridePolygonLayer.GetFeatureName(fId))

        Using dlg As New ManningsNValuePolygonEditorDialog(_lcLayer, ClassificationValue)
        dlg.ShowDialog()

        If dlg.Result Then
            Dim prefix As String = dlg.Classification
            _lastUsedLCClassification = prefix
            ' Renaming the polygon is what assigns it to the chosen class.
            _lcLayer.OverridePolygonLayer.SetFeatureName(fId, prefix)

            Dim lValues As List(Of Single) = dlg.Values.ToList

            ' Builds a one-row table in the layer's classification table layout, so the layer can
            ' take in the dialog's values by its table import.
            Dim dt = LandCoverLayer.GetClassificationVariablesAsDataTable(_lcLayer.Classification, _lcLayer.Parameters)

            Dim drLC As DataRow = dt.NewRow

            drLC.Item("Name") = prefix

            drLC.Item("ID") = 0

            For index As Integer = 0 To lValues.Count - 1
                ' The dialog's values go in order into the columns after the first two, starting
                ' at index 2.
                drLC.Item(index + 2) = lValues(index)
            Next

            dt.Rows.Add(drLC)

            ' If the layer rejects the table, the method returns False. The polygon keeps its new
            ' name.
            If Not _lcLayer.TryAssigningNewParamtersUsingTable(dt, False) Then
                Return False
            End If

        Else
            Return False
        End If

        ' Only reached when the dialog was confirmed and the values were accepted, so this is
        ' True.
        Return dlg.Result
        End Using

    End Function

    Protected Overrides Sub OnFeatureEditorSaving()
        ' Only land cover override editing needs a save here. The other modes save nothing in this
        ' step.
        Dim lcl As LandCoverLayer = Me._lcLayer
        If lcl IsNot Nothing Then
            lcl.Save()
        End If
    End Sub

    Protected Overrides Function FinishAddingPoints() As Boolean
        ' The new polygon is the last feature, at FeatureCount - 1. A failed prompt for any mode
        ' removes it again.
        If Not MyBase.FinishAddingPoints Then Return False
        Dim res As Boolean
        If Me._nRegions IsNot Nothing Then
            res = SetCalibrationRegion(Me._nRegions)
            If Not res Then
                CancelLastFeatureAdded()
            End If
            Return res
        ElseIf Me._lcLayer IsNot Nothing Then
            ' True starts the dialog on the last classification used rather than on the new
            ' polygon's blank name.
            res = SetClassification(Me._lcLayer.OverridePolygonLayer.FeatureCount - 1, True)
            If Not res Then Me.CancelLastFeatureAdded()
            Return res
        ElseIf Me._ioLayer IsNot Nothing Then
            res = SetCalibrationRegion(Me._ioLayer)
            If Not res Then
                CancelLastFeatureAdded()
            End If
            Return res
        End If
        Return True
    End Function

    Private Function SetCalibrationRegion(ByVal layer As PolygonFeatureLayer) As Boolean
        ' Only the name prompt decides whether the polygon is kept. Cancelling the table that
        ' follows does not remove it.
        Dim res As Boolean = Me.PromptSetFeatureName(layer.FeatureCount - 1, "")
        If res Then
            Dim rlcRegions As RasLandCoverRegions = TryCast(layer, RasLandCoverRegions)
            If rlcRegions IsNot Nothing Then
                EditRegionsInTable(rlcRegions, layer.FeatureCount - 1, False)
            ElseIf TypeOf layer Is InterpretationOverrideLayer Then
                Dim cls As Classifications.IClassification = DirectCast(layer, InterpretationOverrideLayer).ClassificationLayer?.Classification
                If cls IsNot Nothing Then
                    ' This method is called with an InterpretationOverrideLayer only in _ioLayer
                    ' mode, where layer and _ioLayer are the same object. The table is skipped
                    ' when there is no classification.
                    EditInterpretationOverrideInTable(Me._ioLayer, cls, layer.FeatureCount - 1, False)
                End If
            End If
        End If
        Return res
    End Function

End Class
End Namespace
