' Builds slash-separated dataset path strings for processed summary results. Cross sections get
' fixed paths, and 2D flow areas get one path per mesh name. Each path joins a fixed results root,
' the section name, "Processed Data", the "/Profile (Horizontal)" segment held by Profile, and a
' leaf naming the quantity. Nested classes reach the private constants of the classes that contain
' them. Each per-mesh function has a list overload that maps its single-name form over the given
' names.
Namespace Names
Public Class PostProcessDatasets


  ''' <summary>
  ''' Carries a leading slash because in flow-area paths it follows a mesh name that has no trailing
  ''' separator.
  ''' </summary>
  Const ProcessedData As String = "/Processed Data"

  Public Class Profile

    ''' <summary>
    ''' Shared by both nested classes. It is private, yet they can reach it because nested types see
    ''' their container's private members.
    ''' </summary>
    Const Orientation As String = "/Profile (Horizontal)"

    Public Class CrossSections
      ''' <summary>
      ''' Shadows the outer ProcessedData and has no leading slash, since BASE already ends with a
      ''' slash.
      ''' </summary>
      Const ProcessedData As String = "Processed Data"

      Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/"
      ''' <summary>
      ''' Resolves to ".../Summary Output/Cross Sections/Processed Data/Profile (Horizontal)", and
      ''' each function below appends one leaf such as "/Maximum DV".
      ''' </summary>
      Const PREFIX As String = BASE & ProcessedData & PostProcessDatasets.Profile.Orientation


      ''' <summary>
      ''' Cross-section paths take no mesh name, so these functions have no parameters and each
      ''' returns one fixed path.
      ''' </summary>
      Public Shared Function MaxDV() As String
        Return Profile.CrossSections.PREFIX & "/Maximum DV"
      End Function
      Public Shared Function MinDV() As String
        Return Profile.CrossSections.PREFIX & "/Minimum DV"
      End Function

      Public Shared Function MaxDVSq() As String
        Return Profile.CrossSections.PREFIX & "/Maximum DV-SQ"
      End Function
      Public Shared Function MinDVSq() As String
        Return Profile.CrossSections.PREFIX & "/Minimum DV-SQ"
      End Function


      Public Shared Function MaxShear() As String
        Return Profile.CrossSections.PREFIX & "/Maximum Shear"
      End Function
      Public Shared Function MinShear() As String
        Return Profile.CrossSections.PREFIX & "/Minimum Shear"
      End Function


    End Class
    Public Class FlowAreas
      ''' <summary>
      ''' Ends with a slash so the mesh name follows directly as the next path segment.
      ''' </summary>
      Const BASE As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/2D Flow Areas/"

#Region "Max and Min Values"
      ''' <summary>
      ''' With meshname "A" this yields ".../2D Flow Areas/A/Processed Data/Profile
      ''' (Horizontal)/Maximum Shear". The name is inserted as given, so a name containing a slash
      ''' adds path levels.
      ''' </summary>
      Public Shared Function MaxShear(meshname As String) As String
        Return FlowAreas.BASE & meshname & PostProcessDatasets.ProcessedData & PostProcessDatasets.Profile.Orientation & "/Maximum Shear"
      End Function
      ''' <summary>
      ''' A Nothing input returns Nothing, not an empty list. Otherwise the result holds one path
      ''' per name, in input order, with duplicates kept.
      ''' </summary>
      Public Shared Function MaxShear(meshnames As IEnumerable(Of String)) As List(Of String)
        If meshnames Is Nothing Then
          Return Nothing
        End If
        Return (From mn As String In meshnames
                Select FlowAreas.MaxShear(mn)).ToList
      End Function

      Public Shared Function MinShear(meshname As String) As String
        Return FlowAreas.BASE & meshname & PostProcessDatasets.ProcessedData & PostProcessDatasets.Profile.Orientation & "/Minimum Shear"
      End Function
      ''' <summary>
      ''' Follows the same null and ordering rules as the MaxShear list overload.
      ''' </summary>
      Public Shared Function MinShear(meshnames As IEnumerable(Of String)) As List(Of String)
        If meshnames Is Nothing Then
          Return Nothing
        End If
        Return (From mn As String In meshnames
                Select FlowAreas.MinShear(mn)).ToList
      End Function


      ''' <summary>
      ''' DV paths differ from the shear paths only in their leaf name.
      ''' </summary>
      Public Shared Function MaxDV(meshname As String) As String
        Return FlowAreas.BASE & meshname & PostProcessDatasets.ProcessedData & PostProcessDatasets.Profile.Orientation & "/Maximum DV"
      End Function
      Public Shared Function MaxDV(meshnames As IEnumerable(Of String)) As List(Of String)
        If meshnames Is Nothing Then
          Return Nothing
        End If
        Return (From mn As String In meshnames
                Select FlowAreas.MaxDV(mn)).ToList
      End Function
      Public Shared Function MinDV(meshname As String) As String
        Return FlowAreas.BASE & meshname & PostProcessDatasets.ProcessedData & PostProcessDatasets.Profile.Orientation & "/Minimum DV"
      End Function
      Public Shared Function MinDV(meshnames As IEnumerable(Of String)) As List(Of String)
        If meshnames Is Nothing Then
          Return Nothing
        End If
        Return (From mn As String In meshnames
                Select FlowAreas.MinDV(mn)).ToList
      End Function

      ''' <summary>
      ''' "DV-SQ" is the leaf segment exactly as it appears in the path.
      ''' </summary>
      Public Shared Function MaxDVSq(meshname As String) As String
        Return FlowAreas.BASE & meshname & PostProcessDatasets.ProcessedData & PostProcessDatasets.Profile.Orientation & "/Maximum DV-SQ"
      End Function
      Public Shared Function MaxDVSq(meshnames As IEnumerable(Of String)) As List(Of String)
        If meshnames Is Nothing Then
          Return Nothing
        End If
        Return (From mn As String In meshnames
                Select FlowAreas.MaxDVSq(mn)).ToList
      End Function
      Public Shared Function MinDVSq(meshname As String) As String
        Return FlowAreas.BASE & meshname & PostProcessDatasets.ProcessedData & PostProcessDatasets.Profile.Orientation & "/Minimum DV-SQ"
      End Function
      Public Shared Function MinDVSq(meshnames As IEnumerable(Of String)) As List(Of String)
        If meshnames Is Nothing Then
          Return Nothing
        End If
        Return (From mn As String In meshnames
                Select FlowAreas.MinDVSq(mn)).ToList
      End Function
#End Region

      ''' <summary>
      ''' Face hydraulic quantities use the same prefix as the max and min values and differ only in
      ''' the leaf name.
      ''' </summary>
      Public Shared Function HydraulicArea(meshname As String) As String
        Return FlowAreas.BASE & meshname & PostProcessDatasets.ProcessedData & PostProcessDatasets.Profile.Orientation & "/Face Hydraulic Area"
      End Function
      Public Shared Function HydraulicArea(meshnames As IEnumerable(Of String)) As List(Of String)
        If meshnames Is Nothing Then
          Return Nothing
        End If
        Return (From mn As String In meshnames
                Select FlowAreas.HydraulicArea(mn)).ToList
      End Function

      Public Shared Function HydraulicDepth(meshname As String) As String
        Return FlowAreas.BASE & meshname & PostProcessDatasets.ProcessedData & PostProcessDatasets.Profile.Orientation & "/Face Hydraulic Depth"
      End Function
      Public Shared Function HydraulicDepth(meshnames As IEnumerable(Of String)) As List(Of String)
        If meshnames Is Nothing Then
          Return Nothing
        End If
        Return (From mn As String In meshnames
                Select FlowAreas.HydraulicDepth(mn)).ToList
      End Function

      Public Shared Function HydraulicRadius(meshname As String) As String
        Return FlowAreas.BASE & meshname & PostProcessDatasets.ProcessedData & PostProcessDatasets.Profile.Orientation & "/Face Hydraulic Radius"
      End Function
      ''' <summary>
      ''' As with each list overload here, an empty input yields an empty list rather than Nothing.
      ''' </summary>
      Public Shared Function HydraulicRadius(meshnames As IEnumerable(Of String)) As List(Of String)
        If meshnames Is Nothing Then
          Return Nothing
        End If
        Return (From mn As String In meshnames
                Select FlowAreas.HydraulicRadius(mn)).ToList
      End Function

    End Class
  End Class


  Public Class TimeSeries
    Public Class FlowAreas


    End Class
  End Class

End Class
End Namespace
