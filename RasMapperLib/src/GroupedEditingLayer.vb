Imports System.Windows.Forms

Public Class GroupedEditingLayer
    Inherits Layer

    ''' <summary>
    ''' The group cannot be removed while an edit session is open.
    ''' </summary>
    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            Return IsEditing = False
        End Get
    End Property

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        'Do nothing... no layer props on the group itself 
    End Sub
    ''' <summary>
    ''' The base session starts before the children's sessions. If a child fails, one message is
    ''' shown and the later children are not started.
    ''' </summary>
    Public Overrides Sub OnStartEditSession()
        MyBase.OnStartEditSession()
        Try
            For Each nd As Layer In Nodes
                nd.OnStartEditSession()
            Next
            DrawNode(Nothing)
            Expand()
        Catch ex As Exception
            MessageBox.Show("Error editing layer.")
        End Try
    End Sub

    Public Overrides Sub StopEditing(save As Boolean)
        ' The base stop runs before any child finishes or saves.
        MyBase.StopEditing(save)
        'Editing all types of patches that edit features in the same group
        Dim lyrs As New List(Of FeatureLayer)
        For Each nd As Layer In Nodes
            If TypeOf nd Is FeatureLayer Then
                lyrs.Add(nd)
            End If
        Next
        'Just in case we have a mix of both... non FeatureLayer layers first
        For Each nd As Layer In Nodes
            ' Non-feature children finish before any feature layer is saved.
            If Not TypeOf (nd) Is FeatureLayer Then
                nd.AfterStoppedEditing()
            End If
        Next
        ' All feature-layer saves happen inside one MultiLayerReloadSuppressor scope covering the
        ' whole group.
        Using New MultiLayerReloadSuppressor(lyrs)
            For Each fLyr In lyrs
                Dim fe As EditLayers.FeatureEditor = fLyr.FeatureEditor
                ' Without an editor the layer saves directly. Otherwise the active feature is
                ' closed before the editor saves.
                If fe Is Nothing Then
                    fLyr.Save()
                Else
                    fe.CloseActiveFeature()
                    fe.SaveAndClose()
                End If
                fLyr.AfterStoppedEditing()
            Next
        End Using
        For Each action In _editSaveActions
            action(save)
        Next
    End Sub

    Private ReadOnly _editSaveActions As New List(Of Action(Of Boolean))

    ''' <summary>
    ''' Adds an action that StopEditing runs, with its save flag, after the children are saved or dropped.
    ''' </summary>
    Public Sub AddEditSaveAction(action As Action(Of Boolean))
        _editSaveActions.Add(action)
    End Sub

End Class
