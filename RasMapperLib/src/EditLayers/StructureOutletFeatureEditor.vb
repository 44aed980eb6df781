' Lets the user place outlet features on an outlet override layer and ties each new outlet to the
' structure held in _intersectionFID. When the base editor finishes adding points,
' FinishAddingPoints passes the newest feature to AssignProperties. AssignProperties links the
' feature to the structure, proposes a name from GetUniqueOutletName and, when asked, lets the
' user edit that name in a dialog. Outlets whose dialog is cancelled are deleted in one batch
' after every fid has been handled.
Imports RasMapperLib.EditLayers.EditOperations
Imports Geospatial.Rendering

Namespace EditLayers
    Public Class StructureOutletFeatureEditor
        Inherits StructureElementFeatureEditor(Of StructureOutletOverrideLayer)

        Private _layer As StructureOutletOverrideLayer
        Public Sub New(virtualLayer As VirtualFeatureLayer)
            MyBase.New(virtualLayer)

            ' The base constructor has already run by the time this check throws, so a wrong
            ' source layer fails construction here rather than at a later cast.
            If Not TypeOf (virtualLayer.SourceLayer) Is StructureOutletOverrideLayer Then Throw New ArgumentException("Source layer must be a StructureOutletOverrideLayer")

            _layer = CType(virtualLayer.SourceLayer, StructureOutletOverrideLayer)

        End Sub

        Protected Overrides Function FinishAddingPoints() As Boolean
            If MyBase.FinishAddingPoints() Then
                ' The new outlet is taken to be the last feature index: with 4 features after the
                ' add, fid 3 gets the properties.
                Dim newFid As Integer = _layer.FeatureCount - 1
                AssignProperties((New Integer() {newFid}).ToList(), True)
                Return True
            Else
                MessageBox.Show(_errorMessage, "Error Adding outlet", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        End Function

        ''' <summary>
        ''' Starts from the number of outlets already linked to the current structure, then counts
        ''' upward until no feature on the layer has that name. AssignProperties links the outlet
        ''' before calling this, so a first outlet on a structure counts itself: counter goes from
        ''' -1 to 0, then to 1, giving "Outlet #1". If that name is taken, "Outlet #2" is tried
        ''' next.
        ''' </summary>
        Private Function GetUniqueOutletName() As String
            Dim counter As Integer = -1

            For i As Integer = 0 To _layer.FeatureCount - 1
                Dim structIndex As Integer = _layer.TryGetStructureIndex(i)
                If structIndex = _intersectionFID Then counter += 1
            Next

            Dim validName As Boolean
            Do
                validName = True
                counter += 1

                For i As Integer = 0 To _layer.FeatureCount - 1
                    Dim outletName As String = _layer.GetFeatureName(i)
                    If outletName = "Outlet #" & counter.ToString Then
                        validName = False
                        Exit For
                    End If
                Next
            Loop While Not validName
            Return "Outlet #" & counter.ToString
        End Function

        ''' <summary>
        ''' Returns True in every case, even when every outlet is rejected. A fid is still named
        ''' when its dialog is cancelled. Rejected fids are only removed after the loop, and the
        ''' active layer's selection is then checked.
        ''' </summary>
        Protected Overrides Function AssignProperties(fids As List(Of Integer), showForm As Boolean) As Boolean

            Dim rejectedOutletFids As New List(Of Integer)

            For i As Integer = 0 To fids.Count - 1
                Dim fid As Integer = fids(i)
                _layer.SetStructure(fid, _intersectionFID)
                Dim name As String = GetUniqueOutletName()
                If showForm Then
                    Dim outletType As String = ""
                    ' The type label only changes the dialog's prompt text.
                    If TypeOf (_layer) Is RatingCurveOutlet Then
                        outletType = "Rating Curve"
                    Else
                        outletType = "Time Series"
                    End If

                    ' Compares the typed text with every feature name on the layer and fails on
                    ' the first match, putting the reason in a tooltip on the text box.
                    Dim validateName As Func(Of Control, ToolTip, Boolean) =
                        Function(tb As Control, toolTip As ToolTip)

                            For j As Integer = 0 To _layer.FeatureCount - 1
                                Dim curName As String = _layer.GetFeatureName(j)
                                If curName = tb.Text Then
                                    toolTip.SetToolTip(tb, "Name already exists, please choose another name.")
                                    Return False
                                End If
                            Next

                            Return True
                        End Function

                    Dim inBox As New ShowGetInput("Outlet Information Needed", outletType & " Name:", name, ShowGetInput.TextOrNumber.Text, validateName, 0)
                    inBox.ShowDialog()
                    name = inBox.txtInput.Text
                    If Not inBox.Success Then
                        rejectedOutletFids.Add(fid)
                    End If
                End If
                _layer.SetFeatureName(fid, name)
            Next

            If rejectedOutletFids.Count > 0 Then
                ActiveLayer.DeleteFeatureRange(rejectedOutletFids)
                ActiveLayer.ValidateSelectedFeatures()
            End If

            Return True
        End Function

    End Class
End Namespace
