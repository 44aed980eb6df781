''' <summary>
''' Abstract holder of a copied list of geometry errors, with subclasses supplying the layer names,
''' feature names and display feature. Messages are joined with ", " for one line or with newlines
''' for multi-line text, and an empty list gives "".
''' </summary>
Public MustInherit Class GeometryErrorCollectionBase

    Public Errors As List(Of GeometryError)

    Public MustOverride Function GetLayerNames() As String
    Public MustOverride Function GetFeatureNames() As String
    Public MustOverride Function GetCurrentFeature() As Feature

    Public Sub New(errs As IList(Of GeometryError))
        Errors = errs.ToList()
    End Sub
    Public Function GetErrorDescription() As String
        Return String.Join(", ", Errors.Select(Function(gerr) gerr.Message))
    End Function
    Public Function GetParsedErrorDescription() As String
        Return String.Join(Environment.NewLine, Errors.Select(Function(gerr) gerr.Message))
    End Function

End Class
