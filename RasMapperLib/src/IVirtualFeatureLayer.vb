''' <summary>
''' Exposes, read-only, the FeatureLayer an implementing layer names as its source.
''' </summary>
Public Interface IVirtualFeatureLayer
    ReadOnly Property SourceLayer As FeatureLayer
End Interface
