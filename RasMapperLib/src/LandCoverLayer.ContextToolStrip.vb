' Builds the layer's right-click menu. Below the layer properties entry it inserts a separator and
' a table editor. When some class names would change under sanitizing, it also inserts a command
' that renames them everywhere. A TIFF export is added to the export submenu. The rename command
' updates the current and base classifications, moves parameter values to the new names, refreshes
' error messages on related layers, then saves and rereads the file. The table editor passes its
' edited table to TryAssigningNewParamtersUsingTable, which parses it, backs up the HDF file and
' replaces the base parameters.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports Utility
Imports Utility.Extensions
Imports Utility.Files
Imports System.Data
Imports H5Assist
Imports Geospatial.Vectors
Imports Geospatial.Rasters.Classifications
Imports Geospatial.GDALAssist
Imports System.IO
Imports Geospatial.Rendering

Partial Public Class LandCoverLayer
    Inherits Layer

#Region " Menus "

    Protected Overrides Sub LoadContextMenuItems(ByVal sender As Object, ByVal e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        '  Add theadditional menu
        Dim cms As ContextMenuStrip = ContextMenuStrip
        ' If no item contains the properties text, indx stays 0, so the new items go in after the
        ' first item.
        Dim indx As Integer = 0
        Dim sToFind As String = LayerPropertiesText
        For i As Integer = 0 To cms.Items.Count - 1
            If cms.Items(i).Text.Contains(sToFind) Then
                indx = i
                Exit For
            End If
        Next

        ' Each insert moves indx on by one, so the separator, the editor and the optional sanitize
        ' item appear in that order right after the found item.
        indx += 1
        cms.Items.Insert(indx, New ToolStripSeparator())
        indx += 1
        cms.Items.Insert(indx, EditLCTable())

        If Not VerifyClassifcationNamesNotInvalid(False) Then '  Can't just use the bool return, cause it could have err messages for earlier success
            indx += 1
            cms.Items.Insert(indx, New ToolStripMenuItem("Sanitize Classification Names", Nothing,
                Sub(ob As Object, ev As EventArgs)
                    ' The old names are captured before sanitizing, so each parameter key can
                    ' later be mapped to its new name by position.
                    Dim oldClassNames As New List(Of String)(Classification.Classes)
                    ' The cast to the concrete Classification gives access to
                    ' SanitizeClassesNoDuplicates, which renames classes without producing
                    ' duplicate names.
                    CType(Classification, Classification).SanitizeClassesNoDuplicates(Function(className As String) As String
                                                                                         Return SanitizeClassificationName(className)
                                                                                     End Function)

                    ' The base raster classification is sanitized as well, so the next Save writes
                    ' the new names into the raster map dataset.
                    If (_baseRasterClassification IsNot Nothing) Then
                        _baseRasterClassification.SanitizeClassesNoDuplicates(Function(className As String) As String
                                                                                 Return SanitizeClassificationName(className)
                                                                             End Function)
                    End If
                    ' With all names now valid, this call removes the advice text from
                    ' ErrorMessage.
                    VerifyClassifcationNamesNotInvalid(True)
                    Dim changeLogs As New HashSet(Of Tuple(Of String, String))


                    For i As Integer = 0 To Parameters.Parameters.Count - 1
                        Dim myPara = Parameters.Parameters(i)
                        ' Iterates over a copy because the loop removes keys from myPara.Values.
                        ' Renamed values are added after it, as a new name may be a key not yet
                        ' renamed. A key that is not a current class name is kept as it is.
                        Dim valDict = New Dictionary(Of String, Single)(myPara.Values)
                        Dim renamed As New Dictionary(Of String, Single)
                        For Each kvp In valDict
                            ' Mapping is by position: a key at index k in the old names takes the
                            ' name now at index k. For example, A/B at index 0 becomes A-B when
                            ' the sanitized class at index 0 is A-B.
                            Dim indxInName = oldClassNames.IndexOf(kvp.Key)
                            Dim newName = Classification.Classes.ElementAtOrDefault(indxInName)
                            If newName IsNot Nothing AndAlso kvp.Key <> newName Then
                                renamed.Add(newName, kvp.Value)
                                myPara.Values.Remove(kvp.Key)
                                ' The HashSet keeps one entry per old/new pair, even when several
                                ' parameters had the same key renamed.
                                changeLogs.Add(New Tuple(Of String, String)(kvp.Key, newName))
                            End If
                        Next
                        For Each kvp In renamed
                            myPara.Values(kvp.Key) = kvp.Value
                        Next
                    Next

                    If changeLogs.Count > 0 Then
                        Dim errMessage = "Summary of changes: " & vbCrLf
                        For Each log In changeLogs
                            errMessage &= log.Item1 & " was changed to " & log.Item2 & vbCrLf
                        Next
                        MessageBox.Show(errMessage)
                    End If
                    ' Each resolved dependency rechecks its own names, so its ErrorMessage matches
                    ' the renamed state.
                    If _virtualDependencies IsNot Nothing Then
                        For Each dep In _virtualLCDependencies
                            dep.VerifyClassifcationNamesNotInvalid(True)

                        Next
                    End If

                    ' Any other land cover layer in the map whose resolved dependencies include
                    ' this layer also rechecks its names.
                    If SharedData.RasMapper IsNot Nothing Then
                        For Each ol In SharedData.RasMapper.MapLayersGroup.FindAllLayers()
                            If TypeOf (ol) Is LandCoverLayer AndAlso Not ol Is Me Then
                                Dim olLC = CType(ol, LandCoverLayer)
                                If olLC._virtualLCDependencies IsNot Nothing AndAlso olLC._virtualLCDependencies.Contains(Me) Then
                                    olLC.VerifyClassifcationNamesNotInvalid(True)
                                End If
                            End If
                        Next
                    End If
                    ' Saving first writes the sanitized names into the HDF file, and the reread
                    ' then rebuilds the fields from that file.
                    Me.Save()
                    Me.ReadLandCoverData()
                End Sub))

        End If

        ' Exports one chosen variable, or the class ID when ID is picked, as a float TIFF over the
        ' layer extent. The dialog offers the parameter names plus ID. A cell size of zero or less
        ' is rejected before any file is written.
        Dim miExport = New ToolStripMenuItem("Tiff Raster", Nothing,
            Sub(ob As Object, ev As EventArgs)
                Dim vars = Parameters?.Parameters?.Select(Function(pa) pa.VariableName).ToList()
                vars.Add(DTID)
                Dim createTiffDialog = New CreateTiff(vars)
                createTiffDialog.GetParameters(Extent)

                If (createTiffDialog.DialogResult <> DialogResult.OK) Then Return
                Dim filename = createTiffDialog.Filename
                Dim cellSize = createTiffDialog.Cellsize
                If (cellSize <= 0) Then
                    MessageBox.Show("Invalid Cell-Size " & cellSize.ToString().InParentheses())
                    Return
                End If

                Dim variableSel = createTiffDialog.SelectedParameter

                Dim st = Stopwatch.StartNew()
                Using New WaitCursor(SharedData.RasMapper)

                    ' Each tile is filled by GetTileValues, which rasterizes the classes over the
                    ' tile and looks up the selected variable for each cell.
                    Export(filename, cellSize,
                           Function(mann As Single(), tile As RasterM) As Single()
                               Return GetTileValues(mann, tile, variableSel)
                           End Function)
                End Using
                st.Stop()
                SharedData.ReportMessage(filename & " exported in " & System.Math.Round(st.ElapsedMilliseconds / 1000.0F, 2).ToString & "s", False, False)
            End Sub)

        _mnuExport.DropDownItems.Add(miExport)
        ' With no extent there is nothing to export, so the item is disabled and its text says so.
        If Me.Extent Is Nothing Then
            miExport.Enabled = False
            miExport.Text = "Tiff Raster (No data)"
        End If

    End Sub

    ''' <summary>
    ''' The label reads Infiltration for the three infiltration kinds. It keeps the Land Cover text
    ''' for every other kind, including Soils and SedimentBedMaterial.
    ''' </summary>
    Private Function EditLCTable() As ToolStripMenuItem
        Dim menuText As String = "Edit Land Cover Data Table"
        If _landCoverType = LandCoverType.LandCover Then
            menuText = "Edit Land Cover Data Table"
        ElseIf _landCoverType = LandCoverType.Soils Then
        ElseIf _landCoverType = LandCoverType.InfiltrationDeficitConstantLoss OrElse _landCoverType = LandCoverType.InfiltrationSCSCurveNumber OrElse _landCoverType = LandCoverType.InfiltrationGreenAmpt Then
            menuText = "Edit Infiltration Data Table"
        End If

        Return New ToolStripMenuItem(menuText,
             My.Resources.Edit_table_16,
             Sub(ob As Object, ev As EventArgs)
                 If (Not SourceFileExists) Then Return

                 '  The DataTable.
                 Dim tbl = GetClassificationVariablesAsDataTable(Classification, _baseParameters)

                 '  The ParameterSet.
                 Dim vars = _baseParameters
                 ' The editor has one column per variable, in parameter order.
                 Dim colDetails = New List(Of String)(vars.Select(Function(p) p.VariableName))

                 '  Get the columns necessary for editing/
                 Dim editColNames = New List(Of List(Of String))
                 ' Each editable column is described by a one-entry list that holds its variable
                 ' name.
                 For Each item In colDetails
                     editColNames.Add(New List(Of String))
                     editColNames(editColNames.Count - 1).Add(item)
                 Next

                 '  Build the editor.  May need to setup a factory for this.
                 '  It would be nice to use Dictionary(Of String, Object) ` to change the string to be more readable by setting the edit control type by var name, since the values are not always single/numeric and names could change.
                 '  For now use List(Of String)
                 Dim repopulatePropertiesSection = _landCoverType = LandCoverType.InfiltrationSCSCurveNumber

                 ' Only SCS curve number layers show the initial loss reset time in the editor. A
                 ' missing property is passed as NaN, which is what TryGetPropertyValue returns
                 ' for it.
                 Dim scsTime As Tuple(Of String, Single) = Nothing
                 If (repopulatePropertiesSection) Then
                     Dim f As Single
                     TryGetPropertyValue(sPropertySCSInitialLostResetTime, f)
                     scsTime = New Tuple(Of String, Single)(sPropertySCSInitialLostResetTime, f)
                 End If

                 Dim editor As DataTableEditor
                 editor = New DataTableEditor(tbl, colDetails, editColNames, New List(Of String)(), False, False, scsTime)
                 ' The add-row and add-column buttons are hidden. AllowedNewColumnNames lists the
                 ' variable names that belong to the layer's kind.
                 editor.btnAddColumn.Visible = False
                 editor.btnAddRow.Visible = False

                 If (_landCoverType = LandCoverType.LandCover) Then
                     editor.AllowedNewColumnNames.Add(MANNINGS_HDF)
                     editor.AllowedNewColumnNames.Add(PERCENTIMPERV_HDF)
                 ElseIf (_landCoverType = LandCoverType.Soils) Then
                 ElseIf (_landCoverType = LandCoverType.InfiltrationDeficitConstantLoss) Then
                     editor.AllowedNewColumnNames.AddRange(Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.DeficitConstantLoss.AllVariables)
                 ElseIf (_landCoverType = LandCoverType.InfiltrationSCSCurveNumber) Then
                     editor.AllowedNewColumnNames.AddRange(Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.SCSCurveNumber.AllVariables)
                 ElseIf (_landCoverType = LandCoverType.InfiltrationGreenAmpt) Then
                     editor.AllowedNewColumnNames.AddRange(Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.GreenAmpt.AllVariables)
                 End If

                 editor.Text = "Classification Parameters"
                 editor.ShowDialog()

                 Dim resTable As System.Data.DataTable = editor.ResultTable

                 ' Changes are applied only on an OK result. The reset time is stored in the
                 ' properties before the table is applied, so a save writes both.
                 If (editor.DialogResult = DialogResult.OK) Then
                     If (_landCoverType = LandCoverType.InfiltrationSCSCurveNumber) Then
                         _properties(sPropertySCSInitialLostResetTime) = Single.Parse(editor.tbSCSResetTime.Text)
                     End If

                     TryAssigningNewParamtersUsingTable(resTable, True)
                 End If
             End Sub)
    End Function

    ''' <summary>
    ''' Parses the edited table into a classification, a parameter set and a list of IDs to hide
    ''' from the legend. On success it copies the current HDF file to a backup beside it, replaces
    ''' the base parameters and updates the legend exclusions. If save is set it writes and rereads
    ''' the file, then raises DataChanged in every successful case. If parsing fails it shows a
    ''' message and returns False without touching the file.
    ''' </summary>
    Public Function TryAssigningNewParamtersUsingTable(tbl As System.Data.DataTable, save As Boolean) As Boolean
        '  Need to figure out how to handle the base parameters with the parameter search layer.  Both overrides and the base ones are in the same object, therefore they will be overwritten at the save.
        Dim newlulc As Classification = Nothing
        Dim newDict As ParameterSet = Nothing
        Dim IDsToExclude As List(Of Integer) = Nothing

        If ParseClassificationTables(tbl, newlulc, newDict, IDsToExclude) Then
            ' For example, lc.hdf gives the backup name lc.backup.hdf.
            Dim backupFileName = Path.ChangeExtension(Me.HDFFilename, ".backup.hdf")
            ' Any older backup is deleted first, because File.Copy without overwrite throws when
            ' the target already exists.
            FileHelpers.TryDelete(backupFileName, 1000)
            File.Copy(Me.HDFFilename, backupFileName)
            _baseParameters = newDict

            SurfaceFillDiscrete.SetExcludeValuesFromLegend(IDsToExclude)

            If save Then
                Me.Save()
                ReadLandCoverData()
            End If
            ' Clears the cached classification and resampler and notifies listeners, even when
            ' nothing was saved.
            DataChangedInternal()
            Return True
        Else
            MessageBox.Show("Error Parsing Table")
            Return False
        End If
    End Function


#End Region ' Menus
End Class
