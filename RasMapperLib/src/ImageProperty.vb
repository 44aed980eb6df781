' Holds a layer's alpha value, read from the _tb control, and its resampling method, chosen from a
' combo box. The combo box is filled from SharedData.GDALResampleNames either when the form loads
' or when ResampleMethod is set, whichever comes first, so a method can be set before the form is
' shown.
Imports Geospatial.GDALAssist

Public Class ImageProperty

    Private Sub ImageProperty_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        EnsureResampleMethodsLoaded()
    End Sub

    Private Sub EnsureResampleMethodsLoaded()
        ' The empty check stops the names from being added twice when both the Load event and the
        ' setter run.
        If Me.cboMethod.Items.Count = 0 Then
            For Each resampleName As String In SharedData.GDALResampleNames
                Me.cboMethod.Items.Add(resampleName)
            Next
        End If
    End Sub

    Public Property Alpha() As Byte
        Get
            Return _tb.Value
        End Get
        Set(ByVal value As Byte)
            _tb.Value = value
        End Set
    End Property

    Public Property ResampleMethod As String
        Get
            Return cboMethod.SelectedItem
        End Get
        Set(value As String)
            EnsureResampleMethodsLoaded()
            cboMethod.SelectedItem = value
        End Set
    End Property

End Class
