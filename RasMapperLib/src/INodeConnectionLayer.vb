''' <summary>
''' A feature layer whose features connect to river nodes: InitializeCommonColumns gives it the
''' Type, River, Reach, RS and Connection columns that the extension getters and setters read.
''' </summary>
Public Interface INodeConnectionLayer
End Interface
