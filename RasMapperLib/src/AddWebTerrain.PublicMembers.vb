' Exposes the terrain form's results and a shared factory that keeps one form per WebSource in
' _singletonDictionary; Success and DownloadDirectory can only be set from within the class.
Partial Public Class AddWebTerrain
    Inherits System.Windows.Forms.Form
    Implements IWebPolygonLayerController

    Public Property Success() As Boolean
        Get
            Return _success
        End Get
        Private Set(value As Boolean)
            _success = value
        End Set
    End Property

    Public Property DownloadDirectory As String
        Get
            Return _downloadDirectory
        End Get
        Private Set(value As String)
            _downloadDirectory = value
        End Set
    End Property

    Public ReadOnly Property CurrenWebSource As WebSource
        Get
            Return _dgvMode
        End Get
    End Property

    Public Shared Function ShowAddWebTerrain(source As WebSource) As AddWebTerrain
        ' A cached entry is replaced when IsAddWebTerrainOpen reports false for it, so a form that
        ' is not open is never reused.
        If Not _singletonDictionary.ContainsKey(source) OrElse Not IsAddWebTerrainOpen(source) Then
            _singletonDictionary(source) = New AddWebTerrain(source)
        End If

        ' A form that is already open is returned without calling Show again.
        If Not IsAddWebTerrainOpen(source) Then
            _singletonDictionary(source).Show()
        End If

        Return _singletonDictionary(source)
    End Function

End Class
