Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices
Imports H5Assist
Imports RasMapperLib.Mesh
Imports Utility.Processes

''' <summary>
''' ClassInterfaceType.None keeps COM interop from generating a class interface for this type, and
''' GuidAttribute binds the COM class identity to ClassId, so changing that constant changes the
''' identity clients register against.
''' </summary>
<ClassInterfaceAttribute(ClassInterfaceType.None)> _
<GuidAttribute(RASMapperCom.ClassId)> _
<ComVisible(True)> _
Public Class RASMapperCom

    ''' <summary>
    ''' ClassId is the value the GuidAttribute above registers; InterfaceId and EventsId are further
    ''' public identifier constants kept beside it.
    ''' </summary>
    Public Const ClassId As String = "507D0000-6057-43CE-93CF-0F0696D1C37F"
    Public Const InterfaceId As String = "507D0000-E16D-4B3B-82FE-9E5CCED58DBF"
    Public Const EventsId As String = "507D0000-668F-4398-ABE9-E303FC77AC7F"

#Region " Map Layers/Terrain Image "

    ''' <summary>
    ''' Layers drawn by MapLayersAndTerrainImage; EnsureMapLayers refills this list on each redraw,
    ''' reusing entries by name when no form is open so layers already loaded are not read again
    ''' from XML.
    ''' </summary>
    Private _mapLayers As List(Of Layer) = New List(Of Layer)
    ''' <summary>
    ''' Terrain chosen by GeometryTerrainAvailable and then read by TerrainExtent, the terrain
    ''' profile and volume methods and the map image; MapLayerNames sets it back to Nothing so the
    ''' next request picks a terrain again.
    ''' </summary>
    Private _geometryTerrain As TerrainLayer = Nothing

    ''' <summary>
    ''' Created on the first image request; its raster keeps the last extent and pixel size, which
    ''' MapLayersAndTerrainImage compares against each new request to decide whether to redraw.
    ''' </summary>
    Private _plot As Plot = Nothing
    ''' <summary>
    ''' Drawing surface handed to EnsureBitmapSize on each redraw and then locked to copy its pixels
    ''' into _plotBytes.
    ''' </summary>
    Private _plotBitmap As Bitmap = Nothing
    ''' <summary>
    ''' Cached pixel bytes of the last drawn image; Nothing forces the next MapLayersAndTerrainImage
    ''' call to redraw, which is what MapLayersAndTerrainClearCache relies on.
    ''' </summary>
    Private _plotBytes() As Byte = Nothing

    ''' <summary>
    ''' Terrain flag and layer-name list of the last redraw, compared with the next request's
    ''' arguments so that a change in either triggers a redraw.
    ''' </summary>
    Private _plotTerrain As Boolean
    Private _plotMapLayers() As String = Nothing

#End Region

#Region " Declarations "

    ''' <summary>
    ''' Points handed to the EditPoints dialog and read back afterwards through EditedPointsCount
    ''' and EditedPointsXY; the same list is cleared and reused on each EditPoints call.
    ''' </summary>
    Private _editedPoints As PointMs

    ''' <summary>
    ''' Source and destination projections stay Nothing until ConvertCoordinatesSetProjections runs,
    ''' and ConvertCoordinates uses whichever pair was set last.
    ''' </summary>
    Private _sourceSRSProjection As GDALAssist.Projection = Nothing
    Private _destinationSRSProjection As GDALAssist.Projection = Nothing

    ''' <summary>
    ''' Opens a handle to a thread by its ID; ConsoleProcessSuspend and ConsoleProcessResume call it
    ''' with SUSPEND_RESUME access for each thread of a tracked process.
    ''' </summary>
    Private Declare Function OpenThread Lib "kernel32.dll" (ByVal dwDesiredAccess As ThreadAccess, _
        ByVal bInheritHandle As Boolean, _
        ByVal dwThreadId As UInt32) As IntPtr

    ''' <summary>
    ''' The flag values match the Win32 thread access rights, so they can be combined with Or; the
    ''' callers shown pass only SUSPEND_RESUME.
    ''' </summary>
    <Flags()>
    Public Enum ThreadAccess As Integer
        TERMINATE = (&H1)
        SUSPEND_RESUME = (&H2)
        GET_CONTEXT = (&H8)
        SET_CONTEXT = (&H10)
        SET_INFORMATION = (&H20)
        QUERY_INFORMATION = (&H40)
        SET_THREAD_TOKEN = (&H80)
        IMPERSONATE = (&H100)
        DIRECT_IMPERSONATION = (&H200)
    End Enum

    ''' <summary>
    ''' Increments the thread's suspend count; the thread runs again only after ResumeThread has
    ''' brought the count back to zero.
    ''' </summary>
    Private Declare Function SuspendThread Lib "kernel32.dll" (ByVal hThread As IntPtr) As UInt32

    ''' <summary>
    ''' Decrements the suspend count by one, so a process suspended twice needs two resume calls
    ''' before its threads run.
    ''' </summary>
    Private Declare Function ResumeThread Lib "kernel32.dll" (ByVal hThread As IntPtr) As Integer

    ''' <summary>
    ''' Both SendMessage declarations bind the ANSI entry point, so string text is converted to the
    ''' ANSI code page; window handles travel as Int32 values received from the host. The string
    ''' overload is the one used with WM_SETTEXT throughout.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hWnd As Int32, ByVal wMsg As Int32, ByVal wParam As Int32, ByVal lParam As String) As Integer

    ''' <summary>
    ''' Overload of the same call that takes an integer lParam.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hWnd As Int32, ByVal wMsg As Int32, ByVal wParam As Int32, ByVal lParam As Int32) As Integer

    ''' <summary>
    ''' Brings the window with the given handle to the foreground; LoadRasMap uses it to raise an
    ''' already running 64-bit instance.
    ''' </summary>
    Private Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hwnd As Int32) As Int32

    ''' <summary>
    ''' Windows message that replaces a window's text; every update to a host window in the console
    ''' process code is sent with it.
    ''' </summary>
    Const WM_SETTEXT As Integer = 12
    ''' <summary>
    ''' Pairs of process ID and Process for each console process started by ConsoleProcessExecute;
    ''' created on first use, searched by FindConsoleProcess and shrunk by
    ''' ConsoleProcessRunWorkerCompleted.
    ''' </summary>
    Private _consoleProcesses As List(Of KeyValuePair(Of Integer, Process)) = Nothing

#End Region

#Region " Support Methods (no direct API binding) "

    ''' <summary>
    ''' Reads ActiveWriter on each buffered HDF writer field that has been assigned and discards the
    ''' result; CloseProject calls it after the project state has been reset.
    ''' </summary>
    Public Sub ValidateWritersDisposed()
        ' used in debugging
        If Not _hbwStrng Is Nothing Then Dim s = _hbwStrng.ActiveWriter
        If Not _hbwInt Is Nothing Then Dim s = _hbwInt.ActiveWriter
        If Not _hbwSng Is Nothing Then Dim s = _hbwSng.ActiveWriter
        If Not _hbwDbl Is Nothing Then Dim s = _hbwDbl.ActiveWriter
        If Not _bhwInfo Is Nothing Then Dim s = _bhwInfo.ActiveWriter
        If Not _bhwPart Is Nothing Then Dim s = _bhwPart.ActiveWriter
        If Not _bhwPoint Is Nothing Then Dim s = _bhwPoint.ActiveWriter
        If Not _hbwValues Is Nothing Then Dim s = _hbwValues.ActiveWriter
    End Sub

    ''' <summary>
    ''' Registers the new instance in SharedData.RasMapperCom, so other RasMapperLib code reaches
    ''' whichever instance was constructed last.
    ''' </summary>
    Public Sub New()
        SharedData.RasMapperCom = Me
    End Sub

#End Region

#Region " Load Rasmap File into RASMapper GUI "
    ''' <summary>
    ''' Clearing StandAloneMode first makes LoadRasMap show, restore and raise the form instead of
    ''' leaving it hidden.
    ''' </summary>
    Public Sub ShowRasMapper(ByVal filename As String, ByVal xmlText As String)
        SharedData.StandAloneMode = False
        LoadRasMap(filename, xmlText)
    End Sub
    ''' <summary>
    ''' Tries to open the stream up to ten times, sleeping 100 ms after each failure, so a file held
    ''' by another process gets about one second to become available. Returns Nothing after the
    ''' tenth failure; the caller owns any stream returned and must dispose it.
    ''' </summary>
    Public Shared Function WaitForFile(fullPath As String, mode As FileMode, access As FileAccess, share As FileShare) As FileStream
        For numTries As Integer = 0 To 9
            Dim fs As FileStream = Nothing
            Try
                fs = New FileStream(fullPath, mode, access, share)
                Return fs
            Catch ex As Exception
                If fs IsNot Nothing Then
                    fs.Dispose()
                End If
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' A fresh GUID is created for each launch and stored with the returned process ID in
    ''' SharedData, so LoadRasMap can later tell its own 64-bit process apart from an unrelated one
    ''' that reused the same ID.
    ''' </summary>
    Private Shared Sub LaunchRM64Internal(ByVal filename As String, ByVal xmlText As String)
        Dim procID As Integer = 0
        Dim newGUID As String = Guid.NewGuid.ToString
        ' Launch receives procID ByRef and fills it with the ID of the started process.
        PipeClient.StartRasMapper.Launch(newGUID, filename, xmlText, procID)
        SharedData.RasMapper64PID = procID
        SharedData.RasMapper64GUID = newGUID
    End Sub
    ''' <summary>
    ''' Reads options from xmlText and then either delegates the project to a 64-bit process or
    ''' loads it into the shared RASMapper form. In the second case it registers every geometry and
    ''' plan file listed in the XML that exists on disk and selects the current one.
    ''' </summary>
    Public Sub LoadRasMap(ByVal filename As String, ByVal xmlText As String)
        Dim doc As New XmlDocument()
        ' An empty xmlText leaves the document without a root, so the tag search below finds
        ' nothing and CommandLineArgs stays empty.
        If xmlText <> "" Then doc.LoadXml(xmlText)

        Dim nl = doc.GetElementsByTagName("CommandLineArgs")
        Dim CommandLineArgs As String = ""
        If nl IsNot Nothing AndAlso nl.Count > 0 Then
            CommandLineArgs = nl(0).InnerText
        End If

        ' Example: a 32-bit host with CommandLineArgs "" delegates to the 64-bit process; the same
        ' host with "-32" in the arguments, or any 64-bit host, loads the project here.
        If Not CommandLineArgs.Contains("-32") AndAlso Not Environment.Is64BitProcess Then
            ' A 32-bit host hands the work to a 64-bit instance, identified by its process ID and GUID.

            'First check if we have a process we've already started that is still running.
            Dim matchingProcessID As Integer = SharedData.RasMapper64PID
            Dim fProc As Process = Nothing
            ' A stored ID of 0 means no 64-bit process has been started from this host yet, so the
            ' lookup is skipped and one is launched.
            If matchingProcessID <> 0 Then
                Try
                    ' Process IDs can be reused once a process ends, so a match by ID alone is not
                    ' enough; the GUID check below confirms that this is the launched instance.
                    Dim rasMapProcess = Process.GetProcesses.FirstOrDefault(Function(pr As Process) pr.Id = matchingProcessID)
                    If rasMapProcess IsNot Nothing Then
                        ' Reading another process's command line can throw, for example when
                        ' access is denied; the Catch then treats the process as not matching, and
                        ' a new one is launched.
                        Dim comandlineargs = rasMapProcess.GetCommandLine
                        If comandlineargs.Contains(SharedData.RasMapper64GUID) Then
                            fProc = rasMapProcess
                        End If
                    End If
                Catch ex As Exception
                    fProc = Nothing
                End Try
            End If

            'No matching process is open, so we need to launch one.
            If fProc Is Nothing Then
                LaunchRM64Internal(filename, xmlText)
                ' The new process receives filename and xmlText at launch, so nothing else happens
                ' in this host.
                Return
            Else
                'We have an active process, so we need to make sure it comes to the foreground
                ' force it to the front here (in case it is already running and minimized)
                Try
                    ' An already running instance is only brought forward; filename and xmlText
                    ' are not passed to it here. If raising the window throws, a new instance is
                    ' launched instead.
                    SetForegroundWindow(CInt(fProc.MainWindowHandle))
                Catch ex As Exception
                    'If we can't show, launch a new one
                    LaunchRM64Internal(filename, xmlText)
                End Try
            End If
        Else 'We are in 64 bit rasmapper, or 32 bit rasmapper was launched by the user.

            ' Any value other than exactly "SI Units", including a missing element, selects US
            ' customary units.
            If RasMapperLib.Utilities.XML.StringTextElement(doc.DocumentElement, "Options/Units") = "SI Units" Then
                SharedData.Units = SharedData.EnumUnits.SIUnits
            Else
                SharedData.Units = SharedData.EnumUnits.USCustomary
            End If

            ' DebugMode is only switched on here; a True left from an earlier load stays True even
            ' when the option is absent.
            If RasMapperLib.Utilities.XML.StringTextElement(doc.DocumentElement, "Options/DebugMode") = "True" Then
                SharedData.DebugMode = True
            End If

            ' Integer.TryParse writes 0 into SharedData.HWNDRas when the element is missing or not
            ' an integer, so an invalid handle resets it to 0.
            Integer.TryParse(RasMapperLib.Utilities.XML.StringTextElement(doc.DocumentElement, "Options/NotificationHwnd"), SharedData.HWNDRas)

            ' The form is created once and reused for later loads until CloseProject releases it.
            If SharedData.RasMapper Is Nothing Then SharedData.RasMapper = New RASMapper
            Dim fRasMapper = SharedData.RasMapper

            ' Stays True for the whole load and is cleared after the Using block.
            SharedData.RasMapperIsLoading = True 'set this flag so none of the updates occur.
            ' In stand-alone mode the form is not shown, restored or raised from here.
            If Not SharedData.StandAloneMode Then
                fRasMapper.Show()
                If fRasMapper.WindowState = FormWindowState.Minimized Then fRasMapper.WindowState = FormWindowState.Normal
                fRasMapper.BringToFront()
            End If
            ' The Using block ties the wait cursor to the load; DisablePlotLayers stays True until
            ' the geometries and plans have been registered.
            Using New WaitCursor(fRasMapper)
                fRasMapper.DisablePlotLayers = True

                'If the current map file is already loaded, don't reload it.
                If fRasMapper.RasmapFilenameLoaded.ToLower <> filename.ToLower Then
                    SharedData.RasMapFilename = filename

                    If File.Exists(filename) Then
                        Try
                            If SharedData.RasMapDoc IsNot Nothing Then
                                ' The load reads SharedData.RasMapDoc and runs only when that
                                ' document is available after RasMapFilename has been set above.
                                fRasMapper.LoadRASMapFile(SharedData.RasMapDoc, SharedData.RasMapFilename)
                            End If
                        Catch ex As Exception
                            ' A failed load resets the shared parameters but does not stop the
                            ' geometry and plan registration that follows.
                            SharedData.ResetParameters()
                        End Try
                    Else
                        ' A filename that does not exist also resets the shared parameters and
                        ' clears the map extents.
                        SharedData.ResetParameters()
                        fRasMapper.ClearExtents()
                    End If
                End If

                Dim geom As RASGeometry = Nothing
                ' Each Filename attribute gets ".hdf" appended, so "C:\Proj\Proj.g01" becomes
                ' "C:\Proj\Proj.g01.hdf". Geometries whose file is absent are skipped, and when
                ' several carry Current="True" the last one wins.
                For Each geomNode As XmlNode In doc.SelectNodes("/RAS/Geometries/Geometry")
                    Dim geomFilename As String = RasMapperLib.Utilities.XML.StringAttribute(geomNode, "Filename", "") + ".hdf"
                    Dim geomTitle As String = RasMapperLib.Utilities.XML.StringAttribute(geomNode, "Title", "")
                    If File.Exists(geomFilename) Then
                        ' The title is passed through EnsureFileCharacters before it is used as
                        ' the geometry name.
                        Dim geomName As String = RasMapperLib.Utilities.Path.EnsureFileCharacters(geomTitle)
                        Dim fgeom As RASGeometry = fRasMapper.GeometriesGroup.EnsureGeometry(geomName, geomFilename)
                        If RasMapperLib.Utilities.XML.BooleanAttribute(geomNode, "Current", False) Then geom = fgeom
                    End If
                Next

                ' After processing Geometries, we choose the current plan to load.
                Dim res As RASResults = Nothing
                ' Plans are read the same way as geometries; this path is relative, and from the
                ' document node it resolves to the same root as the absolute path above.
                For Each resultsNode As XmlNode In doc.SelectNodes("RAS/Plans/Plan")
                    Dim resultsFilename As String = RasMapperLib.Utilities.XML.StringAttribute(resultsNode, "Filename", "") + ".hdf"
                    Dim resultsTitle As String = RasMapperLib.Utilities.XML.StringAttribute(resultsNode, "Title", "")
                    ' Plans flagged TestingAcceptedResult get "[Accepted]" appended to both Name
                    ' and Text, so they stand apart in the tree.
                    Dim resultsAccepted As Boolean = RasMapperLib.Utilities.XML.BooleanAttribute(resultsNode, "TestingAcceptedResult", False)
                    If File.Exists(resultsFilename) Then
                        ' A results file that fails to load is skipped silently, so the remaining
                        ' plans are still registered.
                        Try
                            Dim fres As RASResults = fRasMapper.ResultsGroup.EnsureResult(resultsFilename)
                            fres.ToolTipText = resultsTitle
                            If resultsAccepted Then
                                fres.Name &= "[Accepted]"
                                fres.Text = fres.Name
                            End If
                            If RasMapperLib.Utilities.XML.BooleanAttribute(resultsNode, "Current", False) Then
                                res = fres
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next

                'Expand all roots though.
                If res IsNot Nothing Then
                    ' The current plan wins over the current geometry; its node is expanded, and
                    ' it is selected only when nothing in the tree is already selected.
                    res.Expand()
                    If res.TreeView.SelectedNode Is Nothing Then
                        res.TreeView.SelectedNode = res
                    End If
                ElseIf geom IsNot Nothing Then
                    geom.Expand()
                    If geom.TreeView.SelectedNode Is Nothing Then
                        geom.TreeView.SelectedNode = geom
                    End If
                End If

                ' Plot layers are re-enabled before the legend is replotted.
                fRasMapper.DisablePlotLayers = False

                fRasMapper.ReplotLegend()
                GC.Collect()

            End Using
            SharedData.RasMapperIsLoading = False

        End If
    End Sub

#End Region

#Region " Load Rasmap File into RASMapper GUI "

    ''' <summary>
    ''' Force-closes the form and drops the reference, so the next LoadRasMap builds a new RASMapper
    ''' form. The filename is then cleared and the shared parameters reset, before the writer check
    ''' and a forced garbage collection.
    ''' </summary>
    Public Sub CloseProject()
        If SharedData.RasMapper IsNot Nothing Then
            SharedData.RasMapper.ForceCloseProject()
        End If
        SharedData.RasMapper = Nothing
        SharedData.RasMapFilename = ""
        SharedData.ResetParameters()

        ValidateWritersDisposed()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Does nothing unless a form is open and a rasmap filename is set.
    ''' </summary>
    Public Sub SaveProject()
        If SharedData.RasMapper IsNot Nothing AndAlso SharedData.RasMapFilename <> "" Then
            SharedData.RasMapper.SaveRASMapFile()
        End If
    End Sub

#End Region

#Region " Set different settings in RASMapperLib "

    ''' <summary>
    ''' Reads and writes SharedData.DebugMode directly, the same flag that LoadRasMap sets from the
    ''' Options/DebugMode element.
    ''' </summary>
    Public Property DebugMode() As Boolean
        Get
            Return SharedData.DebugMode
        End Get
        Set(ByVal value As Boolean)
            SharedData.DebugMode = value
        End Set
    End Property

#End Region

#Region " Ras Project Functionality "
    ''' <summary>
    ''' Loads the rasmap file from disk, collects the RASResultsMap layers of the matching plan
    ''' through GetResultMapXMLs, and returns a new XML string with one ResultMap element per stored
    ''' map. Any exception returns a plain error sentence instead of XML, so callers must check
    ''' which of the two they received.
    ''' </summary>
    Public Function MapResultsForPlan(rasMapFilename As String, hdfPlanFilename As String, planTitle As String, planShortID As String) As String
        Try
            Dim fDoc As XmlDocument = New XmlDocument()
            fDoc.Load(rasMapFilename)

            'Get the updated results data for the plan (considering its title and shortID)
            Dim resList As List(Of XmlNode) = GetResultMapXMLs(fDoc, hdfPlanFilename, planTitle, planShortID)

            'Build a new document listing the result maps.
            Dim fnewDoc As XmlDocument = New XmlDocument()
            Dim fresultsElement As XmlElement = fnewDoc.CreateElement("ResultMaps")
            fnewDoc.AppendChild(fresultsElement)
            For Each updatedResult As XmlNode In resList

                'Export updated results to XML
                Dim resMapParams As XmlNode = updatedResult.SelectSingleNode("MapParameters")
                ' Layers without a MapParameters child, or without a StoredFilename attribute,
                ' produce no ResultMap entry.
                If resMapParams IsNot Nothing Then
                    Dim resultsMapType As String = ""
                    Dim resultsStoredFilename As String = ""
                    resultsMapType = RasMapperLib.Utilities.XML.StringAttribute(resMapParams, "MapType", "")
                    resultsStoredFilename = RasMapperLib.Utilities.XML.StringAttribute(resMapParams, "StoredFilename", "")
                    If resultsStoredFilename <> "" Then
                        Dim resultEle As XmlElement = fnewDoc.CreateElement("ResultMap")
                        fresultsElement.AppendChild(resultEle)
                        ' The name is the stored file's name without its folder or extension, so
                        ' "Plan 1\Depth (Max).vrt" gives "Depth (Max)".
                        Dim layerName As String = Path.GetFileNameWithoutExtension(resultsStoredFilename)
                        Dim end0 As Integer = resultsStoredFilename.IndexOf("\")
                        ' "|SimulationName|" is inserted right after the first backslash. "Plan
                        ' 1\Depth (Max).vrt" has end0 = 6 and becomes "Plan
                        ' 1\|SimulationName|Depth (Max).vrt"; with no backslash end0 = -1, so the
                        ' marker goes in front of the whole name.
                        Dim wcfFilename As String = resultsStoredFilename.Substring(0, end0 + 1) + "|SimulationName|" + resultsStoredFilename.Substring(end0 + 1)

                        RasMapperLib.Utilities.XML.AddTextElement(fnewDoc, resultEle, "Name", layerName)
                        RasMapperLib.Utilities.XML.AddTextElement(fnewDoc, resultEle, "Type", resultsMapType)
                        RasMapperLib.Utilities.XML.AddTextElement(fnewDoc, resultEle, "Filename", resultsStoredFilename)
                        RasMapperLib.Utilities.XML.AddTextElement(fnewDoc, resultEle, "WCFFilename", wcfFilename)
                    End If
                End If
            Next

            Return fnewDoc.OuterXml
        Catch
            Return "Error determining the results maps for rasmap file: " + rasMapFilename
        End Try

    End Function

    ''' <summary>
    ''' Copies the rasmap file to newFilename with every file reference rewritten relative to the
    ''' new location. Returns True also when curFilename does not exist and nothing was written, and
    ''' False on any exception.
    ''' </summary>
    Public Function SaveRasmapToNewFolder(ByVal curFilename As String, ByVal newFilename As String) As Boolean
        Try
            If File.Exists(curFilename) Then
                Dim doc As New XmlDocument()
                doc.Load(curFilename)

                Dim strippedNewFilename As String = Path.ChangeExtension(curFilename, "")
                Dim strippedOldFilename As String = Path.ChangeExtension(newFilename, "")

                ' Starts at the root's children, so attributes on the root element itself are left
                ' as they are.
                ChangeRelativeFilenames(doc.DocumentElement.ChildNodes, curFilename, newFilename)
                doc.Save(newFilename)
            End If

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks the tree recursively and rewrites each Filename attribute so it points at the same
    ''' absolute file when read relative to newFilename. The stored path is first made absolute
    ''' against curFilename, then relative to newFilename. Geometries and Results elements are
    ''' skipped along with everything beneath them, because the recursion sits inside Case Else.
    ''' </summary>
    Private Shared Sub ChangeRelativeFilenames(ByVal nodes As XmlNodeList, ByVal curFilename As String, ByVal newFilename As String)
        If nodes IsNot Nothing Then
            For Each n As XmlNode In nodes
                Select Case n.Name
                    Case "Geometries", "Results"
                    Case Else
                        If n.Attributes IsNot Nothing Then
                            Dim filenameAtt = n.Attributes.ItemOf("Filename")
                            If filenameAtt IsNot Nothing Then

                                Dim typeAtt = n.Attributes.ItemOf("Type")
                                ' Layers whose Type is WMSLayer keep their Filename untouched;
                                ' elements with no Type attribute are rewritten.
                                If typeAtt Is Nothing OrElse typeAtt.Value <> "WMSLayer" Then

                                    ' get absolute filename
                                    Dim absoluteFilename = RasMapperLib.Utilities.Path.MakeAbsolute(filenameAtt.Value, curFilename)
                                    Dim relativeFilename = RasMapperLib.Utilities.Path.MakeRelative(absoluteFilename, newFilename)
                                    filenameAtt.Value = relativeFilename

                                End If

                            End If
                        End If

                        ' recursive to children
                        ChangeRelativeFilenames(n.ChildNodes, curFilename, newFilename)

                End Select
            Next n
        End If
    End Sub

