' Lets each ellipse carry an elevation modification mode and value, on top of the plain ellipse
' editing it inherits. When the layer reports added features, the editor stamps its current mode
' and value onto each one. Adding a feature by mouse then opens an EllipseEditor dialog on the new
' feature. Right-clicking inserts items under the clicked feature's menu title to edit that
' ellipse, or to set the value or mode for the whole selection. Each setter also updates the
' current value or mode, so later additions inherit the user's last choice.
Option Strict On

Imports System.Windows.Forms
Imports RasMapperLib.EditLayers.EditOperations
Imports RasMapperLib.EditLayers.EditPropertiesForms
Imports Utility.Extensions

Namespace EditLayers

    Public Class EllipseElevationFeatureEditor
        Inherits EllipseFeatureEditor

        Const DefaultElevationValue As Single = 0
        ''' <summary>
        ''' Value and mode stamped on every feature added from now on; the right-click setters
        ''' overwrite them, so the last choice carries over to new ellipses.
        ''' </summary>
        Public Property CurrentElevationValue As Single = DefaultElevationValue
        Const DefaultElevationMode As ElevationModificationType = ElevationModificationType.SetValue
        Public Property CurrentElevationMode As ElevationModificationType = DefaultElevationMode
        ''' <summary>
        ''' Same layer object handed to the base constructor, kept with its concrete type to reach
        ''' the elevation setters.
        ''' </summary>
        Private _ellipseLayer As EllipseElevationModificationLayer

        Public Sub New(cft As EllipseElevationModificationLayer)
            MyBase.New(cft)
            _ellipseLayer = cft
        End Sub

        ''' <summary>
        ''' The base handler runs first; only FeatureAdded changes are acted on here, and every
        ''' added FID gets both the current mode and the current value.
        ''' </summary>
        Protected Overrides Sub OnFeatureChanged(ev As FeatureChangedEventArgs)
            MyBase.OnFeatureChanged(ev)

            If ev.ChangeType = FeatureChangedType.FeatureAdded Then
                For Each fid As Integer In ev.FeatureIndicesChanged
                    _ellipseLayer.SetElevationModificationType(fid, CurrentElevationMode)
                    _ellipseLayer.SetElevationModificationValue(fid, CurrentElevationValue)
                Next
            End If

        End Sub

        Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As System.Windows.Forms.ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)

            ' With nothing selected the bulk setters would have no targets, so no extra items are
            ' added.
            If _ellipseLayer.SelectedFeatures().Count = 0 Then
                Exit Sub
            End If

            ' FIDs are copied when the menu opens, so the menu actions apply to the selection as
            ' it was at right-click time.
            Dim selFeatureFIDs = _ellipseLayer.SelectedFeatures().CopyFIDs()

            Dim layerName = _ellipseLayer.SimpleFeatureTypeName()
            Dim titleForToolStripItems = String.Concat(layerName, ":")

            ' Finds the entry whose text contains the clicked feature's title; new items go just
            ' below it. If no entry matches, i stays 0 and insertion starts at index 1.
            Dim i As Integer = 0
            For a = 0 To cms.Items.Count - 1
                If cms.Items(a).Text.Contains(ActiveLayer.GetCMSTitle(fid)) Then
                    i = a
                    Exit For
                End If
            Next
            i += 1

            ' This dialog edits only the right-clicked feature, not the whole selection.
            Dim ellipseProps As New ToolStripMenuItem("  Edit Ellipse Modification", My.Resources.Edit_table_16, Sub(ob, ev)
                                                                                               Dim ee As New EllipseEditor(Me, _ellipseLayer, fid, False, False)
                                                                                               ee.ShowDialog()
                                                                                           End Sub)
            cms.Items.Insert(i, ellipseProps)
            i += 1

            Dim deleteSelected As New ToolStripMenuItem("  Set Elevation for Selected", Nothing,
                                                        Sub(ob, ev)
                                                            ' The prompt is prefilled with the current value and
                                                            ' restricted to real numbers.
                                                            Dim sgti As New ShowGetInput("Set Elevation Value", "Enter an Elevation Value:", CurrentElevationValue.ToString, ShowGetInput.TextOrNumber.RealNumber, Nothing, 0)
                                                            sgti.ShowDialog()
                                                            If sgti.Success = True Then
                                                                Dim txt = sgti.txtInput.Text
                                                                If String.IsNullOrEmpty(txt) = False Then
                                                                    ' Typing nodata is turned into the text of -9999 and
                                                                    ' then parsed like any other entry, so every
                                                                    ' selected feature gets -9999.
                                                                    If txt.RoughlyEquals("nodata") Then
                                                                        txt = (-9999.0F).ToString
                                                                    End If
                                                                    Dim v As Single = 0
                                                                    ' Text that does not parse leaves both the current
                                                                    ' value and the features unchanged.
                                                                    If Single.TryParse(txt, v) Then
                                                                        CurrentElevationValue = v

                                                                        For Each selFid In selFeatureFIDs
                                                                            _ellipseLayer.SetElevationModificationValue(selFid, v)
                                                                        Next
                                                                    End If
                                                                End If
                                                            End If
                                                        End Sub)
            cms.Items.Insert(i, deleteSelected)
            i += 1


            Dim setModSelected As New ToolStripMenuItem("  Set Modification Mode for Selected", Nothing,
                                                        Sub(ob, ev)

                                                            ' The dropdown shows mode descriptions with the
                                                            ' first preselected; the chosen description is
                                                            ' mapped back to the enum before it is applied.
                                                            Dim sdd = New SelectFromDropdown(Of String)(ElevationStringToModtype.GetDescriptions(), 0)
                                                            sdd.ShowDialog()
                                                            If sdd.Success = True Then

                                                                CurrentElevationMode = ElevationStringToModtype.GetModEnum(sdd.SelectedItem)

                                                                For Each selFid In selFeatureFIDs
                                                                    _ellipseLayer.SetElevationModificationType(selFid, CurrentElevationMode)
                                                                Next
                                                            End If
                                                        End Sub)
            cms.Items.Insert(i, setModSelected)

            i += 1

            ' The separator closes off the inserted group from the rest of the menu.
            Dim ts = New ToolStripSeparator
            cms.Items.Insert(i, ts)

        End Sub

        Protected Overrides Function AddNewFeature(raster As RasterM, mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean

            Dim added As Boolean = MyBase.AddNewFeature(raster, mousePt, allowToleranceRejections)

            If Not added Then
                Return False
            End If

            ' The base adds the feature with FID equal to the old FeatureCount, so FeatureCount -
            ' 1 is the new ellipse. The dialog opens only when the base reports success.
            Dim ee As New EllipseEditor(Me, _ellipseLayer, _ellipseLayer.FeatureCount - 1, True, True)
            ee.ShowDialog()

            Return True

        End Function

    End Class

End Namespace
