Imports Utility.Extensions

Namespace EditLayers

    ''' <summary>
    ''' Rectangle editor that also keeps a current elevation mode and value; both feed new
    ''' rectangles, the right-click commands and the defaults shown in their dialogs.
    ''' </summary>
    Public Class RectangleElevationFeatureEditor
        Inherits RectangleFeatureEditor

        ''' <summary>
        ''' Starting elevation for CurrentElevationValue before any value has been entered.
        ''' </summary>
        Private Const DefaultElevationValue As Single = 0
        ''' <summary>
        ''' Written onto each added rectangle in OnFeatureChanged, and replaced only when the Set
        ''' Elevation prompt parses a number.
        ''' </summary>
        Public Property CurrentElevationValue As Single = DefaultElevationValue
        Private Const DefaultElevationMode As ElevationModificationType = ElevationModificationType.SetValue
        ''' <summary>
        ''' Starts as SetValue and changes only through the Set Modification Mode dropdown.
        ''' </summary>
        Public Property CurrentElevationMode As ElevationModificationType = DefaultElevationMode
        ''' <summary>
        ''' Typed reference to the same layer given to the base constructor, kept so the elevation
        ''' setters can be called directly.
        ''' </summary>
        Private _rectangleLayer As RectangleElevationModificationLayer

        Public Sub New(rft As RectangleElevationModificationLayer)
            MyBase.New(rft)
            _rectangleLayer = rft
        End Sub

        ''' <summary>
        ''' New rectangles inherit the last-used mode and value, so consecutive drawings share
        ''' settings until the user changes them.
        ''' </summary>
        Protected Overrides Sub OnFeatureChanged(ev As FeatureChangedEventArgs)
            ' The base handling runs first, then the elevation attributes are written onto the
            ' reported indices.
            MyBase.OnFeatureChanged(ev)
            ' Other change types do nothing here, so moved or replaced rectangles keep their
            ' stored mode and value.
            If ev.ChangeType = FeatureChangedType.FeatureAdded Then
                ' When one event reports several indices, each gets the same mode and value pair.
                For Each fid In ev.FeatureIndicesChanged
                    _rectangleLayer.SetElevationModificationType(fid, Me.CurrentElevationMode)
                    _rectangleLayer.SetElevationModificationValue(fid, Me.CurrentElevationValue)
                Next
            End If
        End Sub

        Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
            ' Base items are added first, so the title search below can find this feature's entry
            ' among them.
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)

            ' The FIDs are captured when the menu opens. The handlers below act on that selection
            ' even if the selection changes before an item is clicked.
            If Not _rectangleLayer.SelectedFeatures.Count = 0 Then
                ' The two Set commands act on this whole selection, while the Edit command uses
                ' only the right-clicked fid.
                Dim SelIndices As List(Of Integer) = _rectangleLayer.SelectedFeatures.CopyFIDs
                Dim LayerPrefix As String = _rectangleLayer.SimpleFeatureTypeName & ":"
                Dim cmsIndex As Integer = 0
                ' The new items go just after the item whose text contains this feature's menu
                ' title. If none matches, they start at position 1. Each insert advances the index
                ' so the items keep their order.
                For c As Integer = 0 To cms.Items.Count - 1
                    ' Contains is used rather than equality, so the first item whose text includes
                    ' the title is chosen even if it carries extra text.
                    If cms.Items(c).Text.Contains(ActiveLayer.GetCMSTitle(fid)) Then
                        cmsIndex = c
                        Exit For
                    End If
                Next
                cmsIndex += 1
                ' The handler builds a new modal RectangleEditor for the fid captured at
                ' right-click time each time the item is clicked.
                Dim EditText = New ToolStripMenuItem("  Edit Rectangle Modification", My.Resources.Edit_table_16, Sub(ob, ev)
                                                                                                                         Dim editor = New RectangleEditor(Me, _rectangleLayer, fid, False, False, Nothing)
                                                                                                                         editor.ShowDialog()
                                                                                                                     End Sub)
                cms.Items.Insert(cmsIndex, EditText)
                cmsIndex += 1
                Dim SetElevationsText = "  Set Elevation for Selected"
                Dim Setelevationvalue = New ToolStripMenuItem(SetElevationsText, Nothing, Sub(ob, ev)
                                                                                              ' The prompt is prefilled with
                                                                                              ' CurrentElevationValue, so it shows the last
                                                                                              ' accepted entry or the starting value.
                                                                                              Dim elevationDialog = New ShowGetInput("Set Elevation Value",
                                                                                                                                       "Enter an Elevation Value:",
                                                                                                                                       CurrentElevationValue.ToString,
                                                                                                                                       ShowGetInput.TextOrNumber.RealNumber, Nothing, 0)
                                                                                              elevationDialog.ShowDialog()
                                                                                              ' A cancelled prompt changes neither the rectangles
                                                                                              ' nor the remembered value.
                                                                                              If elevationDialog.Success Then
                                                                                                  Dim entry As String = elevationDialog.txtInput.Text
                                                                                                  ' Empty input is dropped before the nodata check and
                                                                                                  ' parsing.
                                                                                                  If Not String.IsNullOrEmpty(entry) Then
                                                                                                      ' The text "nodata" is stored as -9999 before
                                                                                                      ' parsing.
                                                                                                      If entry.RoughlyEquals("nodata") Then entry = (-9999.0!).ToString
                                                                                                      Dim EntryValue As Single = DefaultElevationValue
                                                                                                      ' Unparseable input leaves both the rectangles and
                                                                                                      ' CurrentElevationValue unchanged.
                                                                                                      If Single.TryParse(entry, EntryValue) Then
                                                                                                          ' The value is remembered so later new rectangles
                                                                                                          ' and the next prompt's default use it.
                                                                                                          CurrentElevationValue = EntryValue
                                                                                                          ' For example, with FIDs {2, 5} captured and input
                                                                                                          ' "12.5", both rectangles get 12.5 and
                                                                                                          ' CurrentElevationValue becomes 12.5. Each FID is
                                                                                                          ' set by its own call.
                                                                                                          For Each selFid In SelIndices
                                                                                                              _rectangleLayer.SetElevationModificationValue(selFid, EntryValue)
                                                                                                          Next
                                                                                                      End If
                                                                                                  End If
                                                                                              End If
                                                                                          End Sub)
                ' Each insert pushes the following items down, and the increment after it keeps
                ' the next item directly below.
                cms.Items.Insert(cmsIndex, Setelevationvalue)
                cmsIndex += 1
                Dim SetElevationTypeText = "  Set Modification Mode for Selected"
                Dim SetElevationType = New ToolStripMenuItem(SetElevationTypeText, Nothing, Sub(ob, ev)
                                                                                                ' The dropdown lists the mode descriptions, and the
                                                                                                ' chosen text is mapped back to the enum through
                                                                                                ' ElevationStringToModtype.
                                                                                                Dim sfd = New SelectFromDropdown(Of String)(ElevationStringToModtype.GetDescriptions, 0)
                                                                                                sfd.ShowDialog()
                                                                                                ' A cancelled dropdown leaves both the mode of the
                                                                                                ' selection and CurrentElevationMode unchanged.
                                                                                                If sfd.Success Then
                                                                                                    ' The chosen mode also becomes the default for
                                                                                                    ' rectangles drawn afterwards.
                                                                                                    CurrentElevationMode = ElevationStringToModtype.GetModEnum(sfd.SelectedItem)
                                                                                                    ' Every captured FID gets the same mode, one call
                                                                                                    ' per FID.
                                                                                                    For Each selFid In SelIndices
                                                                                                        _rectangleLayer.SetElevationModificationType(selFid, CurrentElevationMode)
                                                                                                    Next

                                                                                                End If
                                                                                            End Sub)

                ' Final order is Edit, Set Elevation, Set Modification Mode, then the separator.
                ' For example, a title match at index 2 puts them at 3, 4, 5 and 6.
                cms.Items.Insert(cmsIndex, SetElevationType)
                cmsIndex += 1
                'add separator
                Dim sep = New ToolStripSeparator
                ' The separator closes the group of inserted items off from whatever base items
                ' follow.
                cms.Items.Insert(cmsIndex, sep)
            End If
        End Sub

        ''' <summary>
        ''' The size and angle dialog targets FeatureCount - 1, relying on the base call appending
        ''' the new rectangle at the end.
        ''' </summary>
        Protected Overrides Function AddNewFeature(raster As RasterM, mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean
            ' A rejected placement returns False before any dialog opens, so no editor targets a
            ' rectangle that was never added.
            If Not MyBase.AddNewFeature(raster, mousePt, allowToleranceRejections) Then Return False
            ' This relies on the base call having added the rectangle at index FeatureCount, which
            ' becomes FeatureCount - 1 here.
            Dim sizeAndAngle As New RectangleEditor(Me, Me._rectangleLayer, _rectangleLayer.FeatureCount - 1, True, True, Nothing)
            ' The dialog's result is not checked, so True is returned however the editor is closed
            ' and the rectangle stays in the layer.
            sizeAndAngle.ShowDialog()
            Return True
        End Function
    End Class
End Namespace