#End Region

#Region " Coordinate Conversion "

    ''' <summary>
    ''' Builds both projections from their files and hands their IsValid results back through the
    ''' ByRef status arguments; the projections stay in fields for later ConvertCoordinates calls.
    ''' </summary>
    Public Sub ConvertCoordinatesSetProjections(ByVal sourceFilename As String, ByVal destinationFilename As String, ByRef sourceStatus As Integer, ByRef destinationStatus As Integer)
        _sourceSRSProjection = New GDALAssist.ESRIProjection(sourceFilename)
        sourceStatus = _sourceSRSProjection.IsValid

        _destinationSRSProjection = New GDALAssist.ESRIProjection(destinationFilename)
        destinationStatus = _destinationSRSProjection.IsValid
    End Sub

    ''' <summary>
    ''' Transforms the x, y and z arrays in place, from the source to the destination projection set
    ''' by ConvertCoordinatesSetProjections. A failure comes back as False with the exception text
    ''' in errMessage, not as an exception.
    ''' </summary>
    Public Function ConvertCoordinates(ByRef x() As Double, ByRef y() As Double, ByRef z() As Double, ByRef errMessage As String) As Boolean
        Try
            GDALAssist.Projector.TransformPoints(_sourceSRSProjection, _destinationSRSProjection, x, y, z)
            errMessage = ""
            Return True
        Catch ex As Exception
            errMessage = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region " Projection Functions "
    ''' <summary>
    ''' Get the projection file used by the RASmap file for coordinate transformations.
    ''' </summary>
    ''' <param name="rasmapfilename">the filename that projection is being for.</param>
    ''' <returns></returns>
    ''' <remarks>Current method - assumes the doc in SharedData.RasMapDoc is associated with the filename.</remarks>
    Public Function GetSRSFilename(ByRef rasmapfilename As String) As String
        ' The comparison is exact and case-sensitive, so the cached SRSFilename is used only for
        ' the currently loaded rasmap filename. It is computed from SharedData.RasMapDoc once and
        ' reused until something clears it.
        If rasmapfilename = SharedData.RasMapFilename Then
            If SharedData.SRSFilename = "" Then
                SharedData.SRSFilename = GetSRSFromRasmapDoc(SharedData.RasMapDoc, rasmapfilename)
            End If

            Return SharedData.SRSFilename
        ElseIf File.Exists(rasmapfilename) Then
            ' Assume that this file is not a "current" RasMapper file, but is readable from disk.
            Dim doc As New XmlDocument()
            ' Any other existing file is read from disk on each call, without touching the cached
            ' value.
            doc.Load(rasmapfilename)
            Return GetSRSFromRasmapDoc(doc, rasmapfilename)
        End If

        ' When the name is neither the current file nor an existing one, an empty string comes
        ' back.
        Return ""
    End Function

    ''' <summary>
    ''' Reads the Filename attribute of RASMapper/RASProjectionFilename and resolves it against the
    ''' rasmap file's path, so a stored relative path such as "Proj.prj" becomes an absolute path
    ''' beside the rasmap file. Returns "" when the element is absent.
    ''' </summary>
    Public Shared Function GetSRSFromRasmapDoc(ByVal doc As XmlDocument, ByVal baseFilename As String) As String
        Dim srsNOde As XmlNode = GetSRSXMLNOde(doc)
        If srsNOde Is Nothing Then Return ""

        Return RasMapperLib.Utilities.Path.MakeAbsolute(RasMapperLib.Utilities.XML.StringAttribute(srsNOde, "Filename", ""), baseFilename)
    End Function

    ''' <summary>
    ''' Returns Nothing for a null document, a root other than RASMapper, or a missing
    ''' RASProjectionFilename element.
    ''' </summary>
    Private Shared Function GetSRSXMLNOde(ByVal doc As XmlDocument) As XmlNode
        If doc Is Nothing Then Return Nothing
        Dim rasMapperNO As XmlNode = doc.SelectSingleNode("RASMapper")
        If rasMapperNO Is Nothing Then Return Nothing
        Return rasMapperNO.SelectSingleNode("RASProjectionFilename")
    End Function

    ''' <summary>
    ''' Stores SRSFilename as a path relative to the rasmap file and saves the file. It returns
    ''' silently when the file or the RASProjectionFilename element is missing, because it only
    ''' updates an existing element and never creates one.
    ''' </summary>
    Public Sub SetSRSFilename(ByVal rasmapfilename As String, ByVal SRSFilename As String)
        If Not File.Exists(rasmapfilename) Then Return

        Dim doc As New XmlDocument()
        doc.Load(rasmapfilename)

        Dim srsNOde As XmlElement = GetSRSXMLNOde(doc)
        If srsNOde Is Nothing Then Return

        Dim relSRSPath As String = RasMapperLib.Utilities.Path.MakeRelative(SRSFilename, rasmapfilename)
        srsNOde.SetAttribute("Filename", relSRSPath)

        doc.Save(rasmapfilename)
    End Sub

#End Region

#Region " Edit Points "

    ''' <summary>
    ''' Fills _editedPoints with the first n coordinate pairs and opens the EditPoints dialog on
    ''' them; x and y must hold at least n values. The Boolean comes from the dialog's Edit call,
    ''' and the edited points are read back afterwards through EditedPointsCount and EditedPointsXY.
    ''' </summary>
    Public Function EditPoints(ByRef n As Integer, ByRef x() As Double, ByRef y() As Double) As Boolean
        Dim mDlg As EditPoints = New EditPoints(Nothing, False)

        If _editedPoints Is Nothing Then
            _editedPoints = New PointMs
        Else
            _editedPoints.Clear()
        End If

        For i As Integer = 0 To n - 1
            _editedPoints.Add(New PointM(x(i), y(i)))
        Next

        Return mDlg.Edit(_editedPoints)
    End Function

    ''' <summary>
    ''' EditPoints must have run first, since _editedPoints starts as Nothing.
    ''' </summary>
    Public Function EditedPointsCount() As Integer
        Return _editedPoints.Count
    End Function

    ''' <summary>
    ''' The index is zero-based into the list left by the last EditPoints call.
    ''' </summary>
    Public Sub EditedPointsXY(ByRef index As Integer, ByRef x As Double, ByRef y As Double)
        Dim pt As PointM = _editedPoints(index)
        x = pt.X
        y = pt.Y
    End Sub

#End Region

#Region " Edit GIS Data "

    ''' <summary>
    ''' Shows the attribute editor modally. Only when it closes with OK does it write the edits back
    ''' into the ByRef arrays, and only then does the method return True; otherwise the arrays are
    ''' left as passed and False comes back.
    ''' </summary>
    Public Function EditGISDataTable(ByRef featureRows As Integer, ByRef featureCols As Integer, ByRef colNames() As String, ByRef baseAttributes(,) As String, ByRef selectedFeatures() As Integer, ByRef editedFID() As Integer, ByRef editedAttributes(,) As String, ByRef featurePointCount() As Integer, ByRef x() As Double, ByRef y() As Double) As Boolean
        Dim gds As New EditGISDataTable(featureCols, colNames, baseAttributes, selectedFeatures, featureRows, featurePointCount, x, y)
        gds.ShowDialog()
        If gds.DialogResult = System.Windows.Forms.DialogResult.OK Then
            gds.SaveGISTableData(editedFID, featureRows, editedAttributes, featurePointCount, x, y)
            Return True
        End If
        Return False
    End Function

#End Region

#Region " Show RTF Messages "

    ''' <summary>
    ''' Opens a non-modal messages window for one HDF file and selects that file.
    ''' </summary>
    Public Sub ShowComputeMessages(ByVal hdfFilename As String)
        Dim messages As RTFMessages = New RTFMessages
        messages.AddFile(hdfFilename)
        messages.lstFiles.SelectedIndex = 0
        messages.Text = "Compute Messages"
        messages.Show()
    End Sub

    ''' <summary>
    ''' Adds every file to one window and selects the first one in the list.
    ''' </summary>
    Public Sub ShowAllComputeMessages(ByRef hdfFilenames() As String)
        Dim messages As RTFMessages = New RTFMessages
        For Each hdfFilename As String In hdfFilenames
            messages.AddFile(hdfFilename)
        Next
        messages.lstFiles.SelectedIndex = 0
        messages.Text = "Compute Messages"
        messages.Show()
    End Sub

    ''' <summary>
    ''' Drops everything up to and including the first "{" and from the last "}" on, then appends
    ''' the rest. For "{\rtf1 abc}", start is 0 and end is 10, so Substring(1, 9) appends "\rtf1
    ''' abc".
    ''' </summary>
    Private Sub InsertRTF(ByVal sb As System.Text.StringBuilder, ByVal rtfText As String)
        Dim start As Integer = rtfText.IndexOf("{"c)
        Dim [end] As Integer = rtfText.LastIndexOf("}"c)
        sb.Append(rtfText.Substring(start + 1, [end] - start - 1))
    End Sub

#End Region

