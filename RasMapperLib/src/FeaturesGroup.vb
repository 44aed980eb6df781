''' <summary>
''' Manages the "Features" group in the map tree, which holds the project's feature layers and
''' always ends up with one profile-lines polyline layer. LoadCompleted reuses the first child named
''' "Profile Lines" that is a PolylineFeatureLayer. When no such child exists,
''' CreateNewProfileLinesLayer builds one on a unique shapefile in the Features folder. The group's
''' context menu creates point, polyline or polygon layers with a name prompt, or adds an existing
''' vector layer. NodeName, NodeText and XMLNodeName all resolve to "Features".
''' </summary>
Public Class FeaturesGroup
	Inherits BaseGroup

	Private Const sFeaturesFolder As String = "Features"
	Private Const sProfileLines As String = "Profile Lines"
	Public ProfileLineLayer As PolylineFeatureLayer

	Public Sub New()
		MyBase.New()
	End Sub
	Public Overrides Sub LoadCompleted()
		Call MyBase.LoadCompleted()
		' Find matches by node key and, with False, searches only direct children. A node with
		' that name may not be a polyline layer, so each match is type-checked and the first that
		' casts is used.
		Dim plfl = Nodes.Find(sProfileLines, False)
		If plfl.Count = 0 Then
			Call CreateNewProfileLinesLayer()
		Else
			Dim proflayer As PolylineFeatureLayer = Nothing
			For i As Integer = 0 To plfl.Count - 1
				proflayer = TryCast(plfl(i), PolylineFeatureLayer)
				If proflayer IsNot Nothing Then Exit For
			Next
			If proflayer IsNot Nothing Then
				ProfileLineLayer = proflayer
			Else
				Call CreateNewProfileLinesLayer()
			End If
		End If
		' Runs on both the reused and the new layer, so ProfileLineLayer is set before these calls
		' on every path.
		Call ProfileLineLayer.AddAutoNameColumn()
		Call ProfileLineLayer.SetToNamedEditor()
	End Sub
	Private Sub CreateNewProfileLinesLayer()
		' GetUniqueFilename gives the new shapefile a name in the Features folder that does not
		' collide with existing files, so a new layer does not point at an existing file.
		ProfileLineLayer = New PolylineFeatureLayer(sProfileLines, SharedData.GetUniqueFilename(sProfileLines, "shp", sFeaturesFolder))
		With ProfileLineLayer
			.SetLabelFeatures("Name")
		End With
		Call Me.Nodes.Add(ProfileLineLayer)
	End Sub
	Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
		MyBase.LoadContextMenuItems(sender, e)
		With ContextMenuStrip
			Dim tsmi As New ToolStripMenuItem("Create New Layer")
			Call .Items.Add(tsmi)
			' Each item adds the new layer to this group only when the name prompt returns a layer
			' (Nothing means it was cancelled), then selects it in the tree.
			Call tsmi.DropDownItems.Add("Point Layer", Nothing, Sub(ob, ev)
																	Dim lyr As FeatureLayer = SharedData.RasMapper.AddNewFeatureLayerPromptName(Of Point)(FeaturesGroup.sFeaturesFolder)
																	If lyr IsNot Nothing Then
																		Me.Nodes.Add(lyr)
																		SharedData.RasMapper.tvw.SelectedNode = lyr
																	End If
																End Sub)
			Call tsmi.DropDownItems.Add("Polyline Layer", Nothing, Sub(ob, ev)
																	   Dim lyr As FeatureLayer = SharedData.RasMapper.AddNewFeatureLayerPromptName(Of Polyline)(FeaturesGroup.sFeaturesFolder)
																	   If lyr IsNot Nothing Then
																		   Me.Nodes.Add(lyr)
																		   SharedData.RasMapper.tvw.SelectedNode = lyr
																	   End If
																   End Sub)
			Call tsmi.DropDownItems.Add("Polygon Layer", Nothing, Sub(ob, ev)
																	  Dim lyr As FeatureLayer = SharedData.RasMapper.AddNewFeatureLayerPromptName(Of Polygon)(FeaturesGroup.sFeaturesFolder)
																	  If lyr IsNot Nothing Then
																		  Me.Nodes.Add(lyr)
																		  SharedData.RasMapper.tvw.SelectedNode = lyr
																	  End If
																  End Sub)
			Call .Items.Add("Add Existing Layer", Nothing, Sub() SharedData.RasMapper.AddExistingVectorLayerPopup(Me))
		End With
	End Sub

	Public Overrides ReadOnly Property NodeName() As String
		Get
			Return sFeaturesFolder
		End Get
	End Property

	Public Overrides ReadOnly Property NodeText As String
		Get
			Return Me.NodeName
		End Get
	End Property

	Public Overrides ReadOnly Property XMLNodeName() As String
		Get
			Return Me.NodeName
		End Get
	End Property
End Class
