''' <summary>
''' What editing code asks of the main window: to be told when an edit session starts or stops, and
''' to hand out the active edit toolbar. RASMapper implements it.
''' </summary>
Public Interface IRASMapper
    Sub NotifyStartEditSession()
    Sub NotifyStopEditSession()
    Function GetActiveEditorToolbar() As FeatureEditorToolbar
End Interface
