''' <summary>
''' Stores Boolean flags, all False by default, that select which cross-section attributes and SAEV
''' data are to be updated. SetUpdateAll writes the six field-backed flags together, and
''' GetUpdateAll reports a combined state over part of them. The ineffective-area and
''' blocked-obstruction flags are auto-properties that neither bulk method reads or writes, so
''' callers set them one by one.
''' </summary>
Public Class GeometryEditorProperties
    Private _updateXSElevations As Boolean = False
    Private _updateXSRiverStations As Boolean = False
    Private _updateXSBankStations As Boolean = False
    Private _updateXSReachLengths As Boolean = False
    Private _updateXSManningsN As Boolean = False
    Private _updateSAEV As Boolean = False

    ''' <summary>
    ''' Ineffective areas and blocked obstructions keep their current values, so a call with True
    ''' leaves them False unless they were set separately.
    ''' </summary>
    Public Sub SetUpdateAll(ByVal update As Boolean)
        _updateXSElevations = update
        _updateXSRiverStations = update
        _updateXSBankStations = update
        _updateXSReachLengths = update
        _updateXSManningsN = update
        _updateSAEV = update
    End Sub
    ''' <summary>
    ''' The result is True exactly when elevations, river stations, bank stations and reach lengths
    ''' are all set. For example, with those four True and SAEV False, the second branch is skipped
    ''' and True is still returned, since it can only assign True.
    ''' </summary>
    Public Function GetUpdateAll() As Boolean
        Dim update As Boolean = False
        If _updateXSElevations AndAlso _updateXSRiverStations AndAlso _updateXSBankStations AndAlso _
            _updateXSReachLengths Then
            update = True
        End If
        If update AndAlso _updateSAEV Then
            update = True
        End If
        Return update
    End Function

    Public Property UpdateXSElevations() As Boolean
        Get
            Return _updateXSElevations
        End Get
        Set(value As Boolean)
            _updateXSElevations = value
        End Set
    End Property

    Public Property UpdateXSRiverStations() As Boolean
        Get
            Return _updateXSRiverStations
        End Get
        Set(value As Boolean)
            _updateXSRiverStations = value
        End Set
    End Property

    Public Property UpdateXSBanksStations() As Boolean
        Get
            Return _updateXSBankStations
        End Get
        Set(value As Boolean)
            _updateXSBankStations = value
        End Set
    End Property

    Public Property UpdateXSReachLengths() As Boolean
        Get
            Return _updateXSReachLengths
        End Get
        Set(value As Boolean)
            _updateXSReachLengths = value
        End Set
    End Property

    Public Property UpdateXSManningsN() As Boolean
        Get
            Return _updateXSManningsN
        End Get
        Set(value As Boolean)
            _updateXSManningsN = value
        End Set
    End Property

    ''' <summary>
    ''' Ineffective flow area and blocked obstruction polygons update the cross sections they cross.
    ''' </summary>
    Public Property UpdateXSIneffectiveAreas As Boolean = False
    Public Property UpdateXSBlockedObstructions As Boolean = False

    ''' <summary>
    ''' SetUpdateAll writes this flag, but its value does not change what GetUpdateAll returns.
    ''' </summary>
    Public Property UpdateSAEV() As Boolean
        Get
            Return _updateSAEV
        End Get
        Set(value As Boolean)
            _updateSAEV = value
        End Set
    End Property

End Class
