' Extends the triangle editor so that each triangle also carries an elevation modification mode
' and value. The two Current properties act as shared defaults. OnFeatureChanged stamps them onto
' every newly added triangle, and the right-click menu actions both apply a chosen value or mode
' to the selection and make it the new default. AddNewFeature lets the base editor create the
' triangle, then opens a TriangleEditor dialog on it straight away.
Imports Geospatial.Rendering
Imports Utility.Extensions

Namespace EditLayers
    Public Class TriangleElevationFeatureEditor
        Inherits TriangleFeatureEditor

        Private Const DefaultElevationValue As Single = 0.0F

        ''' <summary>
        ''' Holds the value stamped onto new triangles. "Set Elevation for Selected" overwrites it,
        ''' so the last value entered carries over to later triangles.
        ''' </summary>
        Public Property CurrentElevationValue As Single = TriangleElevationFeatureEditor.DefaultElevationValue

        Private Const DefaultElevationMode As ElevationModificationType = ElevationModificationType.SetValue

        ''' <summary>
        ''' Holds the mode stamped onto new triangles. "Set Modification Mode for Selected" updates
        ''' it, so the last mode picked carries over to later triangles.
        ''' </summary>
        Public Property CurrentElevationMode As ElevationModificationType = DefaultElevationMode

        Private _triangleLayer As TriangleElevationModificationLayer

        Public Sub New(tft As TriangleElevationModificationLayer)
            MyBase.New(tft)
            ' Keeps a typed reference so elevation setters can be called without casting the base
            ' layer.
            _triangleLayer = tft
        End Sub

        ''' <summary>
        ''' Runs after the base handler. Only FeatureAdded events change anything, and every fid in
        ''' the event receives both the current mode and the current value; edits and deletions
        ''' leave elevation data untouched.
        ''' </summary>
        Protected Overrides Sub OnFeatureChanged(ev As FeatureChangedEventArgs)
            MyBase.OnFeatureChanged(ev)

            If ev.ChangeType = FeatureChangedType.FeatureAdded Then
                For Each newFid As Integer In ev.FeatureIndicesChanged
                    _triangleLayer.SetElevationModificationType(newFid, Me.CurrentElevationMode)
                    _triangleLayer.SetElevationModificationValue(newFid, Me.CurrentElevationValue)
                Next
            End If
        End Sub

        Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)

            ' No items are added when nothing is selected. The selection is copied now, so the
            ' menu actions work on the features selected when the menu opened, even if the
            ' selection changes later.
            If _triangleLayer.SelectedFeatures.Count <> 0 Then
                Dim selection As List(Of Integer) = _triangleLayer.SelectedFeatures.CopyFIDs()
                Dim validPrefix As String = String.Concat(_triangleLayer.SimpleFeatureTypeName, ":")

                Dim insertIdx As Integer = 0

                ' Looks for the first item containing this feature's title. If none matches,
                ' insertIdx stays 0 and the new items start at position 1. The items then follow
                ' in this order: edit, set elevation, set mode, separator.
                For i As Integer = 0 To cms.Items.Count - 1
                    If cms.Items(i).Text.Contains(ActiveLayer.GetCMSTitle(fid)) Then
                        insertIdx = i
                        Exit For
                    End If
                Next

                insertIdx += 1
                ' Opens the editor only for the right-clicked fid, not for the whole selection.
                Dim editTriangle As ToolStripItem = New ToolStripMenuItem("  Edit Triangle Modification", My.Resources.Edit_table_16, Sub(ob, ev)
                                                                                                                                        Dim tEditor As New TriangleEditor(Me, _triangleLayer, fid, False, False)
                                                                                                                                        tEditor.ShowDialog()
                                                                                                                                    End Sub)
                cms.Items.Insert(insertIdx, editTriangle)

                insertIdx += 1
                Dim setSelectedElevation As String = "  Set Elevation for Selected"
                ' Nothing happens if the dialog is cancelled, the text is empty or the text does
                ' not parse as a Single. On success, the parsed number becomes the new default and
                ' is written to every fid in the copied selection.
                Dim setElevationItem As ToolStripItem = New ToolStripMenuItem(setSelectedElevation, Nothing, Sub(ob, ev)

                                                                                                                Dim elevationDialog As ShowGetInput = New ShowGetInput("Set Elevation Value", "Enter an Elevation Value:", Me.CurrentElevationValue.ToString, ShowGetInput.TextOrNumber.RealNumber, Nothing, 0)
                                                                                                                elevationDialog.ShowDialog()

                                                                                                                If elevationDialog.Success Then
                                                                                                                    Dim elevationInput As String = elevationDialog.txtInput.Text
                                                                                                                    If Not String.IsNullOrEmpty(elevationInput) Then
                                                                                                                        ' Text matching "nodata" is turned into the string
                                                                                                                        ' form of -9999 and then parsed like any other
                                                                                                                        ' number.
                                                                                                                        If elevationInput.RoughlyEquals("nodata") Then elevationInput = ((-9999.0F).ToString)
                                                                                                                        Dim alElevation As Single = 0.0F
                                                                                                                        If Single.TryParse(elevationInput, alElevation) Then
                                                                                                                            Me.CurrentElevationValue = alElevation

                                                                                                                            For Each selFid As Integer In selection
                                                                                                                                _triangleLayer.SetElevationModificationValue(selFid, alElevation)
                                                                                                                            Next
                                                                                                                        End If
                                                                                                                    End If
                                                                                                                End If
                                                                                                            End Sub)

                cms.Items.Insert(insertIdx, setElevationItem)

                insertIdx += 1
                Dim setSelectedModificationMode As String = "  Set Modification Mode for Selected"
                ' The dropdown lists the mode descriptions with the first one preselected. The
                ' chosen description is mapped back to its enum value, which becomes the default
                ' and is applied to every fid in the copied selection.
                Dim setModificationModeItem As ToolStripItem = New ToolStripMenuItem(setSelectedModificationMode, Nothing, Sub(ob, ev)

                                                                                                                           Dim elevationModOptions As SelectFromDropdown(Of String) = New SelectFromDropdown(Of String)(ElevationStringToModtype.GetDescriptions(), 0)
                                                                                                                           elevationModOptions.ShowDialog()

                                                                                                                           If elevationModOptions.Success Then
                                                                                                                               Me.CurrentElevationMode = ElevationStringToModtype.GetModEnum(elevationModOptions.SelectedItem)
                                                                                                                               For Each selFid As Integer In selection
                                                                                                                                   _triangleLayer.SetElevationModificationType(selFid, Me.CurrentElevationMode)
                                                                                                                               Next

                                                                                                                           End If
                                                                                                                       End Sub)
                cms.Items.Insert(insertIdx, setModificationModeItem)

                insertIdx += 1
                Dim insertSep As ToolStripItem = New ToolStripSeparator
                cms.Items.Insert(insertIdx, insertSep)
            End If
        End Sub

        Protected Overrides Function AddNewFeature(raster As RasterM, mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean
            ' Returns False only if the base editor fails to add the triangle.
            If Not MyBase.AddNewFeature(raster, mousePt, allowToleranceRejections) Then Return False

            ' The new triangle is taken to be the last feature index. The dialog opens on it at
            ' once, with both flags set True.
            Dim tDiag As New TriangleEditor(Me, _triangleLayer, _triangleLayer.FeatureCount - 1, True, True)
            tDiag.ShowDialog()
            Return True
        End Function

    End Class
End Namespace