#Region " HDF5 File Access "

    ''' <summary>
    ''' Replaces _h5 with a new writer for the file; writeMode and deleteExistingFile go straight to
    ''' the H5Writer constructor, and a failed open returns False instead of throwing.
    ''' </summary>
    Public Function H5_Open(ByVal hdfFilename As String, ByVal writeMode As Boolean, ByVal deleteExistingFile As Boolean) As Boolean
        Try
            _h5 = New H5Writer(hdfFilename, writeMode, deleteExistingFile)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The disposed writer stays in _h5, so H5_Open must run again before any other H5_ call.
    ''' </summary>
    Public Sub H5_Close()
        _h5.Dispose()
    End Sub

    Public Function H5_GroupExists(ByVal groupname As String) As Boolean
        Return _h5.ExistsAsGroup(groupname)
    End Function

    Public Function H5_DatasetExists(ByVal datasetname As String) As Boolean
        Return _h5.ExistsAsDataset(datasetname)
    End Function

    Public Sub H5_CreateGroup(ByVal groupname As String)
        _h5.CreateGroup(groupname)
    End Sub

    Public Sub H5_DeleteGroup(ByVal groupname As String)
        _h5.Delete(groupname)
    End Sub

    ''' <summary>
    ''' count is always set, but groupNames is replaced only when at least one group exists, so an
    ''' empty result leaves the caller's array as passed.
    ''' </summary>
    Public Sub H5_GroupNames(ByRef absPath As String, ByRef count As Integer, ByRef groupNames() As String)
        Dim names As List(Of String) = _h5.GetGroupNames(absPath)
        count = names.Count
        If count <> 0 Then groupNames = names.ToArray
    End Sub

    Public Sub H5_DeleteDataset(ByVal datasetname As String)
        _h5.Delete(datasetname)
    End Sub

    ''' <summary>
    ''' Deletes each dataset listed directly under the group. The dataset name is appended to
    ''' groupname with no separator added, so the caller's groupname must already end with the
    ''' separator that the full paths need.
    ''' </summary>
    Public Sub H5_DeleteAllDatasetsInGroup(ByVal groupname As String)
        If _h5.ExistsAsGroup(groupname) Then
            Dim names As List(Of String) = _h5.GetDatasetNames(groupname)
            For Each name As String In names
                _h5.Delete(groupname & name)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The string, integer and double readers fill the caller's array with the dataset as stored,
    ''' NaN included for doubles.
    ''' </summary>
    Public Sub H5_ReadDatasetString1D(ByVal datasetname As String, ByRef values() As String)
        _h5.ReadDataset(Of String)(datasetname, values)
    End Sub

    Public Sub H5_ReadDatasetString2D(ByVal datasetname As String, ByRef values(,) As String)
        _h5.ReadDataset(Of String)(datasetname, values)
    End Sub

    Public Sub H5_ReadDatasetInteger1D(ByVal datasetname As String, ByRef values() As Integer)
        _h5.ReadDataset(Of Integer)(datasetname, values)
    End Sub

    Public Sub H5_ReadDatasetInteger2D(ByVal datasetname As String, ByRef values(,) As Integer)
        _h5.ReadDataset(Of Integer)(datasetname, values)
    End Sub

    ''' <summary>
    ''' NaN values become Single.MaxValue, the no-data marker for Single values across this class's
    ''' boundary: a stored {1.5, NaN} reaches the caller as {1.5, 3.4028235E+38}.
    ''' </summary>
    Public Sub H5_ReadDatasetSingle1D(ByVal datasetname As String, ByRef values() As Single)
        _h5.ReadDataset(Of Single)(datasetname, values)
        If values IsNot Nothing Then
            For i As Integer = 0 To values.Count - 1
                If Single.IsNaN(values(i)) Then values(i) = Single.MaxValue
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same NaN mapping over both dimensions, using GetUpperBound so that any array shape is
    ''' covered.
    ''' </summary>
    Public Sub H5_ReadDatasetSingle2D(ByVal datasetname As String, ByRef values(,) As Single)
        _h5.ReadDataset(Of Single)(datasetname, values)
        If values IsNot Nothing Then
            For i As Integer = 0 To values.GetUpperBound(0)
                For j As Integer = 0 To values.GetUpperBound(1)
                    If Single.IsNaN(values(i, j)) Then values(i, j) = Single.MaxValue
                Next
            Next
        End If
    End Sub

    Public Sub H5_ReadDatasetDouble1D(ByVal datasetname As String, ByRef values() As Double)
        _h5.ReadDataset(Of Double)(datasetname, values)
    End Sub

    Public Sub H5_ReadDatasetDouble2D(ByVal datasetname As String, ByRef values(,) As Double)
        _h5.ReadDataset(Of Double)(datasetname, values)
    End Sub

    ''' <summary>
    ''' The array writers store values as given; unlike the Single row writers and the Single and
    ''' Double compound column writers, no MaxValue-to-NaN mapping happens here.
    ''' </summary>
    Public Sub H5_WriteDatasetString1D(ByVal datasetname As String, ByRef values() As String)
        _h5.WriteArray(Of String)(datasetname, values)
    End Sub

    Public Sub H5_WriteDatasetString2D(ByVal datasetname As String, ByRef values(,) As String)
        _h5.WriteArray(Of String)(datasetname, values)
    End Sub

    Public Sub H5_WriteDatasetInteger1D(ByVal datasetname As String, ByRef values() As Integer)
        _h5.WriteArray(Of Integer)(datasetname, values)
    End Sub

    Public Sub H5_WriteDatasetInteger2D(ByVal datasetname As String, ByRef values(,) As Integer)
        _h5.WriteArray(Of Integer)(datasetname, values)
    End Sub

    Public Sub H5_WriteDatasetSingle1D(ByVal datasetname As String, ByRef values() As Single)
        _h5.WriteArray(Of Single)(datasetname, values)
    End Sub

    Public Sub H5_WriteDatasetSingle2D(ByVal datasetname As String, ByRef values(,) As Single)
        _h5.WriteArray(Of Single)(datasetname, values)
    End Sub

    Public Sub H5_WriteDatasetDouble1D(ByVal datasetname As String, ByRef values() As Double)
        _h5.WriteArray(Of Double)(datasetname, values)
    End Sub

    Public Sub H5_WriteDatasetDouble2D(ByVal datasetname As String, ByRef values(,) As Double)
        _h5.WriteArray(Of Double)(datasetname, values)
    End Sub

    ''' <summary>
    ''' Starts a buffered string dataset in _hbwStrng; rows go in through H5_StringAddRow, and
    ''' H5_StringComplete disposes the writer to finish the dataset.
    ''' </summary>
    Public Sub H5_StringCreate(ByVal datasetname As String, ByVal rowsOrZero As Integer, ByVal maxStringSize As Integer, ByVal rowName As String, ByVal colName As String)
        _hbwStrng = New HDFBufferedStringWriter(_h5, datasetname, rowsOrZero, maxStringSize, rowName, colName)
    End Sub

    Public Sub H5_StringAddRow(ByVal col0 As String)
        _hbwStrng.AddRow(col0)
    End Sub

    Public Sub H5_StringComplete()
        _hbwStrng.Dispose()
    End Sub

    ''' <summary>
    ''' Column names arrive pipe-delimited, so "Cell|Face" becomes {"Cell", "Face"}. The AddRow
    ''' variant used afterwards should supply that many values per row, and H5_IntegerComplete
    ''' finishes the dataset.
    ''' </summary>
    Public Sub H5_IntegerCreate(ByVal datasetname As String, ByVal rows As Integer, ByVal cols As Integer, ByVal rowName As String, ByVal colNamesPipeDelimeted As String)
        Dim colNames() As String = colNamesPipeDelimeted.Split("|"c)
        _hbwInt = New HDFBufferedWriter(Of Integer)(_h5, datasetname, rows, cols, rowName, colNames)
    End Sub

    Public Sub H5_IntegerAddRow1(ByVal col0 As Integer)
        _hbwInt.AddRow(col0)
    End Sub

    Public Sub H5_IntegerAddRow2(ByVal col0 As Integer, ByVal col1 As Integer)
        _hbwInt.AddRow(col0, col1)
    End Sub

    Public Sub H5_IntegerAddRow3(ByVal col0 As Integer, ByVal col1 As Integer, ByVal col2 As Integer)
        _hbwInt.AddRow(col0, col1, col2)
    End Sub

    Public Sub H5_IntegerAddRow4(ByVal col0 As Integer, ByVal col1 As Integer, ByVal col2 As Integer, ByVal col3 As Integer)
        _hbwInt.AddRow(col0, col1, col2, col3)
    End Sub

    Public Sub H5_IntegerComplete()
        _hbwInt.Dispose()
    End Sub

    ''' <summary>
    ''' Only exactly Single.MaxValue maps to NaN; every other value, including values close to it,
    ''' passes through unchanged.
    ''' </summary>
    Private Function MaxToNan(ByVal x As Single) As Single
        If x = Single.MaxValue Then
            Return Single.NaN
        Else
            Return x
        End If
    End Function

    ''' <summary>
    ''' Single rows pass through MaxToNan, so the caller's Single.MaxValue marker is stored as NaN,
    ''' and the Single readers above reverse the mapping.
    ''' </summary>
    Public Sub H5_SingleCreate(ByVal datasetname As String, ByVal rows As Integer, ByVal cols As Integer, ByVal rowName As String, ByVal colNamesPipeDelimeted As String)
        Dim colNames() As String = colNamesPipeDelimeted.Split("|"c)
        _hbwSng = New HDFBufferedWriter(Of Single)(_h5, datasetname, rows, cols, rowName, colNames)
    End Sub

    Public Sub H5_SingleAddRow1(ByVal col0 As Single)
        _hbwSng.AddRow(MaxToNan(col0))
    End Sub

    Public Sub H5_SingleAddRow2(ByVal col0 As Single, ByVal col1 As Single)
        _hbwSng.AddRow(MaxToNan(col0), MaxToNan(col1))
    End Sub

    Public Sub H5_SingleAddRow3(ByVal col0 As Single, ByVal col1 As Single, ByVal col2 As Single)
        _hbwSng.AddRow(MaxToNan(col0), MaxToNan(col1), MaxToNan(col2))
    End Sub

    Public Sub H5_SingleAddRow4(ByVal col0 As Single, ByVal col1 As Single, ByVal col2 As Single, ByVal col3 As Single)
        _hbwSng.AddRow(MaxToNan(col0), MaxToNan(col1), MaxToNan(col2), MaxToNan(col3))
    End Sub

    Public Sub H5_SingleAddRow5(ByVal col0 As Single, ByVal col1 As Single, ByVal col2 As Single, ByVal col3 As Single, ByVal col4 As Single)
        _hbwSng.AddRow(MaxToNan(col0), MaxToNan(col1), MaxToNan(col2), MaxToNan(col3), MaxToNan(col4))
    End Sub

    Public Sub H5_SingleAddRow6(ByVal col0 As Single, ByVal col1 As Single, ByVal col2 As Single, ByVal col3 As Single, ByVal col4 As Single, ByVal col5 As Single)
        _hbwSng.AddRow(MaxToNan(col0), MaxToNan(col1), MaxToNan(col2), MaxToNan(col3), MaxToNan(col4), MaxToNan(col5))
    End Sub

    Public Sub H5_SingleAddRow7(ByVal col0 As Single, ByVal col1 As Single, ByVal col2 As Single, ByVal col3 As Single, ByVal col4 As Single, ByVal col5 As Single, ByVal col6 As Single)
        _hbwSng.AddRow(MaxToNan(col0), MaxToNan(col1), MaxToNan(col2), MaxToNan(col3), MaxToNan(col4), MaxToNan(col5), MaxToNan(col6))
    End Sub

    Public Sub H5_SingleAddRow8(ByVal col0 As Single, ByVal col1 As Single, ByVal col2 As Single, ByVal col3 As Single, ByVal col4 As Single, ByVal col5 As Single, ByVal col6 As Single, ByVal col7 As Single)
        _hbwSng.AddRow(MaxToNan(col0), MaxToNan(col1), MaxToNan(col2), MaxToNan(col3), MaxToNan(col4), MaxToNan(col5), MaxToNan(col6), MaxToNan(col7))
    End Sub

    Public Sub H5_SingleAddRow9(ByVal col0 As Single, ByVal col1 As Single, ByVal col2 As Single, ByVal col3 As Single, ByVal col4 As Single, ByVal col5 As Single, ByVal col6 As Single, ByVal col7 As Single, ByVal col8 As Single)
        _hbwSng.AddRow(MaxToNan(col0), MaxToNan(col1), MaxToNan(col2), MaxToNan(col3), MaxToNan(col4), MaxToNan(col5), MaxToNan(col6), MaxToNan(col7), MaxToNan(col8))
    End Sub

    Public Sub H5_SingleAddRow10(ByVal col0 As Single, ByVal col1 As Single, ByVal col2 As Single, ByVal col3 As Single, ByVal col4 As Single, ByVal col5 As Single, ByVal col6 As Single, ByVal col7 As Single, ByVal col8 As Single, ByVal col9 As Single)
        _hbwSng.AddRow(MaxToNan(col0), MaxToNan(col1), MaxToNan(col2), MaxToNan(col3), MaxToNan(col4), MaxToNan(col5), MaxToNan(col6), MaxToNan(col7), MaxToNan(col8), MaxToNan(col9))
    End Sub

    Public Sub H5_SingleAddRow11(ByVal col0 As Single, ByVal col1 As Single, ByVal col2 As Single, ByVal col3 As Single, ByVal col4 As Single, ByVal col5 As Single, ByVal col6 As Single, ByVal col7 As Single, ByVal col8 As Single, ByVal col9 As Single, ByVal col10 As Single)
        _hbwSng.AddRow(MaxToNan(col0), MaxToNan(col1), MaxToNan(col2), MaxToNan(col3), MaxToNan(col4), MaxToNan(col5), MaxToNan(col6), MaxToNan(col7), MaxToNan(col8), MaxToNan(col9), MaxToNan(col10))
    End Sub

    Public Sub H5_SingleAddRow12(ByVal col0 As Single, ByVal col1 As Single, ByVal col2 As Single, ByVal col3 As Single, ByVal col4 As Single, ByVal col5 As Single, ByVal col6 As Single, ByVal col7 As Single, ByVal col8 As Single, ByVal col9 As Single, ByVal col10 As Single, ByVal col11 As Single)
        _hbwSng.AddRow(MaxToNan(col0), MaxToNan(col1), MaxToNan(col2), MaxToNan(col3), MaxToNan(col4), MaxToNan(col5), MaxToNan(col6), MaxToNan(col7), MaxToNan(col8), MaxToNan(col9), MaxToNan(col10), MaxToNan(col11))
    End Sub

    Public Sub H5_SingleComplete()
        _hbwSng.Dispose()
    End Sub

    ''' <summary>
    ''' Double rows are written without any MaxValue-to-NaN mapping.
    ''' </summary>
    Public Sub H5_DoubleCreate(ByVal datasetname As String, ByVal rows As Integer, ByVal cols As Integer, ByVal rowName As String, ByVal colNamesPipeDelimeted As String)
        Dim colNames() As String = colNamesPipeDelimeted.Split("|"c)
        _hbwDbl = New HDFBufferedWriter(Of Double)(_h5, datasetname, rows, cols, rowName, colNames)
    End Sub

    Public Sub H5_DoubleAddRow1(ByVal col0 As Double)
        _hbwDbl.AddRow(col0)
    End Sub

    Public Sub H5_DoubleAddRow2(ByVal col0 As Double, ByVal col1 As Double)
        _hbwDbl.AddRow(col0, col1)
    End Sub

    Public Sub H5_DoubleAddRow3(ByVal col0 As Double, ByVal col1 As Double, ByVal col2 As Double)
        _hbwDbl.AddRow(col0, col1, col2)
    End Sub

    Public Sub H5_DoubleAddRow4(ByVal col0 As Double, ByVal col1 As Double, ByVal col2 As Double, ByVal col3 As Double)
        _hbwDbl.AddRow(col0, col1, col2, col3)
    End Sub

    Public Sub H5_DoubleComplete()
        _hbwDbl.Dispose()
    End Sub

    ''' <summary>
    ''' Writes one compound row per filename with process name, file details, arguments and compute
    ''' time; nothing is written when filenames is Nothing or empty. processNames, arguments and
    ''' times must have at least as many entries as filenames.
    ''' </summary>
    Public Sub H5_WriteProcessesInfo(ByVal datasetname As String, ByRef processNames() As String, ByRef filenames() As String, ByRef arguments() As String, ByRef times() As Integer)
        If filenames IsNot Nothing AndAlso filenames.Count <> 0 Then
            Dim count As Integer = filenames.Count
            Dim fileDates(count - 1) As String
            Dim fileSizes(count - 1) As Integer
            Dim fileVersions(count - 1) As String
            Dim computeTimes(count - 1) As String
            For i As Integer = 0 To count - 1
                ' A file that does not exist keeps an empty date and version and a size of 0 in
                ' its row.
                If File.Exists(filenames(i)) Then
                    Dim fi As FileInfo = New FileInfo(filenames(i))
                    fileDates(i) = Format(fi.LastWriteTime, "ddMMMyyyy hh:mm:ss tt")
                    ' A file larger than Integer.MaxValue bytes makes CInt throw an
                    ' OverflowException.
                    fileSizes(i) = CInt(fi.Length)
                    fileVersions(i) = FileVersionInfo.GetVersionInfo(filenames(i)).FileVersion
                End If
                ' A time of 0 is written as a single space. Other times are milliseconds: 65000
                ' becomes a TimeSpan of 65 seconds before formatting.
                If times(i) = 0 Then
                    computeTimes(i) = " "
                Else
                    computeTimes(i) = RasMapperLib.Utility.Form.ElapsedTimeToString(TimeSpan.FromMilliseconds(times(i)))
                End If
            Next

            ' Each string field is as wide as the longest value in its column. The field order
            ' here defines the column order, and ColumnIndex looks fields up by these names.
            Dim typeDef As CompoundTypeDefinition = New CompoundTypeDefinition
            typeDef.AddStringField("Process", RasMapperLib.Utility.Math.MaxStringLength(processNames))
            typeDef.AddStringField("Filename", RasMapperLib.Utility.Math.MaxStringLength(filenames))
            typeDef.AddStringField("File Date", RasMapperLib.Utility.Math.MaxStringLength(fileDates))
            typeDef.AddField(Of Integer)("File Size")
            typeDef.AddStringField("File Version", RasMapperLib.Utility.Math.MaxStringLength(fileVersions))
            typeDef.AddStringField("Arguments", RasMapperLib.Utility.Math.MaxStringLength(arguments))
            typeDef.AddStringField("Compute Time", RasMapperLib.Utility.Math.MaxStringLength(computeTimes))
            typeDef.AddField(Of Integer)("Compute Time (ms)")

            ' The dataset is created first, then the CompoundWriter fills it column by column;
            ' leaving the Using block disposes the writer and ends the write.
            _h5.Create1DCompoundDataset(datasetname, count, typeDef)
            Using writer As CompoundWriter = New CompoundWriter(_h5, datasetname, count)
                writer.WriteColumn(typeDef.ColumnIndex("Process"), processNames)
                writer.WriteColumn(typeDef.ColumnIndex("Filename"), filenames)
                writer.WriteColumn(typeDef.ColumnIndex("File Date"), fileDates)
                writer.WriteColumn(Of Integer)(typeDef.ColumnIndex("File Size"), fileSizes)
                writer.WriteColumn(typeDef.ColumnIndex("File Version"), fileVersions)
                writer.WriteColumn(typeDef.ColumnIndex("Arguments"), arguments)
                writer.WriteColumn(typeDef.ColumnIndex("Compute Time"), computeTimes)
                writer.WriteColumn(Of Integer)(typeDef.ColumnIndex("Compute Time (ms)"), times)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Reads every column of the compound dataset into _h5CompoundDataset for the column readers
    ''' below. Returns the row count taken from the first column's length, or 0 when nothing was
    ''' read.
    ''' </summary>
    Public Function H5_CompoundReadDataset(ByVal datasetname As String) As Integer
        _h5CompoundDataset = _h5.ReadCompoundElements(datasetname)
        If _h5CompoundDataset Is Nothing Then Return 0
        Return _h5CompoundDataset.First.Value.Length
    End Function

    ''' <summary>
    ''' Searches the columns in turn by exact field name; returns the first column found, or
    ''' Nothing.
    ''' </summary>
    Private Function h5_CompoundFindColumn(ByVal columnName As String) As Object
        For Each column As KeyValuePair(Of CompoundFieldDefinition, Array) In _h5CompoundDataset
            If column.Key.Name = columnName Then Return column.Value
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' TryCast yields Nothing when the column is missing or stored as another type, and False comes
    ''' back. The copy moves 4 bytes per Integer, so 3 rows copy 12 bytes; values must already be
    ''' allocated with at least as many entries as the column has rows.
    ''' </summary>
    Public Function H5_CompoundReadIntegerColumn(ByVal columnName As String, ByRef values() As Integer) As Boolean
        Dim column() As Integer = TryCast(h5_CompoundFindColumn(columnName), Integer())
        If column Is Nothing Then Return False
        Buffer.BlockCopy(column, 0, values, 0, column.Count * 4)
        Return True
    End Function

    ''' <summary>
    ''' Same preallocation rule; NaN values become Single.MaxValue as in the dataset readers.
    ''' </summary>
    Public Function H5_CompoundReadSingleColumn(ByVal columnName As String, ByRef values() As Single) As Boolean
        Dim column() As Single = TryCast(h5_CompoundFindColumn(columnName), Single())
        If column Is Nothing Then Return False
        For i As Integer = 0 To column.Count - 1
            If Single.IsNaN(column(i)) Then
                values(i) = Single.MaxValue
            Else
                values(i) = column(i)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Doubles map NaN to Double.MaxValue here, whereas H5_ReadDatasetDouble1D keeps NaN.
    ''' </summary>
    Public Function H5_CompoundReadDoubleColumn(ByVal columnName As String, ByRef values() As Double) As Boolean
        Dim column() As Double = TryCast(h5_CompoundFindColumn(columnName), Double())
        If column Is Nothing Then Return False
        For i As Integer = 0 To column.Count - 1
            If Double.IsNaN(column(i)) Then
                values(i) = Double.MaxValue
            Else
                values(i) = column(i)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Each Boolean occupies one byte in the array, so the byte count equals the row count.
    ''' </summary>
    Public Function H5_CompoundReadBooleanColumn(ByVal columnName As String, ByRef values() As Boolean) As Boolean
        Dim column() As Boolean = TryCast(h5_CompoundFindColumn(columnName), Boolean())
        If column Is Nothing Then Return False
        Buffer.BlockCopy(column, 0, values, 0, column.Count)
        Return True
    End Function

    ''' <summary>
    ''' Strings are copied element by element into the caller's preallocated array.
    ''' </summary>
    Public Function H5_CompoundReadStringColumn(ByVal columnName As String, ByRef values() As String) As Boolean
        Dim column() As String = TryCast(h5_CompoundFindColumn(columnName), String())
        If column Is Nothing Then Return False
        For i As Integer = 0 To column.Count - 1
            values(i) = column(i)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds a new type definition from parallel name and type arrays, then creates the dataset
    ''' and opens a CompoundWriter that H5_CompoundClose must dispose. Only the exact type names
    ''' "String", "Single", "Double", "Integer" and "Boolean" add a field; any other name adds
    ''' nothing, so later writes by that column name find no field. stringColMaxLen is read only for
    ''' String columns.
    ''' </summary>
    Public Sub H5_CompoundCreate(ByVal datasetname As String, ByVal rows As Integer, ByRef colNames() As String, ByRef colTypes() As String, ByRef stringColMaxLen() As Integer)
        _h5CompTypeDef = New CompoundTypeDefinition
        For i As Integer = 0 To colNames.Count - 1
            If colTypes(i) = "String" Then
                _h5CompTypeDef.AddStringField(colNames(i), stringColMaxLen(i))
            ElseIf colTypes(i) = "Single" Then
                _h5CompTypeDef.AddField(Of Single)(colNames(i))
            ElseIf colTypes(i) = "Double" Then
                _h5CompTypeDef.AddField(Of Double)(colNames(i))
            ElseIf colTypes(i) = "Integer" Then
                _h5CompTypeDef.AddField(Of Integer)(colNames(i))
            ElseIf colTypes(i) = "Boolean" Then
                _h5CompTypeDef.AddField(Of Boolean)(colNames(i))
            End If
        Next
        _h5.Create1DCompoundDataset(datasetname, rows, _h5CompTypeDef)
        _h5CompoundWriter = New CompoundWriter(_h5, datasetname, rows)
    End Sub

    ''' <summary>
    ''' A column name that is not in the definition gives index -1, and the string write is skipped.
    ''' </summary>
    Public Sub H5_CompoundWriteStringColumn(ByVal colName As String, ByRef values() As String)
        Dim colIndex As Integer = _h5CompTypeDef.ColumnIndex(colName)
        If colIndex > -1 Then _h5CompoundWriter.WriteColumn(colIndex, values)
    End Sub

    ''' <summary>
    ''' Single.MaxValue entries are turned into NaN inside the caller's own array before the write,
    ''' so the caller sees NaN there afterwards.
    ''' </summary>
    Public Sub H5_CompoundWriteSingleColumn(ByVal colName As String, ByRef values() As Single)
        Dim colIndex As Integer = _h5CompTypeDef.ColumnIndex(colName)
        For i As Integer = 0 To values.Count - 1
            If values(i) = Single.MaxValue Then values(i) = Single.NaN
        Next
        _h5CompoundWriter.WriteColumn(Of Single)(colIndex, values)
    End Sub

    ''' <summary>
    ''' Same in-place MaxValue-to-NaN change, for doubles.
    ''' </summary>
    Public Sub H5_CompoundWriteDoubleColumn(ByVal colName As String, ByRef values() As Double)
        Dim colIndex As Integer = _h5CompTypeDef.ColumnIndex(colName)
        For i As Integer = 0 To values.Count - 1
            If values(i) = Double.MaxValue Then values(i) = Double.NaN
        Next
        _h5CompoundWriter.WriteColumn(Of Double)(colIndex, values)
    End Sub

    Public Sub H5_CompoundWriteBooleanColumn(ByVal colName As String, ByRef values() As Boolean)
        Dim colIndex As Integer = _h5CompTypeDef.ColumnIndex(colName)
        _h5CompoundWriter.WriteColumn(Of Boolean)(colIndex, values)
    End Sub

    Public Sub H5_CompoundWriteIntegerColumn(ByVal colName As String, ByRef values() As Integer)
        Dim colIndex As Integer = _h5CompTypeDef.ColumnIndex(colName)
        _h5CompoundWriter.WriteColumn(Of Integer)(colIndex, values)
    End Sub

    ''' <summary>
    ''' Disposing the writer completes the dataset created by H5_CompoundCreate.
    ''' </summary>
    Public Sub H5_CompoundClose()
        _h5CompoundWriter.Dispose()
    End Sub

    ''' <summary>
    ''' HDF5Storage sets up the point writer for a dataset with one point per feature; each
    ''' H5_AddPoint then adds one row, and H5_CompletePoint finishes the dataset.
    ''' </summary>
    Public Sub H5_BeginPoint(ByVal datasetname As String, ByVal featureCount As Integer)
        HDF5Storage.BeginPointBhw(_h5, datasetname, featureCount, False, False, _bhwPoint)
    End Sub

    ''' <summary>
    ''' Multipoint layout: _bhwInfo gets one row per feature and _bhwPoint gets one row per
    ''' coordinate pair.
    ''' </summary>
    Public Sub H5_BeginPoints(ByVal datasetname As String, ByVal featureCount As Integer)
        HDF5Storage.BeginPointsBhw(_h5, datasetname, featureCount, False, False, _bhwInfo, _bhwPoint)
    End Sub

    ''' <summary>
    ''' Polyline or polygon layout with info, part and point writers, finished by H5_CompletePoly.
    ''' </summary>
    Public Sub H5_BeginPoly(ByVal datasetname As String, ByVal featureCount As Integer, ByVal isPolygon As Boolean)
        HDF5Storage.BeginPolyBhw(_h5, datasetname, featureCount, False, False, isPolygon, _bhwInfo, _bhwPart, _bhwPoint)
    End Sub

    ''' <summary>
    ''' Call this before adding the feature's points, because RowsWritten here gives the feature's
    ''' first point row and first part row. Example: after a first feature of 4 points, a second
    ''' feature with 3 points writes info (4, 3, 1, 1) and part (0, 3). Each feature has exactly one
    ''' part, starting at its first point.
    ''' </summary>
    Public Sub H5_AddPolyFeature(ByVal pointCount As Integer)
        _bhwInfo.AddRow(_bhwPoint.RowsWritten, pointCount, _bhwPart.RowsWritten, 1)
        _bhwPart.AddRow(0, pointCount)
    End Sub

    ''' <summary>
    ''' The info row holds the feature's first point row and its point count, so this must be called
    ''' before that feature's H5_AddPoint calls.
    ''' </summary>
    Public Sub H5_AddPointsFeature(ByVal pointCount As Integer)
        _bhwInfo.AddRow(_bhwPoint.RowsWritten, pointCount)
    End Sub

    Public Sub H5_AddPoint(ByVal x As Double, ByVal y As Double)
        _bhwPoint.AddRow(x, y)
    End Sub

    ''' <summary>
    ''' The Complete call must match the Begin call used, since each one disposes only the writers
    ''' that its Begin set up.
    ''' </summary>
    Public Sub H5_CompletePoint()
        _bhwPoint.Dispose()
    End Sub

    Public Sub H5_CompletePoints()
        _bhwInfo.Dispose()
        _bhwPoint.Dispose()
    End Sub

    Public Sub H5_CompletePoly()
        _bhwInfo.Dispose()
        _bhwPart.Dispose()
        _bhwPoint.Dispose()
    End Sub

    ''' <summary>
    ''' Profiles share _bhwInfo with the point layouts and write their coordinate pairs to
    ''' _hbwValues as Single values; H5_AddProfile records the start row and count before the points
    ''' follow.
    ''' </summary>
    Public Sub H5_BeginProfile(ByVal datasetname As String, ByVal featureCount As Integer)
        HDF5Storage.BeginProfile(_h5, datasetname, featureCount, _bhwInfo, _hbwValues)
    End Sub

    ''' <summary>
    ''' RowsWritten is read before the profile's points are added, so it is that profile's start
    ''' row.
    ''' </summary>
    Public Sub H5_AddProfile(ByVal profileCount As Integer)
        _bhwInfo.AddRow(_hbwValues.RowsWritten, profileCount)
    End Sub

    Public Sub H5_AddProfilePoint(ByVal x As Single, ByVal y As Single)
        _hbwValues.AddRow(x, y)
    End Sub

    Public Sub H5_CompleteProfile()
        _bhwInfo.Dispose()
        _hbwValues.Dispose()
    End Sub

    ''' <summary>
    ''' Block features store rows of left, right and elevation in _hbwValues, indexed by the info
    ''' rows that H5_AddBlockFeature writes.
    ''' </summary>
    Public Sub H5_BeginBlocks(ByVal datasetname As String, ByVal featureCount As Integer)
        HDF5Storage.BeginBlock(_h5, datasetname, featureCount, _bhwInfo, _hbwValues)
    End Sub

    Public Sub H5_AddBlockFeature(ByVal blockCount As Integer)
        _bhwInfo.AddRow(_hbwValues.RowsWritten, blockCount)
    End Sub

    Public Sub H5_AddBlock(ByVal left As Single, ByVal right As Single, ByVal elevation As Single)
        _hbwValues.AddRow(left, right, elevation)
    End Sub

    Public Sub H5_CompleteBlocks()
        _bhwInfo.Dispose()
        _hbwValues.Dispose()
    End Sub

    ''' <summary>
    ''' attrCount is 0 when there are no names or the read throws; attrNames is replaced only when
    ''' names were found.
    ''' </summary>
    Public Sub H5_ReadAttributeNames(ByVal datasetname As String, ByRef attrCount As Integer, ByRef attrNames() As String)
        Try
            Dim names As List(Of String) = _h5.GetAttributeNames(datasetname)
            If names Is Nothing Then
                attrCount = 0
            Else
                attrCount = names.Count
                attrNames = names.ToArray
            End If
        Catch ex As Exception
            attrCount = 0
        End Try
    End Sub

    ''' <summary>
    ''' A missing or unreadable attribute returns "" instead of raising an error.
    ''' </summary>
    Public Sub H5_ReadAttributeString(ByVal datasetname As String, ByVal attributename As String, ByRef value As String)
        If Not _h5.TryReadAttributeScalar(Of String)(datasetname, attributename, value) Then value = ""
    End Sub

    ''' <summary>
    ''' The attribute writers pass values as given, with no Single.MaxValue-to-NaN mapping.
    ''' </summary>
    Public Sub H5_WriteAttributeString(ByVal datasetname As String, ByVal attributename As String, ByVal value As String)
        _h5.WriteAttribute(Of String)(datasetname, attributename, value)
    End Sub

    Public Sub H5_WriteAttributeString1D(ByVal datasetname As String, ByVal attributename As String, ByRef value() As String)
        _h5.WriteAttribute(Of String)(datasetname, attributename, value)
    End Sub

    Public Sub H5_WriteAttributeInteger(ByVal datasetname As String, ByVal attributename As String, ByVal value As Integer)
        _h5.WriteAttribute(Of Integer)(datasetname, attributename, value)
    End Sub

    Public Sub H5_WriteAttributeInteger1D(ByVal datasetname As String, ByVal attributename As String, ByRef value() As Integer)
        _h5.WriteAttribute(Of Integer)(datasetname, attributename, value)
    End Sub

    Public Sub H5_WriteAttributeSingle(ByVal datasetname As String, ByVal attributename As String, ByVal value As Single)
        _h5.WriteAttribute(Of Single)(datasetname, attributename, value)
    End Sub

    Public Sub H5_WriteAttributeSingle1D(ByVal datasetname As String, ByVal attributename As String, ByRef value() As Single)
        _h5.WriteAttribute(Of Single)(datasetname, attributename, value)
    End Sub

    Public Sub H5_WriteAttributeSingle2D(ByVal datasetname As String, ByVal attributename As String, ByRef value(,) As Single)
        _h5.WriteAttribute(Of Single)(datasetname, attributename, value)
    End Sub

    Public Sub H5_WriteAttributeDouble1D(ByVal datasetname As String, ByVal attributename As String, ByRef value() As Double)
        _h5.WriteAttribute(Of Double)(datasetname, attributename, value)
    End Sub

    Public Sub H5_WriteAttributeDouble2D(ByVal datasetname As String, ByVal attributename As String, ByRef value(,) As Double)
        _h5.WriteAttribute(Of Double)(datasetname, attributename, value)
    End Sub

    ''' <summary>
    ''' Delegates to H5Writer.Squeeze with the source and destination names.
    ''' </summary>
    Public Sub H5_Copy(ByVal sourceFilename As String, ByVal destinationFilename As String)
        H5Writer.Squeeze(sourceFilename, destinationFilename)
    End Sub

    ''' <summary>
    ''' Copies the Geometry group and the root attributes into the destination, which is opened for
    ''' writing without being deleted. When the two files sit in different folders (compared without
    ''' case), the geometry's associated filenames are updated for the new folder. Any exception
    ''' returns False.
    ''' </summary>
    Public Function H5_CopyGeometryGroup(ByVal sourceFilename As String, ByVal destinationFilename As String) As Boolean
        Try
            Using reader As H5Reader = New H5Reader(sourceFilename)
                Using writer As H5Writer = New H5Writer(destinationFilename, True, False)
                    reader.CopyTo(writer, "Geometry", "Geometry")
                    reader.CopyAttributesTo(writer, "/", "/")
                End Using
            End Using
            If Path.GetDirectoryName(sourceFilename).ToLower <> Path.GetDirectoryName(destinationFilename).ToLower Then
                RASGeometry.UpdateAssociatedFilenames(sourceFilename, destinationFilename)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the source has no Geometry group. Otherwise it makes sure the group
    ''' exists in the destination, copies whichever of the six terrain and land-cover attributes the
    ''' source has, and then migrates the mesh region data. Returning from inside the Using blocks
    ''' still disposes both files.
    ''' </summary>
    Public Function H5_MigrateGeometryAssociations(ByVal sourceFilename As String, ByVal destinationFilename As String) As Boolean
        Try
            Using reader As H5Reader = New H5Reader(sourceFilename)
                If Not reader.ExistsAsGroup("Geometry") Then Return False
                Using writer As H5Writer = New H5Writer(destinationFilename, True, False)
                    If Not writer.ExistsAsGroup("Geometry") Then writer.CreateGroup("Geometry")

                    ' Attributes absent from the source are skipped rather than written empty, so
                    ' an existing value in the destination is kept.
                    Dim copyAttribute As Action(Of String) = Sub(attrName As String)
                                                                 If reader.ExistsAsAttribute("Geometry", attrName) Then
                                                                     Dim value As String = ""
                                                                     reader.ReadAttributeScalar(Of String)("Geometry", attrName, value)
                                                                     writer.WriteAttribute(Of String)("Geometry", attrName, value)
                                                                 End If
                                                             End Sub
                    copyAttribute("Terrain Filename")
                    copyAttribute("Terrain File Date")
                    copyAttribute("Terrain Layername")
                    copyAttribute("Land Cover Filename")
                    copyAttribute("Land Cover File Date")
                    copyAttribute("Land Cover Layername")

                    MeshRegionLayer.Migrate(reader, writer)
                    Return True
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region " Hashing "

    ''' <summary>
    ''' MD5_Begin and MD5_Close both clear the shared _hash. The expected order is Begin, any number
    ''' of Add calls, then HashString or HashBytes, then Close.
    ''' </summary>
    Public Sub MD5_Begin()
        _hash.Clear()
    End Sub

    Public Sub MD5_Close()
        _hash.Clear()
    End Sub

    ''' <summary>
    ''' Each Add call appends another typed array to the running hash, so the result depends on the
    ''' order of the calls.
    ''' </summary>
    Public Sub MD5_AddInt(ByVal buf() As Integer)
        _hash.Add(Of Integer)(buf)
    End Sub

    Public Sub MD5_AddLong(ByVal buf() As Long)
        _hash.Add(Of Long)(buf)
    End Sub

    Public Sub MD5_AddSingle(ByVal buf() As Single)
        _hash.Add(Of Single)(buf)
    End Sub

    Public Sub MD5_AddDouble(ByVal buf() As Double)
        _hash.Add(Of Double)(buf)
    End Sub

    ''' <summary>
    ''' Returns the hash of everything added since the last clear.
    ''' </summary>
    Public Function MD5_HashString() As String
        Return _hash.HashString()
    End Function

    Public Function MD5_HashBytes() As Byte()
        Return _hash.HashBytes()
    End Function

#End Region

#Region " Write Particle Tracking data to Permanent Particle map "

    ''' <summary>
    ''' Caches one results file plus the structure, gate group and culvert group last asked for, so
    ''' repeated ResultsStructureOutput calls for other profiles reuse the loaded time series.
    ''' </summary>
    Private Class ResultsTimeSeries
        ''' <summary>
        ''' These private fields remember the file, its last-write time and the last names
        ''' requested; EnsureCurrentTimeSeries compares each new argument against them.
        ''' </summary>
        Dim _hdfFilename As String = ""
        Dim _hdfFileDate As Date = Nothing
        Dim _river As String
        Dim _reach As String
        Dim _rs As String
        Dim _connection As String
        Dim _gatename As String
        Dim _culvertname As String

        Public Result As RASResults = Nothing
        Public Structures As StructureLayer = Nothing
        Public GateGroups As GateGroupLayer = Nothing
        Public CulvertGroups As CulvertGroupLayer = Nothing
        Public StructIdent As StructureIdentifier
        Public GateIdent As StructureGroupIdentifier
        Public CulvertIdent As StructureGroupIdentifier
        ''' <summary>
        ''' Indexes of the found structure, gate group and culvert group; -1 means not found.
        ''' </summary>
        Public SID As Integer
        Public GID As Integer
        Public CID As Integer
        Public StructureTS As List(Of TimeSeriesVariable) = Nothing
        Public BreachTS As List(Of TimeSeriesVariable) = Nothing
        Public WeirTS As List(Of TimeSeriesVariable) = Nothing
        Public GateGroupTS As List(Of TimeSeriesVariable) = Nothing
        Public CulvertGroupTS As List(Of TimeSeriesVariable) = Nothing

        ''' <summary>
        ''' Refreshes at three levels. A new file, or a newer last-write time, reloads the results
        ''' and clears everything. A new river, reach, station or connection finds the structure
        ''' again and rereads its structure, breach and weir series. Gate and culvert names are
        ''' refreshed independently. Calling twice with the same arguments reads nothing, and
        ''' changing only gatename rereads only the gate series.
        ''' </summary>
        Public Sub EnsureCurrentTimeSeries(ByVal hdfFilename As String, ByVal river As String, ByVal reach As String, ByVal rs As String, ByVal connection As String, ByVal gatename As String, ByVal culvertname As String)
            ' A missing file clears the series but keeps Result from the last file.
            If Not System.IO.File.Exists(hdfFilename) Then
                StructureTS = Nothing
                BreachTS = Nothing
                WeirTS = Nothing
                GateGroupTS = Nothing
                CulvertGroupTS = Nothing
                Return
            End If

            ' ensure file defaults
            If _hdfFilename <> hdfFilename OrElse _hdfFileDate <> System.IO.File.GetLastWriteTime(hdfFilename) Then
                _hdfFilename = hdfFilename
                _hdfFileDate = System.IO.File.GetLastWriteTime(hdfFilename)
                Result = New RASResults(hdfFilename)
                Structures = Result.Geometry.Structures
                GateGroups = Result.Geometry.GateGroups
                CulvertGroups = Result.Geometry.CulvertGroups

                _river = ""
                _reach = ""
                _rs = ""
                _connection = ""
                _gatename = ""
                _culvertname = ""
                StructureTS = Nothing
                BreachTS = Nothing
                WeirTS = Nothing
                GateGroupTS = Nothing
                CulvertGroupTS = Nothing
                SID = -1
                GID = -1
                CID = -1
            End If

            ' ensure structure
            If _river <> river OrElse _reach <> reach OrElse _rs <> rs OrElse _connection <> connection Then
                _river = river
                _reach = reach
                _rs = rs
                _connection = connection
                ' Clearing the gate and culvert names makes their sections below run again for the
                ' new structure whenever a non-empty name is requested.
                _gatename = ""
                _culvertname = ""
                StructureTS = Nothing
                BreachTS = Nothing
                WeirTS = Nothing
                GateGroupTS = Nothing
                CulvertGroupTS = Nothing

                StructIdent = New StructureIdentifier(river, reach, rs, connection)
                ' FindStructure returns -1 when no structure matches, leaving all three structure
                ' series Nothing.
                SID = Structures.FindStructure(StructIdent)
                If SID <> -1 Then
                    StructureTS = Structures.ReadResultVariables_DSSHydrograph(SID)
                    BreachTS = Structures.ReadBreachingVariables_DSSHydrograph(SID)
                    WeirTS = Structures.ReadWeirVariables_DSSHydrograph(SID)
                End If
            End If

            ' ensure gates
            If _gatename <> gatename Then
                _gatename = gatename
                ' The group identifier is built from StructIdent, so the structure section above
                ' must run first in this method.
                GateIdent = New StructureGroupIdentifier(StructIdent, gatename)
                GID = GateGroups.FindMatchingGroup(GateIdent)
                If GID <> -1 Then
                    GateGroupTS = GateGroups.ReadResultVariables_DSSHydrograph(GID)
                Else
                    GateGroupTS = Nothing
                End If
            End If

            ' ensure culverts
            If _culvertname <> culvertname Then
                _culvertname = culvertname

                CulvertIdent = New StructureGroupIdentifier(StructIdent, culvertname)
                CID = CulvertGroups.FindMatchingGroup(CulvertIdent)
                If CID <> -1 Then
                    CulvertGroupTS = CulvertGroups.ReadResultVariables_DSSHydrograph(CID)
                Else
                    CulvertGroupTS = Nothing
                End If
            End If
        End Sub
    End Class

#Region " HDF Declarations "

    ' objects 

    Private _h5 As H5Writer = Nothing
    ''' <summary>
    ''' One hash object is shared by all MD5_ calls, so two interleaved hash sequences would mix
    ''' their data.
    ''' </summary>
    Private _hash As New RasMapperLib.Utility.Hash
    ''' <summary>
    ''' Each buffered writer field is set by its Create or Begin call and disposed by its Complete
    ''' call; the field stays assigned after disposal.
    ''' </summary>
    Private _hbwStrng As HDFBufferedStringWriter = Nothing
    Private _hbwInt As HDFBufferedWriter(Of Integer) = Nothing
    Private _hbwSng As HDFBufferedWriter(Of Single) = Nothing
    Private _hbwDbl As HDFBufferedWriter(Of Double) = Nothing
    ''' <summary>
    ''' _bhwInfo and _hbwValues are shared by the point, poly, profile and block sequences, so only
    ''' one such sequence can be in progress at a time.
    ''' </summary>
    Private _bhwInfo As HDFBufferedWriter(Of Integer) = Nothing
    Private _bhwPart As HDFBufferedWriter(Of Integer) = Nothing
    Private _bhwPoint As HDFBufferedWriter(Of Double) = Nothing
    Private _hbwValues As HDFBufferedWriter(Of Single) = Nothing

    ''' <summary>
    ''' Columns read by H5_CompoundReadDataset, kept for the column readers until the next read.
    ''' </summary>
    Private _h5CompoundDataset As Dictionary(Of CompoundFieldDefinition, Array)
    ''' <summary>
    ''' Writer and type definition from the last H5_CompoundCreate, used by the compound column
    ''' writers.
    ''' </summary>
    Private _h5CompoundWriter As CompoundWriter
    Private _h5CompTypeDef As New CompoundTypeDefinition

