''' <summary>
''' Adds a Suspended switch to DataGridView. While it is True, OnRowStateChanged skips the base
''' call, so per-row state changes such as bulk Visible toggles do not raise RowStateChanged.
''' Switching it on briefly suspends the CurrencyManager binding and flips row 0's Visible off and
''' back.
''' </summary>
Public Class DataGridViewFastRowVisibility
    Inherits DataGridView

    Private _suspended As Boolean = False
    Public Property Suspended() As Boolean
        Get
            Return Me._suspended
        End Get
        Set(ByVal value As Boolean)
            If Me._suspended <> value Then
                Me._suspended = value
                ' This runs only on a change to True, and only when row 0 is a data row rather
                ' than the new-row placeholder.
                If Me._suspended AndAlso Me.Rows.Count > 0 AndAlso Not Me.Rows(0).IsNewRow Then
                    Dim manager As System.Windows.Forms.CurrencyManager = CType(Me.BindingContext(Me.DataSource), System.Windows.Forms.CurrencyManager)
                    manager.SuspendBinding()
                    Dim visible As Boolean = Me.Rows(0).Visible
                    Me.Rows(0).Visible = Not visible
                    Me.Rows(0).Visible = visible
                    manager.ResumeBinding()
                End If
            End If
        End Set
    End Property

    Protected Overloads Overrides Sub OnRowStateChanged(ByVal rowIndex As Integer, ByVal e As System.Windows.Forms.DataGridViewRowStateChangedEventArgs)
        If Not Me._suspended Then
            MyBase.OnRowStateChanged(rowIndex, e)
        End If
    End Sub

End Class
