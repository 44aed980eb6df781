''' <summary>
''' FeatureModified is 0, so a default value reads as a modification.
''' </summary>
Public Enum FeatureChangedType
    FeatureModified = 0
    FeatureDeleted
    FeatureAdded
End Enum