#End Region

#End Region

#Region " Special Results Object Functions "
    ''' <summary>
    ''' Created on the first ResultsStructureOutput call and then reused, so unchanged requests skip
    ''' reloading.
    ''' </summary>
    Private _RTS As ResultsTimeSeries = Nothing
#End Region

#Region " Generate Points for 2D Flow Area "

    ''' <summary>
    ''' Sets the global unit system, builds the perimeter polygon, the breaklines and the cell
    ''' points, then computes the mesh, inside a progress window when both location coordinates are
    ''' non-negative. Example: 12500 cells give CInt(12.5) = 12, because CInt rounds halves to even,
    ''' so the window reads "12k cells".
    ''' </summary>
    Private Function CreateMesh(ByVal SIUnits As Boolean, ByVal location As System.Drawing.Point, ByVal name As String, _
                                   ByVal perimeterCount As Integer, ByVal perimeterX() As Double, ByVal perimeterY() As Double, _
                                   ByVal breaklinesStartIndex() As Integer, ByRef breaklinesX() As Double, ByRef breaklinesY() As Double, _
                                   ByVal cellCount As Integer, ByVal cellX() As Double, ByVal cellY() As Double) As MeshFV2D

        If SIUnits Then
            SharedData.SetUnitsSystem(SharedData.EnumUnits.SIUnits)
        Else
            SharedData.SetUnitsSystem(SharedData.EnumUnits.USCustomary)
        End If

        'Perimeter
        Dim perim As PointMs = New PointMs()
        perim.AddRange(perimeterCount, perimeterX, perimeterY)
        Dim fper As Polygon = New Polygon(perim)

        'Breaklines
        Dim fbl As Polyline = Nothing
        ' Breaklines are built only when more than one breakline coordinate was passed;
        ' breaklinesStartIndex splits the flat arrays into separate lines.
        If breaklinesX.Count > 1 Then
            Dim breaks As PointMs = New PointMs()
            breaks.AddRange(breaklinesX.Length, breaklinesX, breaklinesY)
            fbl = New Polyline(breaks, breaklinesStartIndex)
        End If

        'Cells
        Dim ptValues As VirtualPointMs = New VirtualPointMs(cellCount, cellX, cellY)


        Dim fm As MeshFV2D = Nothing

        ' Here both coordinates must be non-negative for a window, whereas Get2DFlowArea turns its
        ' own window off only when both are negative. A location of (-1, 5) therefore reads or
        ' writes with a window but computes without one.
        If location.X >= 0 AndAlso location.Y >= 0 Then
            Dim msg As String = "Computing '" & name & "' (" & CInt(cellCount / 1000).ToString & "k cells)"
            SimpleComputeWindow.Compute(Sub(reporter) fm = New MeshFV2D(fper, ptValues, fbl, reporter), msg, location, False)
        Else
            fm = New MeshFV2D(fper, ptValues, fbl, Nothing)
        End If

        Return fm
    End Function

    ''' <summary>
    ''' Returns True only when the geometry's HDF file exists, holds the named mesh with the
    ''' matching date, and GetCellMinimum succeeds. cellMinimum is filled by that call, and any
    ''' exception returns False.
    ''' </summary>
    Public Function Get2DFlowAreaCellMinimum(ByVal geomFilename As String, ByVal geomTitle As String, ByVal meshname As String, ByVal meshDate As String, ByRef cellMinimum() As Single) As Boolean
        Get2DFlowAreaCellMinimum = False
        Try
            If geomFilename <> "" Then
                Dim fHDFFilename As String = geomFilename + ".hdf"
                If File.Exists(fHDFFilename) Then
                    Using fh5 As H5Assist.H5Reader = New H5Assist.H5Reader(fHDFFilename)
                        If MeshFV2D.ExistsAndIsCurrent(fh5, meshname, meshDate) Then
                            Dim mgn As String = MeshFV2D.MakeMeshGroupName(meshname)
                            Get2DFlowAreaCellMinimum = MeshFV2D.GetCellMinimum(fh5, mgn, cellMinimum)
                        End If
                    End Using
                End If
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the mesh for a 2D flow area as flat ByRef arrays. It either hands the whole job to a
    ''' 64-bit process, or reads the stored mesh when that mesh is current for meshname and
    ''' meshDate, or computes a new mesh and stores it when complete. The completion state is then
    ''' mapped to a status code. For states that allow it, cells, face points, faces and face
    ''' internal points are flattened into start-index and count arrays.
    ''' </summary>
    Public Sub Get2DFlowArea(ByVal progressX As Integer, ByVal progressY As Integer, ByVal geomFilename As String, ByVal geomTitle As String, _
                                                 ByVal meshname As String, ByVal meshDate As String, _
                                                 ByRef SIUnits As Boolean, _
                                                 ByRef perimeterCount As Integer, ByRef perimeterX() As Double, ByRef perimeterY() As Double, _
                                                 ByRef breaklinesStartIndex() As Integer, ByRef breaklinesX() As Double, ByRef breaklinesY() As Double, _
                                                 ByRef cellCount As Integer, ByRef cellX() As Double, ByRef cellY() As Double, _
                                                 ByRef cellFacesCount() As Integer, ByRef cellFacesStartIndex() As Integer, ByRef cellFaces() As Integer, _
                                                 ByRef facePointCount As Integer, ByRef facePointX() As Double, ByRef facePointY() As Double, ByRef facePointIsPerimeter() As Boolean, _
                                                 ByRef faceCount As Integer, ByRef faceFPA() As Integer, ByRef faceFPB() As Integer, _
                                                 ByRef faceCellA() As Integer, ByRef faceCellB() As Integer, ByRef faceIsPerimeter() As Boolean, _
                                                 ByRef faceInternalStartIndex() As Integer, ByRef faceInternalCount() As Integer, _
                                                 ByRef faceInternalX() As Double, ByRef faceInternalY() As Double, _
                                                 ByRef cellMaximumIndex As Integer, ByRef cellMaximumSize As Single, ByRef cellMinimumSize As Single, ByRef cellAverageSize As Single, _
                                                 ByRef status As Integer, ByRef BadPointCount As Integer, ByRef BadPoint() As Integer, ByRef statusMessage As String)

        Try

            Dim fMeshname As String = meshname
            Dim fMeshDate As String = meshDate
            Dim fGeomFilename As String
            Dim fHDFFilename As String
            Dim useProgressBar As Boolean
            Dim location As New System.Drawing.Point(progressX, progressY)
            Dim saveMesh As Boolean
            Dim m As MeshFV2D


            ' Cached meshes are cleared first, so a mesh from an earlier call is not reused.
            SharedData.ClearAllMeshCaches()
            ' Delegation needs Allow64BitHijack, a 32-bit host and more than 5500 cell points:
            ' 5500 stays local, while 5501 is sent through the pipe.
            If SharedData.Allow64BitHijack AndAlso Not Environment.Is64BitProcess AndAlso cellCount > 5500 Then
                Dim inputs As New PipeClient.MeshInputs
                inputs.ProgXLocation = progressX
                inputs.ProgYLocation = progressY
                inputs.GeomFilename = geomFilename
                inputs.GeomTitle = geomTitle
                inputs.MeshName = fMeshname
                inputs.MeshDate = fMeshDate
                inputs.IsSIUnits = SIUnits
                inputs.PerimeterX = perimeterX
                inputs.PerimeterY = perimeterY
                inputs.BreaklinesStartIndex = breaklinesStartIndex
                inputs.BreaklineX = breaklinesX
                inputs.BreaklineY = breaklinesY
                inputs.CellCount = cellCount
                inputs.CellX = cellX
                inputs.CellY = cellY
                Dim results = PipeClient.GenerateMesh.Launch(Guid.NewGuid.ToString, inputs)
                cellFacesCount = results.CellFacesCount
                cellFacesStartIndex = results.CellFacesStartIndex
                cellFaces = results.CellFaces
                faceFPA = results.FaceFPA
                faceFPB = results.FaceFPB
                ' The counts are taken from the lengths of the returned arrays.
                faceCount = faceFPA.Count()
                facePointX = results.FacePointX
                facePointY = results.FacePointY
                facePointCount = facePointX.Length
                facePointIsPerimeter = results.FacePointIsPerim
                faceCellA = results.FaceCellA
                faceCellB = results.FaceCellB
                faceIsPerimeter = results.FaceIsPerimeter
                faceInternalStartIndex = results.FaceInternalStartIndex
                faceInternalCount = results.FaceInternalCount
                faceInternalX = results.FaceInternalX
                faceInternalY = results.FaceInternalY
                cellMaximumIndex = results.CellMaxIndex
                cellMaximumSize = results.CellMaxSize
                cellMinimumSize = results.CellMinSize
                cellAverageSize = results.CellAvgSize
                status = results.Status
                BadPointCount = results.BadPtCount
                BadPoint = results.BadPoints
                statusMessage = results.StatusMsg
                ' The remote results are returned as they are; nothing is read from or written to
                ' the HDF file in this host.
                Return
            End If


            'A negative progress location turns the progress window off.
            useProgressBar = True
            If progressX < 0 AndAlso progressY < 0 Then useProgressBar = False

            ' Load an existing current mesh from the geometry HDF file, or create and save a new one.
            facePointCount = 0
            ' Counts and sizes start at zero, and the maximum index at -1, so every exit below
            ' reports consistent values.
            faceCount = 0
            BadPointCount = 0
            cellMaximumIndex = -1
            cellMaximumSize = 0
            cellMinimumSize = 0
            cellAverageSize = 0
            m = Nothing
            fGeomFilename = geomFilename
            fHDFFilename = fGeomFilename + ".hdf"

            ' An empty geometry name skips both reading and saving; the mesh is then only computed
            ' and returned.
            If Not String.IsNullOrEmpty(fGeomFilename) Then
                'File can still be absent from folder - MeshFV2D failure or simultaneous deletion.

                If File.Exists(fHDFFilename) Then
                    Using fh5 = New H5Assist.H5Reader(fHDFFilename)
                        ' The stored mesh is reused only when it exists under this name with the
                        ' same date; otherwise it is computed again.
                        If MeshFV2D.ExistsAndIsCurrent(fh5, fMeshname, fMeshDate) Then
                            If useProgressBar Then
                                SimpleComputeWindow.Compute(Sub(reporter)
                                                                reporter.ReportMessage("Reading '" & fMeshname & "'", Global.Utility.Progress.MessageType.Status)
                                                                m = New MeshFV2D(fh5, fMeshname, reporter)
                                                            End Sub, "Reading Mesh", location, False)
                            Else
                                m = New MeshFV2D(fh5, fMeshname, Nothing)
                            End If
                        End If
                    End Using
                End If

            End If

            If m Is Nothing Then
                m = CreateMesh(SIUnits, location, fMeshname, perimeterCount, perimeterX, perimeterY, breaklinesStartIndex, breaklinesX, breaklinesY, cellCount, cellX, cellY)
                If Not String.IsNullOrEmpty(fGeomFilename) Then
                    ' Only a complete mesh is saved. Any other result deletes the stored mesh
                    ' group, so a later call does not find an older mesh under that name.
                    If m IsNot Nothing AndAlso m.MeshCompletionState = MeshStatus.Complete Then
                        If useProgressBar Then
                            SimpleComputeWindow.Compute(Sub(reporter)
                                                            reporter.ReportMessage("Writing '" & fMeshname & "' (" & CInt(m.CellCount / 1000).ToString & "k cells)", Global.Utility.Progress.MessageType.Status)
                                                            ' The file is opened for writing without being
                                                            ' deleted, so the rest of the geometry data stays in
                                                            ' place.
                                                            Using writer = New H5Assist.H5Writer(fHDFFilename, True, False)
                                                                m.SaveMesh(writer, fMeshname, fMeshDate, reporter)
                                                            End Using
                                                        End Sub, "Writing Mesh", location, False)
                        Else
                            Using fh5 = New H5Assist.H5Writer(fHDFFilename, True, False)
                                m.SaveMesh(fh5, fMeshname, fMeshDate, Nothing)
                            End Using
                        End If
                    Else
                        Using fh5 = New H5Assist.H5Writer(fHDFFilename, True, False)
                            Dim mgn = MeshFV2D.MakeMeshGroupName(fMeshname)
                            If fh5.ExistsAsGroup(mgn) Then fh5.Delete(mgn)
                        End Using
                    End If
                End If
            End If

            If m Is Nothing Then
                facePointCount = 0
                faceCount = 0
                status = -1
                statusMessage = "Unknown Mesh Error - Mesh was not created."
                Exit Sub
            End If

            cellMaximumIndex = m.CellMaximumIndex
            cellMaximumSize = m.CellMaximumSize
            cellMinimumSize = m.CellMinimumSize
            cellAverageSize = m.CellAverageSize
            ' A fatal perimeter error puts a prefix on the mesh's own status message.
            If m.FatalPerimeterError Then
                statusMessage = "FATAL ERROR: " & m.StatusMessage
            Else
                statusMessage = m.StatusMessage
            End If

            ' saveMesh here only decides whether the arrays are returned. Codes: Complete 0,
            ' points outside perimeter 1, duplicate points 2, disconnected graphs 3,
            ' face-perimeter connection error 4 (arrays unless fatal), max faces exceeded 5,
            ' meshing in progress 6, fewer than the minimum number of cells 7, cell area total
            ' error 8, minimum face length error -1 with arrays, anything else -1 without.
            saveMesh = False
            If m.MeshCompletionState = MeshStatus.Complete Then
                status = 0
                saveMesh = True
            Else
                ' Indexes of the offending points are returned for every incomplete state.
                BadPointCount = m.BadIndexes.Count
                BadPoint = m.BadIndexes.ToArray
                If m.MeshCompletionState = MeshStatus.PointsOutsidePerimeter Then
                    status = 1
                ElseIf m.MeshCompletionState = MeshStatus.DuplicatePoints Then
                    status = 2
                ElseIf m.MeshCompletionState = MeshStatus.DisconnectedGraphs Then
                    status = 3
                    saveMesh = True
                ElseIf m.MeshCompletionState = MeshStatus.FacePerimeterConnectionError Then
                    status = 4
                    If Not m.FatalPerimeterError Then saveMesh = True
                ElseIf m.MeshCompletionState = MeshStatus.MaxFacesExceeded Then
                    status = 5
                    saveMesh = True
                ElseIf m.MeshCompletionState = MeshStatus.MeshingInProgress Then
                    status = 6
                ElseIf m.MeshCompletionState = MeshStatus.FewerThanMinNumCells Then
                    status = 7
                ElseIf m.MeshCompletionState = MeshStatus.CellAreaTotalError Then
                    status = 8
                    saveMesh = True
                ElseIf m.MeshCompletionState = MeshStatus.MinFaceLenError Then
                    status = -1
                    saveMesh = True
                Else
                    status = -1
                End If
            End If

            If saveMesh Then
                'Return Mesh features arrays 
                Dim faceCellsCount As Integer = 0
                ' Cell faces are flattened into one array with a start and count per cell. Cell 0
                ' with faces {0, 1, 2} and cell 1 with {2, 3} give cellFaces {0, 1, 2, 2, 3},
                ' start {0, 3} and count {3, 2}. The loops use the cellCount argument, so it must
                ' equal the mesh's cell count.
                For i As Integer = 0 To cellCount - 1
                    faceCellsCount += m.CellFacesCount(i)
                Next
                ' A total of zero faces makes cellFaces a zero-length array, since ReDim to -1
                ' gives an empty array.
                ReDim cellFacesCount(cellCount - 1), _
                    cellFacesStartIndex(cellCount - 1), _
                    cellFaces(faceCellsCount - 1)
                faceCellsCount = 0
                For i As Integer = 0 To cellCount - 1
                    Dim cf() As Integer = m.CellFaces(i)
                    ' Cells without faces keep a start and count of 0.
                    If cf.Count > 0 Then
                        cellFacesCount(i) = cf.Count
                        cellFacesStartIndex(i) = faceCellsCount
                        Array.Copy(cf, 0, cellFaces, faceCellsCount, cf.Count)
                        faceCellsCount += cf.Count
                    End If
                Next

                facePointCount = m.FacePointCount
                ReDim facePointX(facePointCount - 1), facePointY(facePointCount - 1), facePointIsPerimeter(facePointCount - 1)
                For i As Integer = 0 To facePointCount - 1
                    ' FacePointXY fills the three array elements passed to it by reference.
                    m.FacePointXY(i, facePointX(i), facePointY(i), facePointIsPerimeter(i))
                Next
                faceCount = m.FaceCount
                ReDim faceFPA(faceCount - 1), faceFPB(faceCount - 1), faceCellA(faceCount - 1), faceCellB(faceCount - 1), faceIsPerimeter(faceCount - 1)
                ' Internal face points are flattened in two passes, counting first and then
                ' copying, with the same start-and-count layout as the cell faces.
                Dim internalPointCount As Integer = 0
                For i As Integer = 0 To faceCount - 1
                    Dim f As Face = m.Faces(i)
                    faceFPA(i) = f.fpA
                    faceFPB(i) = f.fpB
                    faceCellA(i) = f.cellA
                    faceCellB(i) = f.cellB
                    faceIsPerimeter(i) = m.FaceIsPerimeter(i)
                    If f.InternalPoints IsNot Nothing Then
                        internalPointCount += f.InternalPoints.Count
                    End If
                Next
                ReDim faceInternalStartIndex(faceCount - 1), faceInternalCount(faceCount - 1), faceInternalX(internalPointCount - 1), faceInternalY(internalPointCount - 1)
                internalPointCount = 0
                For i As Integer = 0 To faceCount - 1
                    Dim f As Face = m.Faces(i)
                    ' Faces without internal points keep a start and count of 0.
                    If Not f.InternalPoints Is Nothing Then
                        faceInternalStartIndex(i) = internalPointCount
                        faceInternalCount(i) = f.InternalPoints.Count
                        For ip As Integer = 0 To faceInternalCount(i) - 1
                            faceInternalX(internalPointCount) = f.InternalPoints(ip).X
                            faceInternalY(internalPointCount) = f.InternalPoints(ip).Y
                            internalPointCount += 1
                        Next
                    End If
                Next


            Else
                ' When arrays are not returned, the cell face arrays are set to Nothing; the face
                ' arrays keep whatever the caller passed.
                cellFacesCount = Nothing
                cellFacesStartIndex = Nothing
                cellFaces = Nothing
            End If

        Catch

            ' Any exception reports zero counts and status -1; statusMessage keeps whatever it
            ' held.
            facePointCount = 0
            faceCount = 0
            BadPointCount = 0
            status = -1

        End Try

    End Sub

    ''' <summary>
    ''' Produces cell centre points for a 2D flow area: either a regular grid clipped to the
    ''' perimeter, or the caller's existing points. When breaklines are present, it then removes
    ''' points near enforced breaklines and adds rows of points parallel to them at growing spacing.
    ''' The result replaces cellX, cellY and cellCount; breaklineEnforce and maxPoints may also be
    ''' changed for the caller.
    ''' </summary>
    Public Sub GenerateMeshPoints(ByRef tol As Double, ByRef maxPoints As Integer, ByRef edgeBufferDistance As Double, ByRef startingX As Double, ByRef startingY As Double, ByRef DX As Double, ByRef DY As Double, _
                                  ByRef perimeterCount As Integer, ByRef perimeterX() As Double, ByRef perimeterY() As Double, _
                                  ByRef breaklineEnforce() As Boolean, ByRef breaklineSpacingMin() As Single, ByRef breaklineSpacingMax() As Single, ByRef breaklineStartIndex() As Integer, ByRef breaklineX() As Double, ByRef breaklineY() As Double, _
                                  ByRef clearExistingCellPoints As Boolean, ByRef cellCount As Integer, ByRef cellX() As Double, ByRef cellY() As Double)

        Try
            Dim stopwatch As New Stopwatch
            stopwatch.Start()

            'Perimeter
            Dim perim As PointMs = New PointMs()
            perim.AddRange(perimeterCount, perimeterX, perimeterY)
            Dim fper As Polygon = New Polygon(perim)

            ' A TIN of the perimeter gives fast inside tests, and the segment spatial index speeds
            ' up the edge-buffer distance checks.
            Dim fPerimeterTIN As DevelopmentTin = New DelaunayTINFactory(tol).ComputeTIN(fper, Nothing, Nothing, Nothing, False, Double.NaN, Nothing, Nothing, Nothing, Nothing, Double.NaN)
            Dim fSegmentSI As SpatialIndex(Of Integer) = fper.GenerateSegmentSpatialIndex()
            Dim fopoints As PointMs = New PointMs
            If clearExistingCellPoints Then
                ' The capacity estimate is the area divided by the cell area, applied only above
                ' 1000: 1,000,000 square units with DX = DY = 10 preallocate 10,000 points.
                Dim pointCount As Double = Math.Abs(fper.Area) / (DX * DY)
                If pointCount > 1000 Then fopoints.Capacity = pointCount
                Dim p As PointM
                ' The grid starts at (startingX, startingY) and runs right in DX steps until x
                ' reaches MaxX, then steps down by DY. It ends below MinY, or when the count
                ' equals maxPoints, which is checked after each row. Points left of startingX or
                ' above startingY are never generated.
                Dim y As Double = startingY
                Do
                    Dim x As Double = startingX
                    Do
                        p = New PointM(x, y)
                        If fPerimeterTIN.ContainsPoint(p) Then
                            ' Inside points closer than edgeBufferDistance to the perimeter are
                            ' dropped.
                            If Not fper.PointCloseToPerimeter(p, edgeBufferDistance, fSegmentSI) Then
                                fopoints.Add(p)
                            End If
                        End If
                        x += DX
                    Loop Until x >= fper.MaxX
                    y -= DY
                    If y < fper.MinY Then Exit Do
                Loop Until fopoints.Count = maxPoints
            Else
                ' Existing points are kept as given.
                fopoints.AddRange(cellCount, cellX, cellY)
            End If

            'Breaklines
            Dim breaklineCount As Integer = breaklineStartIndex.Count()
            If breaklineCount > 0 AndAlso breaklineX.Count > 1 Then
                'Discretize breaklines without endpoints
                Dim bl(breaklineCount - 1) As PointMs
                Dim bllengths(breaklineCount - 1) As Double
                Dim nodes As PointMs = New PointMs
                Dim pointCount As Integer
                For i As Integer = 0 To breaklineCount - 1
                    ' Each breakline runs from its start index to the next one, and the last runs
                    ' to the end of the arrays: start indexes {0, 4, 7} with 10 points give counts
                    ' 4, 3 and 3.
                    If i < breaklineStartIndex.Count() - 1 Then
                        pointCount = breaklineStartIndex(i + 1) - breaklineStartIndex(i)
                    Else
                        pointCount = breaklineX.Count() - breaklineStartIndex(i)
                    End If
                    If pointCount > 1 Then
                        nodes.Clear()
                        nodes.AddRange(breaklineStartIndex(i), pointCount, breaklineX, breaklineY)
                        ' With a positive minimum spacing, the line is resampled at that spacing
                        ' and its length is stored in bllengths(i); otherwise the points are
                        ' copied and the length stays 0.
                        If breaklineSpacingMin(i) > 0 Then
                            bl(i) = nodes.DiscretizeLine(breaklineSpacingMin(i), bllengths(i))
                        Else
                            bl(i) = New PointMs()
                            bl(i).AddRange(nodes)
                        End If
                    Else
                        ' Breaklines with fewer than two points are switched off in the caller's
                        ' array and skipped below.
                        breaklineEnforce(i) = False
                    End If
                Next

                ' maxPoints is raised to at least 3000, and the caller sees the raised value.
                If maxPoints < 3000 Then maxPoints = 3000

                'Build Spatial Index
                Dim fbl As SpatialIndex(Of Tuple(Of Integer, Integer)) = New SpatialIndex(Of Tuple(Of Integer, Integer))(fper, 4096)
                ' Segments of enforced breaklines are indexed with their breakline and segment
                ' number for the endpoint checks below.
                For ibl As Integer = 0 To breaklineCount - 1
                    If breaklineEnforce(ibl) Then
                        For i As Integer = 0 To bl(ibl).SegmentCount - 1
                            Dim s As SegmentM = bl(ibl).Segment(i)
                            fbl.Add(s, New Tuple(Of Integer, Integer)(ibl, i))
                        Next
                    End If
                Next

                ' nearA and nearB stay True for an endpoint unless a segment of another enforced
                ' breakline lies within twice the minimum spacing, among the segments the spatial
                ' index returns for that endpoint. With a minimum spacing of 10 the limit is 20,
                ' so another breakline 15 away sets the flag to False.
                Dim nearA(breaklineCount - 1) As Boolean
                Dim nearB(breaklineCount - 1) As Boolean
                For ibl As Integer = 0 To breaklineCount - 1
                    If breaklineEnforce(ibl) Then
                        Dim nearDistance As Double = breaklineSpacingMin(ibl) * 2
                        nearA(ibl) = True
                        nearB(ibl) = True
                        Dim pta As PointM = bl(ibl).First
                        Dim ptb As PointM = bl(ibl).Last
                        For Each el As Tuple(Of Integer, Integer) In fbl.GetElements(pta.X, pta.Y)
                            If el.Item1 <> ibl Then
                                Dim s As SegmentM = bl(el.Item1).Segment(el.Item2)
                                If s.DistanceToPoint(pta) < nearDistance Then
                                    nearA(ibl) = False
                                    Exit For
                                End If
                            End If
                        Next
                        For Each el As Tuple(Of Integer, Integer) In fbl.GetElements(ptb.X, ptb.Y)
                            If el.Item1 <> ibl Then
                                Dim s As SegmentM = bl(el.Item1).Segment(el.Item2)
                                If s.DistanceToPoint(ptb) < nearDistance Then
                                    nearB(ibl) = False
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                Next

                'Compile Breakline Spacing
                Dim spac(bl.Count - 1) As List(Of Single)
                ' Builds each enforced breakline's list of row offsets. The first is half the
                ' minimum spacing; then each doubling s of the spacing, up to the smaller of the
                ' maximum spacing and the line length, adds 0.75 * s to the previous offset, with
                ' at most 10 entries. Min 10, max 100 and length 500 give {5, 20, 50, 110}; a zero
                ' length stops after the first entry. levels is the longest list.
                Dim levels As Integer = 0
                For ibl As Integer = 0 To bl.Count - 1
                    If breaklineEnforce(ibl) Then
                        spac(ibl) = New List(Of Single)
                        Dim sMin As Single = breaklineSpacingMin(ibl)
                        Dim sMax As Single = Math.Min(breaklineSpacingMax(ibl), bllengths(ibl))
                        spac(ibl).Add(sMin * 0.5)
                        Dim s As Single = sMin
                        For i As Integer = 1 To 9
                            s *= 2
                            If s > sMax Then Exit For
                            spac(ibl).Add(spac(ibl).Last + s * 0.75)
                        Next
                        levels = Math.Max(levels, spac(ibl).Count)
                    End If
                Next

                'Blank cell points within 1.5 * spacing of the breaklines (and their 4 rows of progeny).
                If fopoints.Count > 0 Then

                    ' Candidate cell points are indexed by their position in fopoints, so removal
                    ' flags can be set by index.
                    Dim fcp As SpatialIndex(Of Integer) = New SpatialIndex(Of Integer)(fper, 4096)
                    For i As Integer = 0 To fopoints.Count - 1
                        fcp.Add(fopoints(i), i)
                    Next
                    Dim removePoints(fopoints.Count - 1) As Boolean

                    For ibl As Integer = 0 To breaklineCount - 1
                        If breaklineEnforce(ibl) Then
                            Dim p As PointMs = bl(ibl)
                            ' The blanking distance is 1.5 times the outermost offset, 165 in the
                            ' example above. spacingCoeff is 2 raised to the number of offsets
                            ' minus one, 8 for four offsets, and the end segments sa and sb span
                            ' that many resampled points, cut back to the line's own length.
                            Dim blSpacing As Double = spac(ibl).Last * 1.5
                            Dim spacingCoeff As Integer = 2 ^ (spac(ibl).Count - 1)
                            Dim m As Integer = 0
                            Dim b As Integer = Math.Min(spacingCoeff, p.Count - 1)
                            Dim sa As SegmentM = New SegmentM(p(m), p(b))
                            Dim e As Integer = Math.Max(0, p.Count - 1 - spacingCoeff)
                            Dim f As Integer = p.Count - 1
                            Dim sb As SegmentM = New SegmentM(p(e), p(f))
                            Dim d As Double
                            Dim pos As SegmentM.RelativePosition

                            'Compute removals near start A
                            Dim ok As List(Of Integer) = fcp.GetElements(sa, blSpacing)
                            For Each el As Integer In ok
                                If Not removePoints(el) Then
                                    d = sa.DistanceToPoint(fopoints(el), pos)
                                    ' Points beyond the start are removed within the full blanking
                                    ' distance only when nearA is True; otherwise only those
                                    ' within a quarter of the first offset, 1.25 in the example,
                                    ' are removed.
                                    If pos = SegmentM.RelativePosition.BeforeA Then
                                        If nearA(ibl) Then
                                            If d < blSpacing Then removePoints(el) = True
                                        Else
                                            If d < spac(ibl).First * 0.25 Then removePoints(el) = True
                                        End If
                                    Else
                                        If d < blSpacing Then removePoints(el) = True
                                    End If
                                End If
                            Next
                            'Compute removals near end B
                            ok = fcp.GetElements(sb, blSpacing)
                            For Each el As Integer In ok
                                If Not removePoints(el) Then
                                    d = sb.DistanceToPoint(fopoints(el), pos)
                                    ' The end of the line follows the same rule, using nearB.
                                    If pos = SegmentM.RelativePosition.AfterB Then
                                        If nearB(ibl) Then
                                            If d < blSpacing Then removePoints(el) = True
                                        Else
                                            If d < spac(ibl).First * 0.25 Then removePoints(el) = True
                                        End If
                                    Else
                                        If d < blSpacing Then removePoints(el) = True
                                    End If
                                End If
                            Next

                            'Compute removals along breaklines
                            For ipt As Integer = m To e - 1
                                ' Every segment from the first up to index e - 1 also blanks
                                ' points within the full distance.
                                Dim s As SegmentM = p.Segment(ipt)
                                ok = fcp.GetElements(s, blSpacing)
                                For Each el As Integer In ok
                                    If Not removePoints(el) Then
                                        d = s.DistanceToPoint(fopoints(el), pos)
                                        If d < blSpacing Then removePoints(el) = True
                                    End If
                                Next
                            Next
                        End If
                    Next

                    ' All flagged points are removed together after every breakline has been
                    ' checked, so the stored indexes stay valid during the checks.
                    fopoints.RemovePoints(removePoints)
                End If

                ' nodes is reused to collect the new breakline points, which are indexed in fbf so
                ' each new point can be checked against those already accepted.
                nodes.Clear()
                Dim fbf As SpatialIndex(Of Integer) = New SpatialIndex(Of Integer)(fper, 4096)
                Dim poffset As Double, chainLength As Integer, stepLength As Integer, maxSteps As Integer
                Dim segment As SegmentM, perpendicular As SegmentM
                ' Levels form the outer loop, so every breakline gets its innermost row before any
                ' breakline gets the next one. Because a new point is rejected near points already
                ' accepted, finer rows take precedence over coarser ones.
                For il As Integer = 0 To levels - 1
                    For ibl As Integer = 0 To bl.Count - 1
                        If breaklineEnforce(ibl) AndAlso il < spac(ibl).Count Then
                            Dim pts As PointMs = bl(ibl)
                            Dim spacing As Double = spac(ibl)(il)
                            poffset = spacing * 0.5
                            ' At level il, each segment spans chainLength = 2^il resampled points,
                            ' and the loop steps by the same amount; maxSteps keeps i +
                            ' chainLength within the last point. At il = 2 the segments are
                            ' pts(0)-pts(4), pts(4)-pts(8) and so on.
                            chainLength = 2 ^ il
                            maxSteps = pts.Count() - chainLength - 1
                            stepLength = chainLength
                            For i As Integer = 0 To maxSteps Step stepLength
                                'calculate parallel points on both sides of the segment
                                segment = New SegmentM(pts(i), pts(i + chainLength))
                                ' The two ends of the perpendicular are the candidate points on
                                ' either side of the segment; half the level's offset is the
                                ' distance within which an already accepted point blocks a new
                                ' one.
                                perpendicular = segment.PerpendicularSegment(spacing * 2)
                                GenerateMeshPointsAddBLPoint(fper, fPerimeterTIN, fSegmentSI, edgeBufferDistance, nodes, fbf, poffset, perpendicular.A)
                                GenerateMeshPointsAddBLPoint(fper, fPerimeterTIN, fSegmentSI, edgeBufferDistance, nodes, fbf, poffset, perpendicular.B)
                                ' On the first level, free ends get one extra pair beyond the
                                ' line: one step back at the start, or one step forward at the
                                ' end. With only two points the first segment is also the last,
                                ' and the ElseIf lets at most one end be extended.
                                If il = 0 Then
                                    If i = 0 AndAlso nearA(ibl) Then
                                        perpendicular = segment.StepBack.PerpendicularSegment(spacing * 2)
                                        GenerateMeshPointsAddBLPoint(fper, fPerimeterTIN, fSegmentSI, edgeBufferDistance, nodes, fbf, poffset, perpendicular.A)
                                        GenerateMeshPointsAddBLPoint(fper, fPerimeterTIN, fSegmentSI, edgeBufferDistance, nodes, fbf, poffset, perpendicular.B)
                                    ElseIf i = pts.Count - 2 AndAlso nearB(ibl) Then
                                        perpendicular = segment.StepForward.PerpendicularSegment(spacing * 2)
                                        GenerateMeshPointsAddBLPoint(fper, fPerimeterTIN, fSegmentSI, edgeBufferDistance, nodes, fbf, poffset, perpendicular.A)
                                        GenerateMeshPointsAddBLPoint(fper, fPerimeterTIN, fSegmentSI, edgeBufferDistance, nodes, fbf, poffset, perpendicular.B)
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next

                ' New breakline points are appended after the remaining cell points.
                fopoints.AddRange(nodes)

            End If

            ' The combined points are copied into cellX and cellY, and cellCount is set to their
            ' number.
            fopoints.CopyTo(cellX, cellY)
            cellCount = fopoints.Count

            stopwatch.Stop()

        Catch ex As Exception
            ' Any exception reports a count of zero.
            cellCount = 0
        End Try

    End Sub

    ''' <summary>
    ''' Accepts a point only if it lies inside the perimeter, is farther than edgeBufferDistance
    ''' from it, and has no accepted point closer than blankingDistance; the cheap perimeter tests
    ''' run first. An accepted point is indexed under its position in BLPoints before it is added.
    ''' </summary>
    Private Sub GenerateMeshPointsAddBLPoint(ByVal perimeter As Polygon, ByVal perimeterTIN As DevelopmentTin, ByVal perimeterSpatialIndex As SpatialIndex(Of Integer), ByVal edgeBufferDistance As Double, ByVal BLPoints As PointMs, ByVal BLPointsSpatialIndex As SpatialIndex(Of Integer), ByVal blankingDistance As Double, ByVal pt As PointM)
        ' do fast checks first, and then generate the BL points...

        If perimeterTIN.ContainsPoint(pt) AndAlso Not perimeter.PointCloseToPerimeter(pt, edgeBufferDistance, perimeterSpatialIndex) Then
            Dim cips As List(Of Integer) = BLPointsSpatialIndex.GetElements(pt.X, pt.Y, blankingDistance, True)
            For Each el As Integer In cips
                If BLPoints(el).DistanceTo(pt) < blankingDistance Then
                    Exit Sub
                End If
            Next
            BLPointsSpatialIndex.Add(pt, BLPoints.Count)
            BLPoints.Add(pt)
        End If
    End Sub


