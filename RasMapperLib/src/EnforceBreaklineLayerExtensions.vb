''' <summary>
''' Adds breakline spacing attributes to feature layers that also implement IEnforceBreaklineLayer,
''' then reads or writes them by feature ID. InitializeBreaklineColumns has to run first, so that
''' the columns the getters and setters address exist. Near spacing, near repeats and far spacing
''' use column names supplied by the layer itself. The protection flag uses a fixed name from
''' EnforceBreaklineConstants.
''' </summary>
Friend Module EnforceBreaklineLayerExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Sub InitializeBreaklineColumns(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T)
        Dim spacingColumnGroup As New DataColumnGroup("Breakline Spacing", True)
        lyr.AddManagedAttributeColumn(lyr.NearSpacingColumnName, lyr.NearSpacingDiskName, GetType(Single), spacingColumnGroup)
        lyr.AddManagedAttributeColumn(lyr.NearRepeatsColumnName, lyr.NearRepeatsDiskName, GetType(Integer), spacingColumnGroup)
        lyr.AddManagedAttributeColumn(lyr.FarSpacingColumnName, lyr.FarSpacingDiskName, GetType(Single), spacingColumnGroup)
        ' Every column gets a display name and a separate disk name; the protection flag's disk
        ' name is fixed as "Protection Radius".
        lyr.AddManagedAttributeColumn(EnforceBreaklineConstants.sEnforceOneCellProtection, "Protection Radius", GetType(Boolean), spacingColumnGroup)
    End Sub
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetNearSpacing(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer) As Single
        ' NaN is passed as the fallback value, so callers must test the result with Single.IsNaN
        ' rather than compare it to zero.
        Return lyr.FeatureTable().GetSingle(fid, lyr.NearSpacingColumnName, Single.NaN)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetNearSpacing(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer, spacing As Single)
        ' Negative spacings are dropped silently and the stored value stays unchanged, while zero
        ' is accepted: -5 writes nothing, 0 is stored.
        If 0 > spacing Then Exit Sub
        Dim ftr = lyr.FeatureRow(fid)
        ftr(lyr.NearSpacingColumnName) = spacing
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetNearRepeats(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer) As Integer
        ' The fallback here is 0 repeats rather than NaN, because this column holds integers.
        Return lyr.FeatureTable().GetInteger(fid, lyr.NearRepeatsColumnName, 0)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetNearRepeats(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer, repeats As Integer)
        ' Unlike the spacing setters, this one has no range check, so a negative repeat count is
        ' stored as given.
        Dim ftr = lyr.FeatureRow(fid)
        ftr(lyr.NearRepeatsColumnName) = repeats
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetFarSpacing(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer) As Single
        ' Uses the same NaN fallback as GetNearSpacing.
        Return lyr.FeatureTable().GetSingle(fid, lyr.FarSpacingColumnName, Single.NaN)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetFarSpacing(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer, spacing As Single)
        If 0 > spacing Then Exit Sub
        Dim ftr = lyr.FeatureRow(fid)
        ftr(lyr.FarSpacingColumnName) = spacing
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetEnforceOneCellProtectionRadius(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer) As Boolean
        ' No fallback is passed here, so the result for a missing value depends on GetBoolean's
        ' own default.
        Return lyr.FeatureTable.GetBoolean(fid, EnforceBreaklineConstants.sEnforceOneCellProtection)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetEnforceOneCellProtectionRadius(Of T As {FeatureLayer, IEnforceBreaklineLayer})(lyr As T, fid As Integer, value As Boolean)
        Dim ftr = lyr.FeatureRow(fid)
        ftr(EnforceBreaklineConstants.sEnforceOneCellProtection) = value
    End Sub

End Module
