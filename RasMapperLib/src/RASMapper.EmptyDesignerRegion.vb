Partial Public Class RASMapper
    Inherits System.Windows.Forms.Form


#Region "Wind Control Designer Generated Code"

#End Region

End Class