#End Region

#Region " Offset Lines "

    ''' <summary>
    ''' Copies the input line into a PointMs, computes simple offset lines at width on each side,
    ''' and returns each side as its own count and coordinate arrays; a side with no points comes
    ''' back as zero-length arrays.
    ''' </summary>
    Public Sub OffsetLines(ByRef width As Double, ByRef count As Integer, ByRef x() As Double, ByRef y() As Double, ByRef leftCount As Integer, ByRef leftX() As Double, ByRef leftY() As Double, ByRef rightCount As Integer, ByRef rightX() As Double, ByRef rightY() As Double)
        Dim olf As New OffsetStreamLinesFactory(0.0#)

        Dim line As PointMs = New PointMs()
        line.Capacity = count
        For i As Integer = 0 To count - 1
            line.Add(x(i), y(i))
        Next

        Dim leftLine As PointMs = New PointMs()
        Dim rightLine As PointMs = New PointMs()
        OffsetStreamLinesFactory.ComputeSimpleOffset(width, line, leftLine, rightLine)

        leftCount = leftLine.Count
        ReDim leftX(leftCount - 1), leftY(leftCount - 1)
        For i As Integer = 0 To leftCount - 1
            leftX(i) = leftLine(i).X
            leftY(i) = leftLine(i).Y
        Next

        rightCount = rightLine.Count
        ReDim rightX(rightCount - 1), rightY(rightCount - 1)
        For i As Integer = 0 To rightCount - 1
            rightX(i) = rightLine(i).X
            rightY(i) = rightLine(i).Y
        Next

    End Sub

#End Region

#Region " Compute Two-Dimensional Cell Profile "

    ''' <summary>
    ''' Returns the cells that a boundary condition line crosses, each with the station where the
    ''' line enters and leaves it. It needs the geometry HDF file with a current mesh of that name
    ''' and date, and uses a cached mesh when one is found, otherwise reading it. nCell is 0 and the
    ''' arrays are untouched when nothing is found or an exception occurs.
    ''' </summary>
    Public Function ComputeBCLineCellProfile(ByVal geomFilename As String, ByVal geomTitle As String, ByVal meshname As String, ByVal meshDate As String, ByRef count As Integer, ByRef x() As Double, ByRef y() As Double, ByRef nCell As Integer, ByRef cell() As Integer, ByRef stationStart() As Double, ByRef stationEnd() As Double) As Boolean
        ComputeBCLineCellProfile = False
        nCell = 0
        Try
            If geomFilename <> "" Then
                Dim fHDFFilename As String = geomFilename + ".hdf"
                If File.Exists(fHDFFilename) Then
                    Using fh5 As H5Assist.H5Reader = New H5Assist.H5Reader(fHDFFilename)
                        If MeshFV2D.ExistsAndIsCurrent(fh5, meshname, meshDate) Then

                            'Return Mesh features arrays 
                            Dim crvpts As PointMs = New PointMs()
                            crvpts.AddRange(count, x, y)
                            Dim pll As Polyline = New Polyline(crvpts)
                            Dim m As MeshFV2D = SharedData.TryFindCachedMesh(fHDFFilename, meshname)
                            If m Is Nothing Then m = New MeshFV2D(fh5, meshname, Nothing)
                            Dim profileCells As List(Of MeshFV2D.ProfileCellRange) = m.CellsUnderPolyline(pll, True)
                            nCell = profileCells.Count
                            If nCell <> 0 Then
                                ReDim cell(nCell - 1), stationStart(nCell - 1), stationEnd(nCell - 1)
                                For i As Integer = 0 To nCell - 1
                                    Dim pc As MeshFV2D.ProfileCellRange = profileCells.Item(i)
                                    cell(i) = pc.Cell
                                    stationStart(i) = pc.StationStart
                                    stationEnd(i) = pc.StationEnd
                                Next
                            End If
                        End If
                    End Using
                End If
            End If
            Return (nCell > 0)
        Catch
            Return False
        End Try
    End Function

#End Region

#Region " Terrain Housekeeping "

    ''' <summary>
    ''' Lists every Terrains/Layer Filename in document order, resolved against
    ''' SharedData.RasMapFilename. Layers with no Filename are skipped, and an empty array comes
    ''' back when no document is loaded.
    ''' </summary>
    Public Shared Function TerrainFilesAvailable() As String()
        Dim list As List(Of String) = New List(Of String)
        Dim doc As XmlDocument = SharedData.RasMapDoc
        If doc IsNot Nothing AndAlso doc.DocumentElement IsNot Nothing Then
            Dim terrainlayernodes As XmlNodeList = doc.DocumentElement.SelectNodes("Terrains/Layer")
            For Each n As Object In terrainlayernodes
                Dim filename As String = RasMapperLib.Utilities.XML.StringAttribute(n, "Filename", "")
                If filename <> "" Then
                    Dim absfilename As String = RasMapperLib.Utilities.Path.MakeAbsolute(filename, SharedData.RasMapFilename)
                    list.Add(absfilename)
                End If
            Next
        End If
        Return list.ToArray()
    End Function

    ''' <summary>
    ''' Returns the first terrain layer element whose resolved Filename matches terrainFilename
    ''' without regard to case, or Nothing.
    ''' </summary>
    Public Shared Function TerrainFileXMLNode(ByVal terrainFilename As String) As XmlNode
        Dim doc As XmlDocument = SharedData.RasMapDoc
        If doc IsNot Nothing AndAlso doc.DocumentElement IsNot Nothing Then
            Dim terrainlayernodes As XmlNodeList = doc.DocumentElement.SelectNodes("Terrains/Layer")
            For Each n As Object In terrainlayernodes
                Dim filename As String = RasMapperLib.Utilities.XML.StringAttribute(n, "Filename", "")
                If filename <> "" Then
                    Dim absfilename As String = RasMapperLib.Utilities.Path.MakeAbsolute(filename, SharedData.RasMapFilename)
                    If absfilename.ToLower = terrainFilename.ToLower Then
                        Return n
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

