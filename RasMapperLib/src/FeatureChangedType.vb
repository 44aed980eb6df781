''' <summary>
''' FeatureModified is 0, so a default value reads as a modification.
''' </summary>
Public Enum FeatureChangedType
    FeatureModified = 0
    FeatureDeleted
    FeatureAdded
    ''' <summary>
    ''' Features brought in by an import. Imports here add through AddFeatureRange, which raises
    ''' FeatureAdded, so handlers test for both.
    ''' </summary>
    FeaturesImported
End Enum
