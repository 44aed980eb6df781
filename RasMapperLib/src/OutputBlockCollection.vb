' Holds the named TimeProfile output blocks read from a results file, plus two sediment profiles
' kept outside the dictionary. The base, DSS hydrograph and DSS profile properties are views onto
' fixed keys of _blocks. The Parse functions fill it from unsteady, quasi-unsteady or steady HDF5
' results, and TryParseResultFile picks the first result type present. StreamOut and StreamIn
' write and read the five profiles in one fixed order, which both must keep.
Imports H5Assist

Partial Public Class OutputBlockCollection
  Implements Global.Utility.Systems.IStreamableObject

  Public Const sBaseOutput As String = "Base Output"
  Public Const sDssHydrographOutput As String = "DSS Hydrograph Output"
  Public Const sDssProfileOutput As String = "DSS Profile Output"

  Private _blocks As New Dictionary(Of String, TimeProfile)
  ''' <summary>
  ''' Returns the dictionary itself, so entries changed through it are seen by BaseOutput and the
  ''' other keyed properties.
  ''' </summary>
  Public ReadOnly Property Blocks As Dictionary(Of String, TimeProfile)
    Get
      Return _blocks
    End Get
  End Property

  Public ReadOnly Property BaseProfileCount As Integer
    Get
      Dim bo = Me.BaseOutput
      If bo Is Nothing Then Return 0

      Return bo.ProfileCount
    End Get
  End Property

  ''' <summary>
  ''' Returns Nothing when the sBaseOutput key is absent, which BaseProfileCount turns into zero.
  ''' </summary>
  Public Property BaseOutput As TimeProfile
    Get
      If (_blocks Is Nothing) Then Return Nothing

      Dim tv As TimeProfile = Nothing
      _blocks.TryGetValue(sBaseOutput, tv)
      Return tv
    End Get
    Set(value As TimeProfile)
      ' Indexer assignment adds the key or replaces the existing entry.
      _blocks(sBaseOutput) = value
    End Set
  End Property

  Public Property DSSHydrographOutput As TimeProfile
    Get
      If (_blocks Is Nothing) Then Return Nothing

      Dim tv As TimeProfile = Nothing
      _blocks.TryGetValue(sDssHydrographOutput, tv)
      Return tv
    End Get
    Set(value As TimeProfile)
      _blocks(sDssHydrographOutput) = value
    End Set
  End Property

  Public Property DSSProfileOutput As TimeProfile
    Get
      If (_blocks Is Nothing) Then Return Nothing

      Dim tv As TimeProfile = Nothing
      _blocks.TryGetValue(sDssProfileOutput, tv)
      Return tv
    End Get
    Set(value As TimeProfile)
      _blocks(sDssProfileOutput) = value
    End Set
  End Property

  Public Property SedimentProfiles As TimeProfile
  Public Property SedimentXSProfiles As TimeProfile


  ''' <summary>
  ''' Reads the five profiles in the same order StreamOut writes them. Each slot gets a new
  ''' TimeProfile, so a profile that was Nothing when streamed out comes back as an empty
  ''' TimeProfile.
  ''' </summary>
  Public Sub StreamIn(br As IO.BinaryReader) Implements Global.Utility.Systems.IStreamableObject.StreamIn
    Dim tp As New TimeProfile
    tp.StreamIn(br)

    Me.BaseOutput = tp
    tp = New TimeProfile
    tp.StreamIn(br)
    Me.DSSHydrographOutput = tp

    tp = New TimeProfile
    tp.StreamIn(br)
    Me.DSSProfileOutput = tp

    tp = New TimeProfile
    tp.StreamIn(br)
    Me.SedimentProfiles = tp

    tp = New TimeProfile
    tp.StreamIn(br)
    Me.SedimentXSProfiles = tp
  End Sub

  Public Sub StreamOut(bw As IO.BinaryWriter) Implements Global.Utility.Systems.IStreamableObject.StreamOut
    ' One shared empty profile is written in place of any missing profile, so the stream always
    ' holds five entries in the order StreamIn expects.
    Dim nullTP As New TimeProfile

    If Me.BaseOutput IsNot Nothing Then
      Me.BaseOutput.StreamOut(bw)
    Else
      nullTP.StreamOut(bw)
    End If

    If Me.DSSHydrographOutput IsNot Nothing Then
      Me.DSSHydrographOutput.StreamOut(bw)
    Else
      nullTP.StreamOut(bw)
    End If

    If Me.DSSProfileOutput IsNot Nothing Then
      Me.DSSProfileOutput.StreamOut(bw)
    Else
      nullTP.StreamOut(bw)
    End If

    If Me.SedimentProfiles IsNot Nothing Then
      Me.SedimentProfiles.StreamOut(bw)
    Else
      nullTP.StreamOut(bw)
    End If

    If Me.SedimentXSProfiles IsNot Nothing Then
      Me.SedimentXSProfiles.StreamOut(bw)
    Else
      nullTP.StreamOut(bw)
    End If
  End Sub


  ''' <summary>
  ''' Every block under the unsteady output blocks group becomes a dictionary entry, and the result
  ''' replaces the default dictionary. The two sediment profiles are read from their own subgroups.
  ''' </summary>
  Public Shared Function ParseUnsteady(hr As H5Reader) As OutputBlockCollection
    Dim blockGroup As String = RasMapperLib.Layer.Unsteady_Output & "/" & RasMapperLib.Layer.Unsteady_OutputBlocks
    Dim data = TimeProfile.ReadAllUnsteady(hr, blockGroup)

    Dim obc As New OutputBlockCollection With {
      ._blocks = data,
      .SedimentProfiles = TimeProfile.ReadUnsteadyTimeProfile(hr, Unsteady_Output & "/" & Unsteady_OutputBlocks & "/" & Unsteady_Blocks_Sediment & "/" & Unsteady_Blocks_Sediment_TimeSeries, Unsteady_Blocks_Sediment),
      .SedimentXSProfiles = TimeProfile.ReadUnsteadyTimeProfile(hr, Unsteady_Output & "/" & Unsteady_OutputBlocks & "/" & Unsteady_Blocks_SedimentXS & "/" & Unsteady_Blocks_Sediment_TimeSeries, Unsteady_Blocks_SedimentXS)}
    ' A file with no sBaseOutput block is rejected with an exception; TryParseResultFile turns it
    ' into an error message.
    If obc.BaseOutput Is Nothing Then Throw New Layer.BadFileException("Malformed Unsteady Results dataset.")
    Return obc

  End Function

  Public Shared Function ParseQuasiUnsteady(hr As H5Reader) As OutputBlockCollection
    Dim obc As New OutputBlockCollection With {
      .BaseOutput = TimeProfile.ReadUnsteadyTimeProfile(hr, Layer.Quasi_Unsteady_Result & "/" & Unsteady_OutputBlocks & "/" & Unsteady_Blocks_Sediment & "/" & Unsteady_Blocks_Sediment_TimeSeries, Unsteady_Blocks_Sediment)
    }
    ' The sediment time series serves as the base output, so both properties refer to the same
    ' TimeProfile object.
    obc.SedimentProfiles = obc.BaseOutput

    obc.SedimentXSProfiles = TimeProfile.ReadUnsteadyTimeProfile(hr, Layer.Quasi_Unsteady_Result & "/" & Unsteady_OutputBlocks & "/" & Unsteady_Blocks_SedimentXS & "/" & Unsteady_Blocks_Sediment_TimeSeries, Unsteady_Blocks_SedimentXS)
    Return obc
  End Function

  Public Shared Function ParseSteady(hr As H5Reader) As OutputBlockCollection
    Const sBaseProfilesSteady As String = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles"

    Dim obc As New OutputBlockCollection() With {
      ._blocks = New Dictionary(Of String, TimeProfile)
    }

    ' Only the base output is read, from a fixed path. If ReadSteady returns Nothing, the key
    ' still exists and BaseOutput returns Nothing without raising an error.
    obc.Blocks(OutputBlockCollection.sBaseOutput) = TimeProfile.ReadSteady(hr, sBaseProfilesSteady)
    Return obc
  End Function

  ''' <summary>
  ''' Result groups are checked in the order unsteady, quasi-unsteady, steady, uncertainty analysis,
  ''' and the first one present decides the parser.
  ''' </summary>
  Public Shared Function TryParseResultFile(hr As H5Reader, ByRef errMessage As String) As OutputBlockCollection
    Try
      If hr.ExistsAsGroup(Layer.Unsteady_Result) Then Return ParseUnsteady(hr)
      If hr.ExistsAsGroup(Layer.Quasi_Unsteady_Result) Then Return ParseQuasiUnsteady(hr)
      If hr.ExistsAsGroup(Layer.Steady_Result) Then Return ParseSteady(hr)
      If hr.ExistsAsGroup(Layer.Uncertainty_Analysis_Result) Then Return ParseUncertaintyAnalysis(hr)

      errMessage = "No known results types found."
      Return Nothing
    Catch ex As Exception
      ' Holds the exception message followed by the stack trace. errMessage is set only when Nothing is
      ' returned.
      errMessage = ex.Message & Environment.NewLine & ex.StackTrace
      Return Nothing
    End Try
  End Function
End Class