#End Region

#Region " Load RasMap file "

    ''' <summary>
    ''' Returns a TerrainLayer loaded from the element named layername only when its Type is exactly
    ''' "TerrainLayer"; other types and missing layers give Nothing.
    ''' </summary>
    Public Shared Function GetTerrainFromXML(ByVal doc As XmlDocument, ByVal layername As String) As TerrainLayer
        Dim terrainNode As XmlNode = doc.SelectSingleNode("RASMapper/Terrains/Layer[@Name='" & layername & "']")
        If terrainNode Is Nothing Then Return Nothing
        Dim terrainType As String = RasMapperLib.Utilities.XML.StringAttribute(terrainNode, "Type", "")
        If terrainType = "TerrainLayer" Then
            Dim t As TerrainLayer = New TerrainLayer(layername)
            t.XMLLoad(terrainNode)
            Return t
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region " Compute Terrain Extent "

    ''' <summary>
    ''' Writes the extent of the terrain chosen by GeometryTerrainAvailable into the ByRef bounds;
    ''' the bounds are left unchanged when no terrain is available.
    ''' </summary>
    Public Function TerrainExtent(ByRef rasmapFilename As String, ByRef geometryHDFFilename As String, ByRef minX As Double, ByRef maxX As Double, ByRef minY As Double, ByRef maxY As Double) As Boolean
        Dim errMessage As String = ""
        If GeometryTerrainAvailable(rasmapFilename, geometryHDFFilename, errMessage) Then
            Dim ext As Extent = _geometryTerrain.Extent
            minX = ext.MinX
            maxX = ext.MaxX
            minY = ext.MinY
            maxY = ext.MaxY
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region " Terrain Profile, Profiles, and Volume-Elevation "

    ''' <summary>
    ''' Picks the terrain for later terrain calls and stores it in _geometryTerrain. With the form
    ''' open, it uses the named geometry's terrain; when no geometry file is given, it keeps the
    ''' cached terrain or takes the first terrain node. Without the form, it finds the terrain
    ''' filename in the rasmap file or the geometry and loads it only when the path changed. Returns
    ''' False with "Terrain unavailable" when nothing is chosen.
    ''' </summary>
    Private Function GeometryTerrainAvailable(ByVal rasmapFilename As String, ByVal geometryHDFFilename As String, ByRef errMessage As String) As Boolean
        If SharedData.RasMapper IsNot Nothing Then
            If geometryHDFFilename = "" OrElse Not System.IO.File.Exists(geometryHDFFilename) Then
                ' A terrain already cached is kept as it is.
                If _geometryTerrain Is Nothing AndAlso SharedData.RasMapper.TerrainsGroup.Nodes.Count > 0 Then
                    _geometryTerrain = SharedData.RasMapper.TerrainsGroup.Nodes(0)
                End If
            Else
                Dim fgeom As RASGeometry = SharedData.RasMapper.GeometriesGroup.FindGeometry(geometryHDFFilename)
                If fgeom IsNot Nothing Then
                    ' A geometry without a terrain leaves _geometryTerrain Nothing.
                    _geometryTerrain = fgeom.Terrain
                Else
                    _geometryTerrain = Nothing
                End If
            End If
        Else
            ' Load the terrain directly when no RASMapper window is open.
            Dim terrainFilename As String = ""
            If geometryHDFFilename = "" OrElse Not System.IO.File.Exists(geometryHDFFilename) Then
                ' Set before TerrainFilesAvailable, because that function resolves paths against
                ' it.
                SharedData.RasMapFilename = rasmapFilename
                Dim terrainFiles() As String = TerrainFilesAvailable()
                If terrainFiles.Count > 0 Then terrainFilename = terrainFiles(0)
            Else
                terrainFilename = RASGeometry.GetAssociatedTerrainFilename(geometryHDFFilename)
            End If

            'If the filename translates to something that can't be loaded, then set _geometryTerrain to nothing
            'Also determine if the terrain needs to be reloaded
            Dim newLoad As Boolean = False
            ' A missing file drops the cached terrain. The path comparison below ignores case, so
            ' "C:\T.hdf" and "c:\t.hdf" do not trigger a reload.
            If Not File.Exists(terrainFilename) Then
                _geometryTerrain = Nothing
            ElseIf _geometryTerrain Is Nothing Then
                newLoad = True
            ElseIf _geometryTerrain.SourceFilename.ToLower <> terrainFilename.ToLower Then
                newLoad = True
            End If

            If newLoad Then
                ' A new layer named "Terrain" is created, and the rasmap file's settings for that
                ' file are applied when its element is found.
                _geometryTerrain = New TerrainLayer("Terrain", terrainFilename)
                SharedData.RasMapFilename = rasmapFilename
                Dim n As XmlNode = TerrainFileXMLNode(terrainFilename)
                If n IsNot Nothing Then _geometryTerrain.XMLLoad(n)
            End If

        End If

        If _geometryTerrain Is Nothing Then
            errMessage = "Terrain unavailable"
            Return False
        Else
            errMessage = ""
            Return True
        End If

    End Function

    ''' <summary>
    ''' Builds a line from the first count points and samples the chosen terrain along it using
    ''' filterTol; station_0 and elevation_0 are filled only when the profile has points. When no
    ''' terrain is available, errMessage keeps the text from GeometryTerrainAvailable, and any
    ''' exception gives a count of 0 with an error message.
    ''' </summary>
    Public Sub TerrainProfile(ByRef rasmapFilename As String, ByRef geometryHDFFilename As String, ByRef count As Integer, ByRef x_0() As Double, ByRef y_0() As Double, ByRef filterTol As Double, ByRef profileCount As Integer, ByRef station_0() As Single, ByRef elevation_0() As Single, ByRef errMessage As String)
        ' station_0 and elevation_0 created by this function

        Try
            If GeometryTerrainAvailable(rasmapFilename, geometryHDFFilename, errMessage) Then

                Dim line As PointMs = New PointMs()
                line.Capacity = count
                For i As Integer = 0 To count - 1
                    line.Add(x_0(i), y_0(i))
                Next

                Dim profile As Profile = _geometryTerrain.ComputeProfile(line, filterTol)

                profileCount = profile.Count
                If profile.Count <> 0 Then
                    profile.ExportToArrays(station_0, elevation_0)
                End If

                errMessage = ""
            End If

        Catch ex As Exception

            profileCount = 0
            errMessage = "Error computing terrain profile"

        End Try
    End Sub

    ''' <summary>
    ''' Profiles several polylines held in one flat pair of arrays, each described by a start index
    ''' and count; a Nothing polylineStartIndex makes every polyline start at index 0. The output is
    ''' flattened the same way: per-line counts 3, 0 and 2 give starts 0, 0 and 3, and the empty
    ''' line keeps 0 and 0.
    ''' </summary>
    Public Sub TerrainProfiles(ByRef rasmapFilename As String, ByRef geometryHDFFilename As String, ByRef polylinesCount As Integer, ByRef polylineStartIndex() As Integer, ByRef polylineCount() As Integer, ByRef x_0() As Double, ByRef y_0() As Double, ByRef filterTol As Double, ByRef profileStartIndex() As Integer, ByRef profileCount() As Integer, ByRef station_0() As Single, ByRef elevation_0() As Single, ByRef errMessage As String)
        ' station_0 and elevation_0 created by this function

        Try
            If GeometryTerrainAvailable(rasmapFilename, geometryHDFFilename, errMessage) Then

                Dim polylines As List(Of Polyline) = New List(Of Polyline)(polylinesCount)

                Dim line As PointMs = New PointMs()
                For i As Integer = 0 To polylinesCount - 1
                    line.Clear()
                    If line.Capacity < polylineCount(i) Then line.Capacity = polylineCount(i)
                    Dim startIndex As Integer = 0
                    If polylineStartIndex IsNot Nothing Then startIndex = polylineStartIndex(i)
                    For ii As Integer = startIndex To startIndex + polylineCount(i) - 1
                        line.Add(x_0(ii), y_0(ii))
                    Next
                    polylines.Add(New Polyline(line))
                Next

                Dim profile() As Profile = _geometryTerrain.ComputeProfiles(polylines, filterTol, Nothing)

                ' The per-line arrays are replaced with new ones, while station_0 and elevation_0
                ' are replaced only when some profile has points.
                ReDim profileStartIndex(polylinesCount - 1), profileCount(polylinesCount - 1)
                Dim totalProfileCount As Integer = 0
                For i As Integer = 0 To polylinesCount - 1
                    If profile(i) IsNot Nothing Then totalProfileCount += profile(i).Count
                Next
                If totalProfileCount <> 0 Then
                    ReDim station_0(totalProfileCount - 1), elevation_0(totalProfileCount - 1)
                End If
                Dim pcount As Integer = 0
                For i As Integer = 0 To polylinesCount - 1
                    If profile(i) IsNot Nothing AndAlso profile(i).Count > 0 Then
                        ' Each profile writes at offset pcount, which then advances by that
                        ' profile's count.
                        profile(i).ExportToArrays(pcount, station_0, elevation_0)
                        profileStartIndex(i) = pcount
                        profileCount(i) = profile(i).Count
                        pcount = pcount + profile(i).Count
                    End If
                Next

                errMessage = ""
            End If

        Catch ex As Exception

            ' On failure, polylinesCount is set to 0 for the caller.
            polylinesCount = 0
            errMessage = "Error computing terrain profile"

        End Try
    End Sub

    ''' <summary>
    ''' Builds a polygon from the points and asks the terrain for an elevation-volume table using
    ''' filterTol and volumeFactor. The table is exported as volumes, then elevations, into the
    ''' arrays only when it has rows.
    ''' </summary>
    Public Sub TerrainVolumeElevation(ByRef rasmapFilename As String, ByRef geometryHDFFilename As String, ByRef count As Integer, ByRef x_0() As Double, ByRef y_0() As Double, ByRef filterTol As Double, ByRef volumeFactor As Double, ByRef tableCount As Integer, ByRef elevation_0() As Single, ByRef volume_0() As Single, ByRef errMessage As String)
        ' volume_0 and elevation_0 created by this function

        Try
            If GeometryTerrainAvailable(rasmapFilename, geometryHDFFilename, errMessage) Then

                Dim fperimeter As PointMs = New PointMs(count)
                For i As Integer = 0 To count - 1
                    fperimeter.Add(x_0(i), y_0(i))
                Next
                Dim perimeter As Polygon = New Polygon(fperimeter)

                Dim table As Point2DCollection = _geometryTerrain.ComputeElevationVolumeTable(perimeter, filterTol, volumeFactor, 1000000, 65536)

                tableCount = table.Count
                If table.Count <> 0 Then
                    table.ExportToArrays(volume_0, elevation_0)
                End If

                errMessage = ""
            End If

        Catch ex As Exception

            tableCount = 0
            errMessage = "Error computing terrain elevation-volume table"

        End Try
    End Sub

#End Region

#Region " Write Raster to DSS "

    ''' <summary>
    ''' Returns the RASResultsMap layers of each RASResults layer that matches the plan by file
    ''' suffix, title or short ID. The suffix is the last seven characters in lower case:
    ''' "C:\Proj\Proj.p01.hdf" gives "p01.hdf", which matches a layer whose Filename ends the same
    ''' way. An empty or short hdfPlanFilename leaves the suffix empty, which equals that of layers
    ''' whose Filename is missing or seven characters or fewer.
    ''' </summary>
    Public Shared Function GetResultMapXMLs(ByVal doc As XmlDocument, ByVal hdfPlanFilename As String, ByVal planTitle As String, ByVal planShortID As String) As List(Of XmlNode)
        Dim output As List(Of XmlNode) = New List(Of XmlNode)

        If doc Is Nothing Then Return output

        'planTitle and shortID may differ from the title and shortID stored originally in rasmap file.
        'If multiple plans have the same title or shortID, then there is no good way to verify which plan
        'was run - the max results maps may also overlap between them.

        Dim resultsFilename As String = ""
        If hdfPlanFilename <> "" AndAlso hdfPlanFilename.Length > 7 Then resultsFilename = (hdfPlanFilename.Substring(hdfPlanFilename.Length - 7)).ToLower
        ' Title and short ID are cleaned like file names and trimmed before they are compared with
        ' layer names.
        planTitle = RasMapperLib.Utilities.Path.EnsureFileCharacters(planTitle).Trim
        planShortID = RasMapperLib.Utilities.Path.EnsureFileCharacters(planShortID).Trim

        Dim docNode As XmlNode = doc.SelectSingleNode("RASMapper")
        If docNode Is Nothing Then Return output


        'Get the results layers, matched by title/shortID or filename,
        'since some results may be mapped with a filename only.

        Dim resultnode As XmlNode = docNode.SelectSingleNode(ResultsGroup.sResults)
        If resultnode Is Nothing Then Return output

        Dim resultnodes As XmlNodeList = resultnode.SelectNodes("Layer")
        For Each n As XmlNode In resultnodes

            'Test if the plan title or shortID matches the layer title or filename
            Dim rType As String = RasMapperLib.Utilities.XML.StringAttribute(n, "Type", "")
            If rType <> "RASResults" Then Continue For

            Dim rTitle As String = RasMapperLib.Utilities.XML.StringAttribute(n, "Name", "")

            Dim rFilename As String = RasMapperLib.Utilities.XML.StringAttribute(n, "Filename", "")
            Dim rFileSuffix As String = ""
            If rFilename <> "" AndAlso rFilename.Length > 7 Then rFileSuffix = (rFilename.Substring(rFilename.Length - 7)).ToLower


            If rFileSuffix <> resultsFilename AndAlso rTitle <> planTitle AndAlso rTitle <> planShortID Then
                Continue For
            End If

            'This layer meets the criteria
            'Recurse to get all of the RasResultMap layers and place them in the list.
            GetResultMapXMLsLayers(n, output)

        Next

        Return output
    End Function

    ''' <summary>
    ''' Walks nested Layer elements depth-first, adding each RASResultsMap layer before its
    ''' children.
    ''' </summary>
    Private Shared Sub GetResultMapXMLsLayers(ByVal xmlLayer As XmlNode, ByVal list As List(Of XmlNode))
        If RasMapperLib.Utilities.XML.StringAttribute(xmlLayer, "Type", "") = "RASResultsMap" Then
            list.Add(xmlLayer)
        End If

        For Each n As XmlNode In xmlLayer.SelectNodes("Layer")
            GetResultMapXMLsLayers(n, list)
        Next

    End Sub

#End Region

#Region " Compute Raster to Display "

    Public Shared Function GetMapLayerFromXML(ByVal doc As XmlDocument, ByVal layername As String) As FeatureLayer
        If doc Is Nothing Then Return Nothing

        Dim terrainNode As XmlNode = doc.SelectSingleNode("RASMapper/MapLayers/Layer[@Name='" & layername & "']")
        If terrainNode Is Nothing Then Return Nothing

        Dim layerType As String = RasMapperLib.Utilities.XML.StringAttribute(terrainNode, "Type", "")

        Dim filename As String = Layer.XMLLoadFilename(terrainNode, "")

        'Will not work currently - Many layers do not have a filename

        Throw New Exception("Rasmap file needs to be well known for this function to work.")

    End Function

#End Region

#Region " Map Layers and Terrain Image "

    ''' <summary>
    ''' Lists map layer names from the open form's tree or, without a form, from the rasmap XML. The
    ''' cached terrain is dropped so the next terrain call picks again, and RasMapFilename is set to
    ''' "" before the new name so that it changes value even when the same file is named.
    ''' </summary>
    Public Sub MapLayerNames(ByRef rasmapFilename As String, ByRef count As Integer, ByRef mapNames() As String)
        Dim mapLayerNames As List(Of String) = New List(Of String)()
        _geometryTerrain = Nothing
        SharedData.RasMapFilename = ""
        SharedData.RasMapFilename = rasmapFilename
        If SharedData.RasMapper IsNot Nothing Then
            For Each tn As System.Windows.Forms.TreeNode In SharedData.RasMapper.MapLayersGroup.Nodes
                mapLayerNames.Add(tn.Name)
            Next
        Else
            Dim doc As XmlDocument = SharedData.RasMapDoc
            If doc IsNot Nothing AndAlso doc.DocumentElement IsNot Nothing Then
                Dim maplayernodes As XmlNodeList = doc.DocumentElement.SelectNodes("MapLayers/Layer")
                For Each n As Object In maplayernodes
                    mapLayerNames.Add(RasMapperLib.Utilities.XML.StringAttribute(n, "Name", ""))
                Next
            End If
        End If
        count = mapLayerNames.Count
        mapNames = mapLayerNames.ToArray()
    End Sub

    ''' <summary>
    ''' Rebuilds _mapLayers for the requested names. Without a form, the list follows the order of
    ''' plotMapLayers, reusing cached layers by name and loading others from the rasmap XML, with
    ''' load errors skipped. With a form, it takes the form's layers whose names are requested, in
    ''' form order.
    ''' </summary>
    Private Sub EnsureMapLayers(ByVal plotMapLayers() As String)
        If SharedData.RasMapper Is Nothing Then
            'Load from XML
            Dim list As List(Of Layer) = New List(Of Layer)
            Dim doc As XmlDocument = SharedData.RasMapDoc
            If doc IsNot Nothing AndAlso doc.DocumentElement IsNot Nothing Then
                If plotMapLayers IsNot Nothing Then
                    Dim maplayernodes As XmlNodeList = Nothing
                    For Each maplayername As String In plotMapLayers
                        Dim found As Boolean = False
                        ' Every cached layer with the name is added, and a name found here is not
                        ' looked up in the XML.
                        For Each ml As Layer In _mapLayers
                            If ml.Name = maplayername Then
                                list.Add(ml)
                                found = True
                            End If
                        Next
                        If Not found Then
                            If maplayernodes Is Nothing Then
                                ' The XML node list is fetched once, on the first name that is not
                                ' in the cache.
                                maplayernodes = doc.DocumentElement.SelectNodes("MapLayers/Layer")
                            End If
                            For Each n As Object In maplayernodes
                                If RasMapperLib.Utilities.XML.StringAttribute(n, "Name", "") = maplayername Then
                                    Try
                                        Dim ml As Layer = Layer.LoadLayerNew(n)
                                        If ml IsNot Nothing Then list.Add(ml)
                                    Catch ex As Exception
                                    End Try
                                End If
                            Next
                        End If
                    Next
                End If
            End If
            _mapLayers.Clear()
            _mapLayers.AddRange(list)
        Else
            _mapLayers.Clear()
            For Each layer As Layer In SharedData.RasMapper.MapLayersGroup.Nodes
                If plotMapLayers IsNot Nothing AndAlso plotMapLayers.Contains(layer.Name) Then _mapLayers.Add(layer)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Reads the geometry's land cover and returns its source file, class names and Manning's n
    ''' values; True only when there is at least one name. RasMapFilename is set only when it is
    ''' empty, so an already loaded project's path is kept. manningsN is replaced only when names
    ''' exist.
    ''' </summary>
    Public Function GeometryLandCover(ByVal rasmapFilename As String, ByVal geometryHDFFilename As String, ByRef associatedLC As String, ByRef names() As String, ByRef manningsN() As Single) As Boolean
        Try
            associatedLC = ""
            If SharedData.RasMapFilename = "" Then SharedData.RasMapFilename = rasmapFilename
            Dim fgeom As RASGeometry = New RASGeometry(geometryHDFFilename)
            Dim fLC As LandCover = fgeom.LandCover
            If fLC Is Nothing Then Return False
            associatedLC = fLC.SourceFilename
            names = fLC.GetNames
            If names.Count <> 0 Then manningsN = fLC.GetManningsNs
            Return (names.Count > 0)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Dropping the cached bytes forces the next image request to redraw.
    ''' </summary>
    Public Sub MapLayersAndTerrainClearCache()
        _plotBytes = Nothing
    End Sub

    ''' <summary>
    ''' Draws terrain and map layers into a width by height image for the given extent and returns
    ''' its bytes. The cached bytes are reused when extent, size, terrain flag and layer list are
    ''' all unchanged. Returns False for an empty filename, a zero width or height, or any
    ''' exception.
    ''' </summary>
    Public Function MapLayersAndTerrainImage(ByRef rasmapFilename As String, ByRef geometryHDFFilename As String, ByRef minX As Double, ByRef maxX As Double, ByRef minY As Double, ByRef maxY As Double, ByRef width As Integer, ByRef height As Integer, ByRef plotTerrain As Boolean, ByRef mapLayerCount As Integer, ByRef plotMapLayers() As String, ByRef bytes() As Byte, ByRef errMessage As String) As Boolean
        Try
            If String.IsNullOrEmpty(rasmapFilename) Then Return False

            If width = 0 Or height = 0 Then Return False

            If _plot Is Nothing Then
                _plot = New Plot(New RasterM)
            End If

            ' check if something has changed
            Dim regenerate As Boolean
            ' Example: a second call with the same bounds, size and layers copies the cached bytes
            ' without drawing, while changing only plotTerrain causes a redraw.
            If _plotBytes Is Nothing Then
                regenerate = True
            ElseIf _plot.Raster.MinX <> minX OrElse _plot.Raster.MaxX <> maxX OrElse _plot.Raster.MinY <> minY OrElse _plot.Raster.MaxY <> maxY Then
                ' force recaching of terrain source
                regenerate = True
            ElseIf _plot.Raster.Cols <> width OrElse _plot.Raster.Rows <> height Then
                ' resizing so recache
                regenerate = True
            ElseIf _plotTerrain <> plotTerrain OrElse Not RasMapperLib.Utility.General.EqualStringArrays(_plotMapLayers, plotMapLayers) Then
                regenerate = True
            Else
                regenerate = False
            End If

            If regenerate Then

                ' A different rasmap file also refreshes the cached projection filename.
                If SharedData.RasMapFilename <> rasmapFilename Then
                    SharedData.RasMapFilename = rasmapFilename
                    SharedData.SRSFilename = GetSRSFromRasmapDoc(SharedData.RasMapDoc, rasmapFilename)
                End If

                ' The raster takes rows before columns, and the maximum before the minimum for
                ' each axis.
                _plot.Raster.Assign(height, width, maxX, minX, maxY, minY)
                _plot.Raster.EnsureBitmapSize(_plotBitmap)
                _plotTerrain = plotTerrain
                ' The requested layer list is copied, so later comparisons are not affected by
                ' changes to the caller's array.
                RasMapperLib.Utility.General.CopyStringArray(plotMapLayers, _plotMapLayers)

                EnsureMapLayers(plotMapLayers)

                ' The terrain is picked only when it is to be drawn, and its result message stays
                ' in errMessage.
                If _plotTerrain Then
                    GeometryTerrainAvailable(rasmapFilename, geometryHDFFilename, errMessage)
                End If

                Dim bmd As BitmapData
                Using g As Graphics = Graphics.FromImage(_plotBitmap)
                    g.Clear(Color.White)
                    If plotTerrain And _geometryTerrain IsNot Nothing Then
                        _geometryTerrain.PlotLayer(_plot, g)
                    End If

                    If _plotMapLayers IsNot Nothing Then

                        For i As Integer = _plotMapLayers.Count - 1 To 0 Step -1 'reverse order going up
                            For Each layer As Layer In _mapLayers
                                If layer.Name = _plotMapLayers(i) Then
                                    layer.PlotLayer(_plot, g)
                                    Exit For
                                End If
                            Next
                        Next
                    End If

                End Using

                bmd = RasMapperLib.Utility.Drawing.GetBitmapData(_plotBitmap) 'Creates a bitmap copy and frees up the locked image, so it can be replotted
                _plotBytes = RasMapperLib.Utility.Drawing.GetBitmapBytes(bmd)
                _plotBitmap.UnlockBits(bmd)

                ' Walks 4-byte groups starting at offset 3; where that byte is 0, the three bytes
                ' after it are set to 255. The bound Count - 3 keeps i + 3 inside the array: for 8
                ' bytes only i = 3 runs, touching bytes 4 to 6.
                For i As Integer = 3 To _plotBytes.Count - 3 Step 4
                    If _plotBytes(i) = 0 Then
                        _plotBytes(i + 1) = 255
                        _plotBytes(i + 2) = 255
                        _plotBytes(i + 3) = 255
                    End If
                Next
            End If

            'This is the data that is sent to the UI
            If bytes Is Nothing OrElse bytes.Count <> _plotBytes.Count Then
                ' The caller's array is resized only when its length differs, and Array.Resize
                ' creates the array when the caller passed Nothing.
                Array.Resize(bytes, _plotBytes.Count)
            End If

            Array.Copy(_plotBytes, bytes, _plotBytes.Count)

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region

#Region " Bitmap Bytes "

    ''' <summary>
    ''' Scales the image file to width by height in a 32-bit ARGB bitmap and returns its pixel
    ''' bytes; False when the file is missing or anything throws.
    ''' </summary>
    Public Function BitmapBytes(ByRef filename As String, ByRef width As Integer, ByRef height As Integer, ByRef bytes() As Byte, ByRef errMessage As String) As Boolean
        Try
            If File.Exists(filename) Then
                Using bmp As Bitmap = New Bitmap(width, height, PixelFormat.Format32bppArgb)
                    Using bmpInput As Bitmap = New Bitmap(filename)
                        Using g As Graphics = Graphics.FromImage(bmp)
                            g.DrawImage(bmpInput, 0, 0, width, height)
                        End Using
                    End Using
                    Dim bmd As BitmapData = RasMapperLib.Utility.Drawing.GetBitmapData(bmp) 'Creates a bitmap copy and frees up the locked image, so it can be replotted
                    bytes = RasMapperLib.Utility.Drawing.GetBitmapBytes(bmd)
                End Using

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region " Results.h5 Profiles and Cross Sections "

    ''' <summary>
    ''' Lists every structure in the results file's geometry with its river, reach, station and
    ''' connection, plus the names of its gate and culvert groups joined with "|", so {"Gate #1",
    ''' "Gate #2"} gives "Gate #1|Gate #2". A missing file or no structures leaves count at 0, and
    ''' exceptions are swallowed.
    ''' </summary>
    Public Sub ResultsStructures(ByVal hdfFilename As String, ByRef count As Integer, ByRef river() As String, ByRef reach() As String, ByRef rs() As String, ByRef connection() As String, ByRef gategroups() As String, ByRef culvertgroups() As String)
        count = 0
        Try
            If Not System.IO.File.Exists(hdfFilename) Then Exit Sub
            Dim results As RASResults = New RASResults(hdfFilename)

            Dim structures As StructureLayer = results.Geometry.Structures
            Dim gateLayer As GateGroupLayer = results.Geometry.GateGroups
            Dim culvertLayer As CulvertGroupLayer = results.Geometry.CulvertGroups

            count = structures.FeatureCount
            If count = 0 Then Exit Sub
            ReDim river(count - 1), reach(count - 1), rs(count - 1), connection(count - 1), gategroups(count - 1), culvertgroups(count - 1)
            For i As Integer = 0 To count - 1
                Dim ID As StructureIdentifier = results.Geometry.Structures.GetStructureIdentifier(i)
                river(i) = ID.River
                reach(i) = ID.Reach
                rs(i) = ID.RiverStation
                connection(i) = ID.Connection
                gategroups(i) = String.Join("|", gateLayer.FindGroupNames(ID))
                culvertgroups(i) = String.Join("|", culvertLayer.FindGroupNames(ID))
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Appends one variable to the three parallel lists, turning NaN into Single.MaxValue.
    ''' </summary>
    Private Sub AddTypeNameVar(ByVal vt As String, ByVal vn As String, ByVal vv As Single, ByVal varTypes As List(Of String), ByVal varNames As List(Of String), ByVal varValues As List(Of Single))
        varTypes.Add(vt)
        varNames.Add(vn)
        If System.Single.IsNaN(vv) Then vv = System.Single.MaxValue
        varValues.Add(vv)
    End Sub

    ''' <summary>
    ''' Returns the values of every structure, breach, weir, gate group and culvert group variable
    ''' at the named output profile, together with fixed group properties. Each time series is
    ''' indexed by the profile's position in the DSS hydrograph output time names, so the profile
    ''' name must match exactly; otherwise False comes back.
    ''' </summary>
    Public Function ResultsStructureOutput(ByVal hdfFilename As String, ByVal profileName As String, ByVal river As String, ByVal reach As String, ByVal rs As String, ByVal connection As String, ByVal gatename As String, ByVal culvertname As String, ByRef VariableCount As Integer, ByRef VariableType() As String, ByRef VariableName() As String, ByRef VariableValue() As Single) As Boolean
        VariableCount = 0
        Try
            If _RTS Is Nothing Then _RTS = New ResultsTimeSeries
            _RTS.EnsureCurrentTimeSeries(hdfFilename, river, reach, rs, connection, gatename, culvertname)
            Dim geom As RASGeometry = _RTS.Result.Geometry
            Dim PI As Integer = _RTS.Result.DSSHydrographOutputTimes.ProfileNames.IndexOf(profileName)
            If PI = -1 Then Return False
            Dim varTypes As List(Of String) = New List(Of String)
            Dim varNames As List(Of String) = New List(Of String)
            Dim varValues As List(Of Single) = New List(Of Single)

            If _RTS.StructureTS IsNot Nothing Then
                For Each varTS As TimeSeriesVariable In _RTS.StructureTS
                    AddTypeNameVar("Structure", varTS.VariableName, varTS.TimeSeries(PI), varTypes, varNames, varValues)
                Next
            End If

            If _RTS.BreachTS IsNot Nothing Then
                For Each varTS As TimeSeriesVariable In _RTS.BreachTS
                    AddTypeNameVar("Breach", varTS.VariableName, varTS.TimeSeries(PI), varTypes, varNames, varValues)
                Next
            End If

            If _RTS.WeirTS IsNot Nothing Then
                For Each varTS As TimeSeriesVariable In _RTS.WeirTS
                    ' Weir variables are labelled "Structure", like the structure series.
                    AddTypeNameVar("Structure", varTS.VariableName, varTS.TimeSeries(PI), varTypes, varNames, varValues)
                Next
            End If

            If _RTS.GateGroupTS IsNot Nothing Then
                For Each varTS As TimeSeriesVariable In _RTS.GateGroupTS
                    AddTypeNameVar("Gate Group", varTS.VariableName, varTS.TimeSeries(PI), varTypes, varNames, varValues)
                Next

                Dim openings As List(Of Integer) = geom.GateOpenings.FindAllElementsWithinGroup(_RTS.GateIdent)
                ' Gate groups add the number of openings, the invert and the weir coefficient
                ' after their time series.
                AddTypeNameVar("Gate Group", "Openings", openings.Count, varTypes, varNames, varValues)
                AddTypeNameVar("Gate Group", "Invert", _RTS.GateGroups.GetInvert(_RTS.GID), varTypes, varNames, varValues)
                AddTypeNameVar("Gate Group", "Weir Coef", _RTS.GateGroups.GetWeirCoef(_RTS.GID), varTypes, varNames, varValues)
            End If

            If _RTS.CulvertGroupTS IsNot Nothing Then
                For Each varTS As TimeSeriesVariable In _RTS.CulvertGroupTS
                    AddTypeNameVar("Culvert Group", varTS.VariableName, varTS.TimeSeries(PI), varTypes, varNames, varValues)
                Next

                Dim barrels As List(Of Integer) = geom.CulvertBarrels.FindAllElementsWithinGroup(_RTS.CulvertIdent)
                ' Culvert groups add the barrel count, depth blocked, length and both inverts.
                AddTypeNameVar("Culvert Group", "Barrels", barrels.Count, varTypes, varNames, varValues)
                AddTypeNameVar("Culvert Group", "Depth Blocked", _RTS.CulvertGroups.GetDepthBlocked(_RTS.CID), varTypes, varNames, varValues)
                AddTypeNameVar("Culvert Group", "Length", _RTS.CulvertGroups.GetLength(_RTS.CID), varTypes, varNames, varValues)
                AddTypeNameVar("Culvert Group", "Invert US", _RTS.CulvertGroups.GetInvertUS(_RTS.CID), varTypes, varNames, varValues)
                AddTypeNameVar("Culvert Group", "Invert DS", _RTS.CulvertGroups.GetInvertDS(_RTS.CID), varTypes, varNames, varValues)
            End If

            ' The output arrays are replaced only when at least one variable was collected.
            VariableCount = varTypes.Count
            If VariableCount <> 0 Then
                VariableType = varTypes.ToArray
                VariableName = varNames.ToArray
                VariableValue = varValues.ToArray
            End If
            Return (VariableCount > 0)
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region " Polyline Intersection "

    ''' <summary>
    ''' Intersects the two polylines and returns the point plus the distance along each line before
    ''' and after it: an intersection 30 units along a 100-unit line A gives 30 before and 70 after.
    ''' With no intersection it returns False, with every output set to Double.MaxValue.
    ''' </summary>
    Public Function PolylineIntersection(ByRef ax() As Double, ByRef ay() As Double, ByRef bx() As Double, ByRef by() As Double, ByRef ptX As Double, ByRef ptY As Double, ByRef aDistanceBeforePt As Double, ByRef aDistanceAfterPt As Double, ByRef bDistanceBeforePt As Double, ByRef bDistanceAfterPt As Double) As Boolean
        Dim pl1 As Polyline = New Polyline(New PointMs(ax, ay))
        Dim pl2 As Polyline = New Polyline(New PointMs(bx, by))
        Dim inter As PointIntersect = pl1.GetLineIntersection(pl2)
        If inter IsNot Nothing Then
            ptX = inter.Point.X
            ptY = inter.Point.Y
            Dim ppola As PointMs = New PointMs
            Dim ppolb As PointMs = New PointMs
            pl1.PointsBeforePoP(inter.APointOnPolyline, ppola)
            pl2.PointsBeforePoP(inter.BPointOnPolyline, ppolb)
            aDistanceBeforePt = ppola.ComputeLength
            aDistanceAfterPt = pl1.Length - aDistanceBeforePt
            bDistanceBeforePt = ppolb.ComputeLength
            bDistanceAfterPt = pl2.Length - bDistanceBeforePt
            Return True
        Else
            ptX = Double.MaxValue
            ptY = Double.MaxValue
            aDistanceBeforePt = Double.MaxValue
            aDistanceAfterPt = Double.MaxValue
            bDistanceBeforePt = Double.MaxValue
            bDistanceAfterPt = Double.MaxValue
            Return False
        End If
    End Function

#End Region

#Region " Filter PolyLine "

    ''' <summary>
    ''' Filters the points in place using filterTol and returns the kept points in new arrays; y
    ''' must hold at least as many values as x, and any exception returns a count of 0.
    ''' </summary>
    Public Sub PolylineFilter(ByRef filterTol As Double, ByRef x() As Double, ByRef y() As Double, ByRef count As Integer, ByRef fx() As Double, ByRef fy() As Double)
        Try
            Dim PointMs As New PointMs(x.Count())
            For i As Integer = 0 To x.Count() - 1
                PointMs.Add(x(i), y(i))
            Next

            PointMs.FilterXY(filterTol)

            count = PointMs.Count
            ReDim fx(count - 1), fy(count - 1)
            For i As Integer = 0 To count - 1
                fx(i) = PointMs(i).X
                fy(i) = PointMs(i).Y
            Next

        Catch
            count = 0
        End Try
    End Sub

#End Region

#Region " Geometry Write Completed "

    ''' <summary>
    ''' Both checks pass straight through to the library's completion tests for the given file.
    ''' </summary>
    Public Function GeometryWriteCompleted(ByVal hdfFilename As String) As Boolean
        Return RASGeometry.GeometryFileComplete(hdfFilename)
    End Function

    Public Function PlanSimulationCompleted(ByVal hdfFilename As String) As Boolean
        Return RASResults.ComputeCompleted(hdfFilename)
    End Function


#End Region

#Region " Console Process "

    ''' <summary>
    ''' Searches the registered pairs by process ID; returns Nothing when none matches or the search
    ''' throws.
    ''' </summary>
    Private Function FindConsoleProcess(ByVal processID As Integer) As Process
        Try
            If _consoleProcesses Is Nothing Then Return Nothing
            For Each fConsoleProcess As KeyValuePair(Of Integer, Process) In _consoleProcesses
                If fConsoleProcess.Key = processID Then Return fConsoleProcess.Value
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Starts the executable hidden, with all three standard streams redirected, and registers it
    ''' under its process ID. One background worker relays standard output and another relays
    ''' standard error, so neither pipe is left unread while the other fills. Returns the process
    ''' ID, or 0 after sending an error to the host windows when the file does not exist.
    ''' </summary>
    Public Function ConsoleProcessExecute(ByVal exeFilename As String, ByVal arguments As String, ByVal processDonehWnd As Int32, _
                ByVal messageshWnd As Int32, ByVal messagesFonthWnd As Int32, ByRef txtName() As String, ByRef txthWnd() As Int32) As Int32

        If File.Exists(exeFilename) Then
            'A done window of -42 runs the process quietly and waits for it to exit
            Dim isQuietProcess As Boolean = False

            ' CONSOLE PROCESS ENGINE
            Dim cps As ConsoleProcessStruct = New ConsoleProcessStruct()
            cps.exeFilename = exeFilename

            If processDonehWnd = -42 Then
                isQuietProcess = True
            Else
                ' In quiet mode, processDonehWnd stays at its default of 0.
                cps.processDonehWnd = processDonehWnd
            End If

            cps.messageshWnd = messageshWnd
            cps.messagesFonthWnd = messagesFonthWnd
            cps.txtDictionary = New Dictionary(Of String, Int32)

            ' Names are trimmed and lower-cased as keys, matching how output keys are normalised.
            ' A duplicate name, or one equal to "font" since that key is added next, makes
            ' Dictionary.Add throw.
            For txtIndex As Integer = 0 To txtName.Count - 1
                cps.txtDictionary.Add(txtName(txtIndex).Trim.ToLower, txthWnd(txtIndex))
            Next
            cps.txtDictionary.Add("font", messagesFonthWnd)

            Dim args As ProcessStartInfo = New ProcessStartInfo(exeFilename)
            args.Arguments = arguments
            ' Standard input is redirected so that ConsoleProcessStandaredInput can write to the
            ' process later.
            args.RedirectStandardInput = True
            args.RedirectStandardOutput = True
            args.RedirectStandardError = True
            args.CreateNoWindow = True
            args.UseShellExecute = False

            Dim fp As Process = New Process()
            fp.StartInfo = args
            fp.Start()
            cps.process = fp

            Dim bw As BackgroundWorker = New BackgroundWorker()
            AddHandler bw.DoWork, AddressOf ConsoleProcessDoWork
            AddHandler bw.RunWorkerCompleted, AddressOf ConsoleProcessRunWorkerCompleted
            ' The structure is boxed into each worker's argument, so both workers read the same
            ' process and handles set above.
            bw.RunWorkerAsync(cps)

            Dim bwErr As BackgroundWorker = New BackgroundWorker()
            AddHandler bwErr.DoWork, AddressOf ConsoleProcessStdErrDoWork
            bwErr.RunWorkerAsync(cps)

            If _consoleProcesses Is Nothing Then _consoleProcesses = New List(Of KeyValuePair(Of Integer, Process))
            ' The process is registered after both workers have started.
            _consoleProcesses.Add(New KeyValuePair(Of Integer, Process)(fp.Id, fp))
            If isQuietProcess Then
                ' In quiet mode the call blocks until the process exits.
                fp.WaitForExit()
            End If
            Return fp.Id
        Else
            ' The error text is framed by two font messages, "RED LARGE" before and " " after, the
            ' same sequence the standard-error worker sends.
            SendMessage(messagesFonthWnd, WM_SETTEXT, 0, "RED LARGE")
            SendMessage(messageshWnd, WM_SETTEXT, 0, "engine: '" & exeFilename & "' not found.")
            SendMessage(messagesFonthWnd, WM_SETTEXT, 0, " ")
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Holds everything both workers need: the process, the host window handles and the map from
    ''' output keys to text windows.
    ''' </summary>
    Private Structure ConsoleProcessStruct
        Public exeFilename As String '
        Public process As Process '                     hold process in double thread structure
        Public processDonehWnd As Int32 '              write to text, done message, finishing parameter
        Public messageshWnd As Int32 '                  write to console area, where process info (errors) dumped
        Public messagesFonthWnd As Int32 '              font to make red because error (see rtf box property)
        Public txtDictionary As Dictionary(Of String, Int32) ' link from name to window, if not command output is written
    End Structure

    ''' <summary>
    ''' Relays standard output line by line until the stream ends. A line containing "=" is split on
    ''' "|" into key=value statements: a known key sets its window's text to the value, and anything
    ''' else goes to the messages window. With a "progress" key registered,
    ''' "progress=45|status=Running" sends "45" to that window and "status=Running" to the messages
    ''' window.
    ''' </summary>
    Private Sub ConsoleProcessDoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim cps As ConsoleProcessStruct = CType(e.Argument, ConsoleProcessStruct)
        Dim fp As Process = cps.process
        Dim txtDictionary = cps.txtDictionary

        Dim processMessageshWnd As Integer = cps.messageshWnd

        While Not fp.StandardOutput.EndOfStream
            Dim stdOutLine = fp.StandardOutput.ReadLine()
            If InStr(stdOutLine, "=") Then
                Dim stmts() As String = stdOutLine.Split(New Char() {"|"c})
                For Each stmt As String In stmts
                    Dim eq As Integer = stmt.IndexOf("=")
                    ' eq > 0 requires a non-empty key, so a statement such as "=abc" goes whole to
                    ' the messages window.
                    If eq > 0 Then
                        Dim key As String = stmt.Substring(0, eq).Trim.ToLower
                        Dim value As String = stmt.Substring(eq + 1)
                        If txtDictionary.ContainsKey(key) Then  ' contains a known substitution
                            SendMessage(txtDictionary(key), WM_SETTEXT, 0, value)
                        Else
                            SendMessage(processMessageshWnd, WM_SETTEXT, 0, stmt)
                        End If
                    Else
                        SendMessage(processMessageshWnd, WM_SETTEXT, 0, stmt)
                    End If
                Next
            Else
                SendMessage(processMessageshWnd, WM_SETTEXT, 0, stdOutLine)
            End If
        End While

        'Write process done information to the done window
        Dim fname As String = Path.GetFileName(cps.exeFilename)
        ' Once output ends, the done window gets the executable's file name and exit code, for
        ' example "engine.exe Exit Code = 0".
        SendMessage(cps.processDonehWnd, WM_SETTEXT, 0, fname & " Exit Code = " & fp.ExitCode.ToString)

        e.Result = fp.ExitCode
    End Sub

    ''' <summary>
    ''' Each error line is sent between the "RED LARGE" and " " font messages, so the host can show
    ''' it highlighted.
    ''' </summary>
    Private Sub ConsoleProcessStdErrDoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim cps As ConsoleProcessStruct = CType(e.Argument, ConsoleProcessStruct)
        Dim fp As Process = cps.process

        Dim processMessageshWnd As Integer = cps.messageshWnd
        Dim processMessagesFonthWnd As Integer = cps.messagesFonthWnd

        While Not fp.StandardError.EndOfStream
            Dim errLine As String = fp.StandardError.ReadLine()
            SendMessage(processMessagesFonthWnd, WM_SETTEXT, 0, "RED LARGE")
            SendMessage(processMessageshWnd, WM_SETTEXT, 0, errLine)
            SendMessage(processMessagesFonthWnd, WM_SETTEXT, 0, " ")
        End While
    End Sub

    ''' <summary>
    ''' Compares each registered key with the worker's result and removes only the first match;
    ''' Return ends the loop right after RemoveAt, so the shifted indexes are never visited.
    ''' </summary>
    Private Sub ConsoleProcessRunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        'exit code
        For i As Integer = 0 To _consoleProcesses.Count - 1
            If _consoleProcesses(i).Key = CDbl(e.Result.ToString) Then
                _consoleProcesses.RemoveAt(i)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes one line to the process's standard input; an unknown ID does nothing.
    ''' </summary>
    Public Sub ConsoleProcessStandaredInput(ByVal processID As Integer, ByVal message As String)
        Dim fp As Process = FindConsoleProcess(processID)
        If fp Is Nothing Then Exit Sub
        fp.StandardInput.WriteLine(message)
    End Sub

    ''' <summary>
    ''' Reports the outcome as text; an unknown ID or an already exited process is reported without
    ''' any kill attempt.
    ''' </summary>
    Public Function ConsoleProcessKill(ByVal processID As Integer) As String

        Dim fp As Process = FindConsoleProcess(processID)

        If fp Is Nothing Then
            Return "Unable to find processID:" & processID.ToString
        ElseIf fp.HasExited Then
            Return "Process already exited"
        End If

        Dim pn As String = fp.ProcessName
        Try
            fp.Kill()
            Return "Process: " & pn & " killed."
        Catch ex As Exception
            Return "Error killing process:" & pn
        End Try
    End Function

    ''' <summary>
    ''' Suspends every thread of the process with the given ID. The loop stops at the first thread
    ''' that OpenThread cannot open and still returns the "suspended" text. An unknown ID returns
    ''' the not-found text with an empty name.
    ''' </summary>
    Public Function ConsoleProcessSuspend(ByVal processID As Integer) As String
        Dim fp As Process = FindConsoleProcess(processID)
        Dim pn As String = ""
        If fp IsNot Nothing Then pn = fp.ProcessName

        If fp IsNot Nothing Then
            Try
                For Each t As ProcessThread In fp.Threads
                    Dim pOpenThread As IntPtr = OpenThread(ThreadAccess.SUSPEND_RESUME, False, CUInt(t.Id))
                    If pOpenThread = IntPtr.Zero Then Exit For
                    SuspendThread(pOpenThread)
                Next
                Return "Process: " & pn & " suspended."
            Catch ex As Exception
                Return "Error suspended process:" & pn
            End Try
        End If
        Return "Unable to find process:" & pn
    End Function

    ''' <summary>
    ''' Resumes each thread once, so one call undoes one earlier suspend; the same
    ''' stop-at-first-failure rule applies.
    ''' </summary>
    Public Function ConsoleProcessResume(ByVal processID As Integer) As String
        Dim fp As Process = FindConsoleProcess(processID)
        Dim pn As String = ""
        If fp IsNot Nothing Then pn = fp.ProcessName

        If fp IsNot Nothing Then
            Try
                For Each t As ProcessThread In fp.Threads
                    Dim pOpenThread As IntPtr = OpenThread(ThreadAccess.SUSPEND_RESUME, False, CUInt(t.Id))
                    If pOpenThread = IntPtr.Zero Then Exit For
                    ResumeThread(pOpenThread)
                Next
                Return "Process: " & pn & " resumed."
            Catch ex As Exception
                Return "Error resuming process:" & pn
            End Try
        End If
        Return "Unable to find process:" & pn
    End Function

#End Region

#Region " Structures Output Geometry "

    ''' <summary>
    ''' Returns the library's representative nearest-neighbour distance for the points, or
    ''' Double.MaxValue when that distance is NaN.
    ''' </summary>
    Public Function EstimateCellSpacing(ByRef X() As Double, ByRef Y() As Double) As Double
        Dim estimateDX As New PointMs(X, Y)
        'Note that this only works on evenly spaced grids
        Dim estimateDXValue = estimateDX.NearestNeighborRepresentativeAverageDistance()
        If Double.IsNaN(estimateDXValue) Then
            estimateDXValue = Double.MaxValue
        End If
        Return estimateDXValue
    End Function

#End Region

#Region " Unsteady Sediment Time Series "
    ''' <summary>
    ''' Loads the results file and opens a sediment plot rooted in that file's folder, with no river
    ''' stations preselected; any failure shows a message box.
    ''' </summary>
    Public Sub ShowUnsteadySedimentTimeSeries(resultsFilename As String)
        Try
            Dim results As RASResults = New RASResults(resultsFilename)
            Dim streamDirectory As String = Path.GetDirectoryName(resultsFilename)
            Dim frmSediment As SedimentPlot = New SedimentPlot(streamDirectory)
            Dim fRiverStations As List(Of Integer) = Nothing
            frmSediment.ShowSedimentPlot(results, fRiverStations)
        Catch
            MsgBox("Error loading sediment plot")
        End Try
    End Sub
#End Region

#Region " Uncertainty Analysis "

    ''' <summary>
    ''' Summarises an uncertainty run into the plan's HDF file. Runs live in numbered folders under
    ''' "&lt;plan folder&gt;\&lt;planTitle&gt;\Uncertainty Analysis": plan "C:\M\Proj.p01" with
    ''' title "Base" reads "C:\M\Base\Uncertainty Analysis\0\Run0.p01.hdf", then folder 1, and so
    ''' on. The scan stops at the first missing folder, so a gap in the numbering ends it, and a
    ''' folder without its run file is skipped.
    ''' </summary>
    Public Sub UncertaintySummarize(planFilename As String, planTitle As String)
        Dim planFilepath As String = Path.Combine(Path.GetDirectoryName(planFilename), planTitle)
        Dim planFiletype As String = Path.GetExtension(planFilename)

        Dim uncParentfolder As String = Path.Combine(planFilepath, "Uncertainty Analysis")

        Dim i As Integer = 0
        Dim iDirectory As String
        Dim iExists As Boolean
        Using rh5 As H5Writer = New H5Writer(planFilename & ".hdf")
            Dim rname As String = "Results/Unsteady"
            ' The plan's unsteady results group is deleted before the summary is written.
            If rh5.ExistsAsGroup(rname) Then rh5.Delete(rname)


            ' The width of a summary row is the first dimension of the cross-section lengths
            ' dataset, which is the number of cross sections.
            Dim nsXSPT As Integer = rh5.GetDatasetDimensions("Geometry/Cross Sections/Lengths")(0)
            Dim uncrname As String = "Results/Uncertainty Analysis" & "/Cross Sections"
            If Not rh5.ExistsAsDataset(uncrname) Then rh5.CreateGroup(uncrname)
            rh5.Create2dExtendibleDataset(uncrname, GetType(Single), 1, nsXSPT)

            ' From each run, only the first row of this maximum water surface dataset is read and
            ' appended as one summary row.
            Dim rdset As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Water Surface"


            Do
                iDirectory = Path.Combine(uncParentfolder, Format(i))
                iExists = Directory.Exists(iDirectory)
                If iExists Then
                    Dim runTPlanFn As String = Path.Combine(iDirectory, "Run" & Format(i) & planFiletype & ".hdf")
                    If File.Exists(runTPlanFn) Then

                        Dim data0(,) As Single = Nothing
                        Using rh5i As H5Reader = New H5Reader(runTPlanFn)
                            If rh5i.ExistsAsDataset(rdset) Then
                                rh5i.ReadRows(rdset, 0, 1, data0)
                            End If
                        End Using

                        'Write to uncertainty summary HDF File
                        rh5.AddRows(uncrname, data0, Integer.MinValue)
                    End If
                End If
                i = i + 1
            Loop Until Not iExists

        End Using


    End Sub

#End Region

#Region " WQ File Interface "

    ''' <summary>
    ''' Counts profiles as whole offsets in the file measured from firstOutputPos, with 4 bytes
    ''' added back: length 1096, firstOutputPos 100 and profileOffset 50 give (1096 - 100 + 4) \ 50
    ''' = 20.
    ''' </summary>
    Public Function WQFile_Profiles(filename As String, firstOutputPos As Integer, profileOffset As Integer) As Integer
        ' Profile starts at 1
        Dim fi As FileInfo = New FileInfo(filename)
        Return ((fi.Length - firstOutputPos + 4) \ profileOffset)
    End Function

    Public Function WQFile_SimTime(filename As String, firstOutputPos As Integer, profileOffset As Integer, profile As Integer) As Double
        ' Profile starts at 1
        Dim b(7) As Byte

        Using fs As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read)
            ' The read starts at firstOutputPos - 4 + (profile - 1) * profileOffset, so with
            ' firstOutputPos 100 and offset 50, profile 1 reads at 96 and profile 3 at 196. CLng
            ' keeps the product from overflowing Integer in large files.
            fs.Position = firstOutputPos - 3 + CLng(profile - 1) * profileOffset - 1
            fs.Read(b, 0, b.Count)
        End Using

        ' The 8 bytes are read as a Double in the machine's byte order.
        Return BitConverter.ToDouble(b, 0)

    End Function

    ''' <summary>
    ''' Uses the same positions as WQFile_SimTime with profile = p + 1; simTime must already hold
    ''' profileCount entries.
    ''' </summary>
    Public Sub WQFile_SimTimes(filename As String, firstOutputPos As Integer, profileOffset As Integer, profileCount As Integer, ByRef simTime() As Double)
        Dim b(7) As Byte

        Using fs As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read)
            For p As Integer = 0 To profileCount - 1
                fs.Position = firstOutputPos - 3 + CLng(p) * profileOffset - 1
                fs.Read(b, 0, b.Count)
                simTime(p) = BitConverter.ToDouble(b, 0)
            Next
        End Using
    End Sub

#End Region

#Region " Vector File Data "

    ''' <summary>
    ''' Reads a shapefile's attribute table and point coordinates into flat arrays; other extensions
    ''' and missing files return featureCount 0. Attributes become strings: DBNull gives "", String
    ''' columns are cast, and other columns use ToString.
    ''' </summary>
    Public Sub VectorFileData(ByRef filename As String, ByRef featureCount As Int32, ByRef featureStartIndex() As Int32, ByRef featurePointCount() As Int32, ByRef x() As Double, ByRef y() As Double, ByRef AttributesColumns() As String, ByRef featureAttributes(,) As String)
        featureCount = 0

        If File.Exists(filename) Then

            'Make a feature layer out of the vector file, to read the raw features.
            Dim fvl As FeatureLayer

            If Path.GetExtension(filename).ToLower = ".shp" Then
                fvl = ShapefileStorage.LoadFeatureLayerShell(filename)
            Else
                fvl = Nothing
                'no other feature class yet defined.
            End If


            If fvl IsNot Nothing Then
                featureCount = fvl.FeatureCount()

                Dim i As Integer
                If featureCount <> 0 Then
                    Dim feats As DataTable = fvl.FeatureTable
                    ReDim AttributesColumns(feats.Columns.Count - 1)

                    For icolumns As Integer = 0 To feats.Columns.Count - 1
                        AttributesColumns(icolumns) = feats.Columns(icolumns).ColumnName
                    Next icolumns

                    ReDim featureAttributes(featureCount - 1, feats.Columns.Count - 1)

                    Dim iRow As System.Data.DataRow
                    For irows As Integer = 0 To featureCount - 1
                        iRow = feats.Rows(irows)
                        For icolumns As Integer = 0 To feats.Columns.Count - 1
                            If TypeOf iRow.Item(icolumns) Is System.DBNull Then
                                featureAttributes(irows, icolumns) = ""
                            ElseIf feats.Columns(icolumns).DataType Is GetType(System.String) Then
                                featureAttributes(irows, icolumns) = CType(iRow.Item(icolumns), String)
                            Else
                                featureAttributes(irows, icolumns) = iRow.Item(icolumns).ToString()
                            End If
                        Next icolumns
                    Next irows


                    Dim feat As RasMapperLib.Feature

                    'Count the number of points first
                    Dim numPts As Integer = 0
                    ' Only Point and Points features contribute coordinates: a Point counts one,
                    ' and a Points feature counts all its points.
                    For i = 0 To featureCount - 1 Step 1
                        feat = fvl.Feature(i)
                        If TypeOf feat Is Point Then
                            numPts += 1
                        ElseIf TypeOf feat Is Points Then
                            numPts += CType(feat, Points).Count
                        End If
                    Next i

                    ' result points are now properly allocated
                    If numPts = 0 Then Exit Sub
                    ' Reached only when some point exists. A table with no Point or Points
                    ' features exits just before this, with the attribute arrays filled but the
                    ' coordinate arrays left as passed.
                    ReDim featureStartIndex(featureCount - 1), featurePointCount(featureCount - 1), x(numPts - 1), y(numPts - 1)

                    ' sort and store results points
                    numPts = 0
                    ' Features of other types keep a start and count of 0: a Point, a Points
                    ' feature with 3 points and a polyline give starts {0, 1, 0} and counts {1, 3,
                    ' 0}.
                    For i = 0 To featureCount - 1 Step 1
                        feat = fvl.Feature(i)
                        If TypeOf feat Is Point Then
                            featureStartIndex(i) = numPts
                            featurePointCount(i) = 1
                            x(numPts) = CType(feat, Point).X
                            y(numPts) = CType(feat, Point).Y
                            numPts += 1

                        ElseIf TypeOf feat Is Points Then
                            Dim fpts As Points = CType(feat, Points)
                            featureStartIndex(i) = numPts
                            featurePointCount(i) = fpts.Count
                            For ii As Integer = 0 To fpts.Count - 1
                                x(numPts) = fpts.PointM(ii).X
                                y(numPts) = fpts.PointM(ii).Y
                                numPts += 1
                            Next
                        End If
                    Next i
                End If
            End If
        End If
    End Sub

#End Region

End Class
