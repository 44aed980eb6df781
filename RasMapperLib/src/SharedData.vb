' Holds process-wide state for the mapper library as shared members of one class. This includes
' the unit system and display precision, pen, brush and font settings, saved folders, the
' projection file, and per-mesh and per-results caches. A shared constructor sets up GDAL before
' any member is used. Commands go to a host window as Win32 WM_SETTEXT text, with the command name
' and arguments separated by carriage returns. Status, highlight and zoom requests go to the
' RasMapper instance, or to the console when it is Nothing. Paired XML save and load methods keep
' global settings in My.Settings and project settings in a caller's document, and ResetParameters
' clears per-project state between projects.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports RasMapperLib.Utility
Imports RasMapperLib.Mesh
Imports Geospatial.GDALAssist
Imports Geospatial.GDALAssist.Vector

''' <summary>
''' State here lives for the whole process: a change made through one caller is seen by every other
''' caller until it is reassigned or reset.
''' </summary>
Public Class SharedData

#Region "Constants"
    ''' <summary>
    ''' We were using 0.0001 because that is pretty small in Feet or Meters
    ''' </summary>
    Public Const EpsilonDouble As Double = 0.000000000000001
    ''' <summary>
    ''' Tolerance for Single comparisons. It is much larger than EpsilonDouble because a Single
    ''' holds only about seven significant digits.
    ''' </summary>
    Public Const EpsilonSingle As Single = 0.000001

    ''' <summary>
    ''' Value of earth gravity in USCustomary units
    ''' </summary>
    Public Const GravityUSC As Single = 32.174

    ''' <summary>
    ''' Value of earth gravity in SI units
    ''' </summary>
    Public Const GravitySI As Single = 9.80665


#End Region

#Region "HDF File Metadata Values"


    ''' <summary>
    ''' Attribute in an HDF file that declares what the file is all about.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const sFileType As String = "File Type"

    ''' <summary>
    ''' File Type Value for landuse hdf files
    ''' </summary>
    ''' <remarks></remarks>
    Public Const sHecLandCover As String = "HEC Land Cover"

    ''' <summary>
    ''' File Type Value for Terrain hdf files
    ''' </summary>
    ''' <remarks></remarks>
    Public Const sHecTerrain As String = "HEC Terrain"

    ''' <summary>
    ''' File Type Value for Geometric Definition hdf files
    ''' </summary>
    Public Const sHecRasGeometry As String = "HEC-RAS Geometry"

    ''' <summary>
    ''' File Type Value for Flow/Results hdf files
    ''' </summary>
    Public Const sHecRasResults As String = "HEC-RAS Results"

#End Region

#Region "Default Values"

#Region "Symbolology"
    ''' <summary>
    ''' Color is a structure, so these two fields hold their own values. The pens and brushes below
    ''' refer to the objects DefaultSettings exposes until XMLLoad_GlobalGeneralSettings assigns
    ''' loaded ones.
    ''' </summary>
    Public Shared SelectedColor As Color = DefaultSettings.Symbologies.SelectedColor
    Public Shared ActionColor As Color = DefaultSettings.Symbologies.ActionColor
    Public Shared ZoomPen As Pen = DefaultSettings.Symbologies.ZoomPen
    Public Shared ZoomFill As SolidBrush = DefaultSettings.Symbologies.ZoomFill
    Public Shared MeasurePen As Pen = DefaultSettings.Symbologies.MeasurePen
#End Region

#Region "Vertical Separation Settings"
    ''' <summary>
    ''' GetOutputDecimalPlacesStringFormat turns this into a format string, so 2 gives "F2". On
    ''' load, a stored value replaces it only when it is zero or more.
    ''' </summary>
    Public Shared OutputDecimalPlaces As Integer = 2
#End Region

#Region "MapCtrlBase Rendering Settings"

    ''' <summary>
    ''' Pick distances for the editing tools. XMLLoad_EditorSettings accepts only positive stored
    ''' values and keeps these defaults otherwise.
    ''' </summary>
    Public Shared NearPointTolerance As Integer = 5
    Public Shared NearSegmentTolerance As Integer = 15
#End Region

#End Region

#Region "Units"


    Public Enum EnumUnits
        USCustomary
        SIUnits
    End Enum

    Public Enum EnumRSUnits
        Feet
        Miles
        Meters
        Kilometers
    End Enum

    ''' <summary>
    ''' Project unit system. The unit-label properties, Gravity, RSConversionFactor() and the
    ''' TrySetRSUnitsFromString fallback all read it, so it must hold the project's system before
    ''' any of them are used.
    ''' </summary>
    Public Shared Units As EnumUnits = EnumUnits.USCustomary

    ''' <summary>
    ''' Units for showing river stations, set apart from Units; RSConversionFactor maps horizontal
    ''' lengths into them.
    ''' </summary>
    Public Shared UnitsRiverStation As EnumRSUnits = EnumRSUnits.Feet
    ''' <summary>
    ''' The project settings pair saves and loads these precisions. On load, a missing or negative
    ''' horizontal or vertical value resets to 1 or 2, while a missing river-station value leaves
    ''' the current one in place.
    ''' </summary>
    Public Shared RiverStationDecimalPlaces As Integer = 0
    Public Shared HorizontalDecimalPlaces As Integer = 1
    Public Shared VerticalDecimalPlaces As Integer = 2


#End Region

#Region "RasMapper Layer specific Symbology"

    ' -- Edit Symbology
    Public Shared EditSymbology As Symbology = DefaultSettings.Symbologies.Edit

    ' Highlight Symbology
    Public Shared HighlightLineColor As Color = DefaultSettings.Symbologies.HighlightLineColor
    Public Shared HighlightLineWidthModifier As Single = DefaultSettings.Symbologies.HighlightLineWidthModifier
    Public Shared HighlightPointColor As Color = DefaultSettings.Symbologies.HighlightPointColor
    Public Shared HighlightPolygonBrush As SolidBrush = DefaultSettings.Symbologies.HighlightPolygonBrush
    ''' <summary>
    ''' Built once at type initialization from HighlightLineColor. Shared field initializers run in
    ''' textual order, so this line must stay below that field or it would get an empty color. A
    ''' later change to HighlightLineColor does not change this pen; only
    ''' XMLLoad_GlobalGeneralSettings replaces it.
    ''' </summary>
    Public Shared HighlightPen As New Pen(HighlightLineColor, 2)

#End Region

#Region "XSEditor specific Symbology"

    ''' <summary>
    ''' These three are new objects built from the default selected color, not from the
    ''' SelectedColor field, so they do not follow a later change to SelectedColor until
    ''' XMLLoad_GlobalGeneralSettings reassigns them. The fill uses alpha 64 out of 255 for a
    ''' translucent polygon.
    ''' </summary>
    Public Shared SelectedTextBrush As New System.Drawing.SolidBrush(DefaultSettings.Symbologies.SelectedColor)
    Public Shared SelectedPolyFillBrush As New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(64, DefaultSettings.Symbologies.SelectedColor))
    Public Shared SelectedPen As New System.Drawing.Pen(DefaultSettings.Symbologies.SelectedColor, 2)

    ''' <summary>
    ''' ReadOnly, and built at type initialization from the pen and fill brush above. When
    ''' XMLLoad_GlobalGeneralSettings later assigns new SelectedPen or SelectedPolyFillBrush
    ''' objects, this symbology keeps the original ones.
    ''' </summary>
    Public Shared ReadOnly SelectedSymbology As New Symbology(SelectedPen, SelectedPolyFillBrush, PointSymbol.DefaultCircle)
    Public Shared ReadOnly SelectedFont As New Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Point)
    Public Shared ReadOnly DrawLinePen As New Pen(Color.Magenta, 1)

#End Region

#Region "Fonts"

    ''' <summary>
    ''' The base font used for general user interface.  Default is "Microsoft Sans Serif", 8.25, regular
    ''' </summary>
    Public Shared ReadOnly BaseFont As Font = New Font("Microsoft Sans Serif", 8.25, FontStyle.Regular, GraphicsUnit.Point)

    ''' <summary>
    ''' BaseFont with regular style.
    ''' </summary>
    Public Shared ReadOnly RegularFont As Font = New Font(BaseFont, FontStyle.Regular)

    ''' <summary>
    ''' BaseFont with regular Bold.
    ''' </summary>
    Public Shared ReadOnly BoldFont As Font = New Font(BaseFont, FontStyle.Bold)

    ''' <summary>
    ''' BaseFont with regular Italic.
    ''' </summary>
    Public Shared ReadOnly ItalicFont As Font = New Font(BaseFont, FontStyle.Italic)
#End Region

#Region "RasMapperCom instance used for inter-process communication (IPC).  Origination from RasMapper. (RMC for shorthand)"
    ''' <summary>
    ''' Backing field for RasMapperCom. It stays Nothing until the getter first runs or a caller
    ''' assigns an instance.
    ''' </summary>
    Private Shared _rmc As RASMapperCom = Nothing

    ''' <summary>
    ''' Lazy getter: the first read creates a RASMapperCom, and later reads return that same
    ''' instance. Assigning Nothing makes the next read create a fresh one.
    ''' </summary>
    Public Shared Property RasMapperCom As RASMapperCom
        Get
            If _rmc Is Nothing Then
                _rmc = New RASMapperCom()
            End If
            Return _rmc
        End Get
        Set(value As RASMapperCom)
            _rmc = value
        End Set
    End Property
#End Region

#Region "Hijack  parameters"

    Public Shared DebugMode As Boolean = False
    ''' <summary>
    ''' Window handle of the host that receives WM_SETTEXT commands. Zero means no host, and every
    ''' send method checks it before sending.
    ''' </summary>
    Public Shared HWNDRas As Integer
    Public Shared RasMapper64PID As Integer
    Public Shared RasMapper64GUID As String
    Public Shared DebugEditingTools As Boolean = False
    Public Shared Allow64BitHijack As Boolean = True
    Public Shared StandAloneMode As Boolean = True
    Public Shared ListenForSourceFileChanges As Boolean = True
    Public Shared IsTestingUtility As Boolean = False

    ''' <summary>
    ''' Win32 SendMessage in its ANSI form. The string is marshalled as a by-reference VB string, so
    ''' the host receives it as the lParam text of WM_SETTEXT. SendMessage does not return until the
    ''' target window has handled the message, so the caller waits for the host.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, EntryPoint:="SendMessageA", ExactSpelling:=True, SetLastError:=True)>
    Private Shared Function SendMessage(ByVal hWnd As Int32, ByVal wMsg As Int32, ByVal wParam As Int32, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lParam As String) As Int32
    End Function

    ''' <summary>
    ''' Standard Win32 message code for setting a window's text; the command travels to the host as
    ''' that text.
    ''' </summary>
    Private Const WM_SETTEXT As Integer = &HC

    Public Shared ShowAllDoneDialog As Boolean = True
    Public Shared ZTrashValue As Integer = 0

    ''' <summary>
    ''' Reports the bitness of the running process, using the same test SetupGDAL uses to pick its
    ''' fallback GDAL folder.
    ''' </summary>
    Public Shared ReadOnly Property ArchitectureString As String
        Get
            If Environment.Is64BitProcess Then
                Return "x64"
            Else
                Return "x86"
            End If
        End Get
    End Property
#End Region

#Region "Communication with VB6"

    ''' <summary>
    ''' Sends msg as the text of the window given by hwnd. The send happens only when HWNDRas is
    ''' nonzero; otherwise a message box is shown instead.
    ''' </summary>
    Public Shared Sub NoteToSelf(hwnd As Integer, msg As String)
        If HWNDRas = 0 Then
            Windows.Forms.MessageBox.Show("Could not establish communication with ras.exe")
            Exit Sub
        End If
        SendMessage(hwnd, WM_SETTEXT, 0, msg)
    End Sub

    ''' <summary>
    ''' Command channel to the host: msg is a command name followed by carriage-return-separated
    ''' arguments. DisablePlotLayers is raised around the blocking send, so map replotting is held
    ''' off while the host handles the command, and it is lowered once the host returns.
    ''' </summary>
    Public Shared Sub SendMessageVB6(msg As String)
        If HWNDRas = 0 Then
            Windows.Forms.MessageBox.Show("Could not establish communication with ras.exe")
            Exit Sub
        End If
        If RasMapper IsNot Nothing Then RasMapper.DisablePlotLayers = True
        SendMessage(HWNDRas, WM_SETTEXT, 0, msg)
        If RasMapper IsNot Nothing Then RasMapper.DisablePlotLayers = False
    End Sub

    ''' <summary>
    ''' Same send as SendMessageVB6, but silent: with no host handle it does nothing, and any
    ''' exception during the send is swallowed. This lets shutdown paths such as
    ''' NotifyRasmapperClosing call it freely.
    ''' </summary>
    Public Shared Sub TrySendMessageVB6(msg As String)
        If HWNDRas <> 0 Then
            Try
                If RasMapper IsNot Nothing Then RasMapper.DisablePlotLayers = True
                SendMessage(HWNDRas, WM_SETTEXT, 0, msg)
                If RasMapper IsNot Nothing Then RasMapper.DisablePlotLayers = False
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Shared Sub GetHelp()
        SendMessageVB6("GetHelp")
    End Sub

    ''' <summary>
    ''' Proposes a free name, asks the user to confirm or edit it, and keeps asking while the answer
    ''' collides. Example: newName "New Geometry", with "New Geometry" and "New Geometry1" already
    ''' in gList, proposes "New Geometry2". The typed text is trimmed. Cancelling any dialog returns
    ''' an empty string. An all-blank entry also comes back empty, and callers treat that the same
    ''' as cancelling.
    ''' </summary>
    Private Shared Function GetUniqueGeometryName(newName As String, gList As HashSet(Of String), title As String) As String
        Dim geomName As String = ""
        Dim testName As String = newName
        Dim count As Integer = 0
        ' Appends 1, 2, and so on with no separator until the candidate is absent. The lookup uses
        ' the set's own comparer, so its case rules decide what counts as a collision.
        While gList.Contains(testName)
            count += 1
            testName = newName & count.ToString()
        End While

        Dim frm As New ShowGetInput()
        frm.Text = title
        frm.lblMessage.Text = "Enter a unique Name for the new Geometry:"
        frm.txtInput.Text = testName
        frm.ShowDialog()

        Dim cancelled As Boolean = False
        ' A False _result is handled as cancellation, and the function returns an empty string.
        If frm._result Then
            geomName = Trim(frm.txtInput.Text)
            ' Each retry opens a new dialog preloaded with the rejected name, fully selected so
            ' typing replaces it.
            While gList.Contains(geomName)
                Dim frmRetry As New ShowGetInput()
                frmRetry.Text = title
                frmRetry.lblMessage.Text = "Name already exists. Enter a UNIQUE Name for the new Geometry:"
                frmRetry.txtInput.Text = geomName
                frmRetry.txtInput.SelectAll()
                frmRetry.ShowDialog()
                If frmRetry._result Then
                    geomName = Trim(frmRetry.txtInput.Text)
                Else
                    cancelled = True
                End If
                If cancelled Then Return ""
            End While
        Else
            cancelled = True
            Return ""
        End If
        Return geomName
    End Function

    ''' <summary>
    ''' Asks for a unique name and, unless the user cancels, sends "RequestNewGeometry", a carriage
    ''' return and the name to the host.
    ''' </summary>
    Public Shared Sub NewGeometry(gList As HashSet(Of String))
        Dim geomName As String = GetUniqueGeometryName("New Geometry", gList, "New Geometry Data")
        If Not String.IsNullOrEmpty(geomName) Then
            SendMessageVB6("RequestNewGeometry" & vbCr & geomName)
        End If
    End Sub

    ''' <summary>
    ''' Sends the base geometry and the chosen copy name as two carriage-return-separated arguments;
    ''' nothing is sent when the name prompt is cancelled.
    ''' </summary>
    Public Shared Sub SaveGeometryAs(baseGeometry As String, gList As HashSet(Of String))
        Dim geomName As String = GetUniqueGeometryName("Geometry Copy", gList, "Save Data As")
        If Not String.IsNullOrEmpty(geomName) Then
            SendMessageVB6("SaveGeometryAs" & vbCr & baseGeometry & vbCr & geomName)
        End If
    End Sub

    ''' <summary>
    ''' The No button is the default, so pressing Enter by accident keeps the geometry. On Yes it
    ''' sends DeleteGeometry with fn as the argument and returns True; geomName appears only in the
    ''' prompt.
    ''' </summary>
    Public Shared Function DeleteGeometryPrompt(geomName As String, fn As String) As Boolean
        If Windows.Forms.MessageBox.Show("Are you sure you want to delete the Geometry named " & Environment.NewLine & geomName.InSingleQuotes() & " ?",
                                         "Delete Geometry", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation,
                                         MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            SendMessageVB6("DeleteGeometry" & vbCr & fn)
            Return True
        Else
            Return False
        End If
    End Function

    Private Function RemoveSpecialCharacters(textString As String) As String
        Dim specialChars As String = "!,@,#,$,%,^,&,*,(,),-,+,=,?,<,>,.,:,;,|,{,[,},},\,',`,~"
        textString = textString.Replace(",", "")
        For Each c As String In specialChars.Split(","c)
            textString = textString.Replace(Trim(c), "")
        Next
        Return textString
    End Function

    ''' <summary>
    ''' Forwards xmlText unchanged after the command name and a carriage return.
    ''' </summary>
    Public Shared Sub UpdateGeometry(xmlText As String)
        SendMessageVB6("UpdateGeometry" & vbCr & xmlText)
    End Sub

    ''' <summary>
    ''' Uses the silent send, so closing proceeds whether or not a host is attached.
    ''' </summary>
    Public Shared Sub NotifyRasmapperClosing()
        TrySendMessageVB6("RasMapperClosed")
    End Sub

#End Region


#Region "Miscellaneous Properties"
    ''' <summary>
    ''' The main window instance. Nothing means headless (see IsHeadless); the reporting, highlight
    ''' and zoom methods below then fall back to the console or do nothing.
    ''' </summary>
    Public Shared RasMapper As RASMapper = Nothing
    Public Shared RasMapperIsLoading As Boolean = False
    Public Shared RASMapperOptions As MapperOptions = Nothing
    ''' <summary>
    ''' May be null if property has not been set.
    ''' </summary>
    Private Shared _rasMapFilename As String = ""
    ''' <summary>
    ''' May be null.
    ''' </summary>
    Private Shared _rasMapDoc As System.Xml.XmlDocument = Nothing

#End Region

#Region "Utilities used for Hijack to copy and paste features among layers within RasMapper"
    ''' <summary>
    ''' Holds features copied between layers, along with the symbology and alpha they were copied
    ''' with.
    ''' </summary>
    Public Shared CopiedFeatures As New List(Of Feature)()
    Public Shared CopiedSymbology As Symbology
    Public Shared CopiedAlpha As Byte

#End Region

#Region "Max Points"
    ''' <summary>
    ''' Point limits for XS and LS lines. Loading accepts only values above 2 and otherwise restores
    ''' 450 and 1000.
    ''' </summary>
    Public Shared MaxNumberOfPointsOnXS As Integer = 450
    Public Shared MaxNumberOfPointsOnLS As Integer = 1000

#End Region


#Region "Spatial Reference and Projection Operations"

    ''' <summary>
    ''' Path of the project's projection file; an empty string means none is set. SRSProjection,
    ''' SRS_GDAL_CMS and HDFWriteSRS read it, and ResetParameters clears it.
    ''' </summary>
    Public Shared SRSFilename As String = ""
    Public Shared ToWGS84 As Boolean = False

#End Region

#Region "Properties that should be removed from SharedData"

#Region "The property is used, but there should not be a shared function"
    Public Shared MainThreadHook As System.Windows.Forms.Form


#End Region

#End Region

#Region "Initialization"

    ''' <summary>
    ''' Runs once, after the shared field initializers and before the first use of any shared
    ''' member, so GDAL is set up before anything here can need it.
    ''' </summary>
    Shared Sub New()
        SetupGDAL()
    End Sub

    ''' <summary>
    ''' Looks for the GDAL folder in order: beside the executable, then a fixed development folder
    ''' chosen by process bitness, then one more fixed folder. If none exists, or initialization
    ''' throws, the error is shown in a message box and written to standard error. Nothing is
    ''' rethrown, so the type still loads without GDAL.
    ''' </summary>
    Private Shared Sub SetupGDAL()
        Try
            ' Returns early when GDAL is already initialized, so GDAL is never set up twice in one
            ' process.
            If GDALSetup.IsInitialized Then Exit Sub

            'Assume that code is running from the calling exe's folder. 
            'But for unit testing, the calling exe's folder is the visual studio-built unit test folder
            'which doesn't contain "GDAL\bin" and "GDAL\share".
            Dim gdalpth As String = IO.Path.GetDirectoryName(Application.ExecutablePath)
            gdalpth = IO.Path.Combine(gdalpth, "GDAL")
            If Not IO.Directory.Exists(gdalpth) Then
                'for most development purposes, the hard-coded path below should be sufficient
                If Environment.Is64BitProcess Then
                    gdalpth = "C:\Programs\5.0.7 Development\Mapper64\GDAL"
                Else
                    gdalpth = "C:\Programs\5.0.7 Development\GDAL"
                End If
                If Not IO.Directory.Exists(gdalpth) Then
                    'last resort
                    gdalpth = "C:\RAS\Source 5.0.7 Development\GDAL"
                End If
            End If
            ' Only the final candidate needs checking here, because each earlier candidate was
            ' replaced when its folder was missing.
            If IO.Directory.Exists(gdalpth) Then
                GDALSetup.Initialize(gdalpth, True)
            Else
                Dim msg = "Error initializing the GDAL path variables. The 'GDAL' is not a sub folder to the " & Application.ExecutablePath & " program."
                Windows.Forms.MessageBox.Show(msg)
                General.ConsoleWriteLineToStdErr(msg)
            End If
        Catch ex As Exception
            Dim msg = "Error initializing the GDAL path variables. Please check HEC-RAS installation." & vbCr & vbCr & ex.Message & vbCr & vbCr & ex.StackTrace
            Windows.Forms.MessageBox.Show(msg)
            General.ConsoleWriteLineToStdErr(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Pass-through to GDALSetup, evaluated again on each read; GDALResampleLabels below does the
    ''' same for the labels.
    ''' </summary>
    Public Shared ReadOnly Property GDALResampleNames As String()
        Get
            Return GDALSetup.ResamplingMethodNames()
        End Get
    End Property

    Public Shared ReadOnly Property GDALResampleLabels As String()
        Get
            Return GDALSetup.ResamplingMethodLabels()
        End Get
    End Property


#End Region

#Region "Generally useful utilities"
    ''' <summary>
    ''' Clear all data that is expected to change between projects (committing the RAS project being worked on completely:
    ''' It DOES Not reset symbologies, or units, or fonts, or other crap like that that is used for EVERY computer and EVERY project.
    ''' It sets the Projection variable to Nothing
    ''' </summary>
    ''' <remarks>
    ''' Results Map and Chart 'RemoveSeries' would be handles in the RemoveProject() of the places that implements the IProjectParent interface.
    ''' </remarks>
    Public Shared Sub ResetParameters()
        ' Saved folders are cleared because they belong to one project: SaveCurrentSettingsToXML
        ' stores them relative to the project file. Clearing SRSFilename makes SRSProjection
        ' return Nothing on its next read, since an empty name never matches an existing file.
        _savedFolders.Clear()
        ClearAllCaches()
        SRSFilename = ""
        ToWGS84 = False
    End Sub

    ''' <summary>
    ''' Headless means no main window object has been assigned to RasMapper.
    ''' </summary>
    Public Shared Function IsHeadless() As Boolean
        Return RasMapper Is Nothing
    End Function

#End Region

#Region "RAS Map Rule Set"


    ''' <summary>
    ''' Stores the filename of the RASMapper file that contains the current state of our attachments and Rule Set.
    ''' </summary>
    Public Shared Property RasMapFilename As String
        Get
            Return _rasMapFilename
        End Get
        Set(ByVal value As String)
            ' The comparison ignores case, so assigning the same path with different casing
            ' neither stores the new text nor reloads the document. A changed path loads the XML
            ' at once when the file exists, and a missing file leaves RasMapDoc as Nothing. If
            ' Load throws, the exception leaves the setter after the filename has already been
            ' updated.
            If _rasMapFilename.ToLowerInvariant() <> value.ToLowerInvariant() Then
                _rasMapFilename = value

                If IO.File.Exists(_rasMapFilename) Then
                    _rasMapDoc = New Xml.XmlDocument()
                    _rasMapDoc.Load(_rasMapFilename)
                Else
                    _rasMapDoc = Nothing
                End If
            End If
        End Set
    End Property

    Public Shared ReadOnly Property BackupRasMapFilename As String
        Get
            ' Example: a project file "Project.rasmap" gives "Project.rasmap.backup" in the same
            ' folder.
            Return _rasMapFilename & ".backup"
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing if RasMapFilename not set or is not set to a valid file.
    ''' </summary>
    Public Shared ReadOnly Property RasMapFolder As String
        Get
            ' Directory part of RasMapFilename; GetUniqueFilename builds new file paths under it.
            Return IO.Path.GetDirectoryName(RasMapFilename)
        End Get
    End Property

    Public Shared ReadOnly Property RasMapDoc As System.Xml.XmlDocument
        Get
            ' This is the document the RasMapFilename setter loaded. It is not reloaded when the
            ' file changes on disk, only when the filename changes.
            Return _rasMapDoc
        End Get
    End Property

#End Region

#Region "GUI Update"
    Public Shared Sub QueueRedraw(node As Layer)
        ' Forwards the layer to the main window's tree-node redraw queue; ignored when headless.
        If RasMapper IsNot Nothing Then RasMapper.QueueRedrawTreeNode(node)
    End Sub

#End Region

#Region "MapCtrlBase  Convenience functions for messages and graphic selections"

    Public Shared Sub ReportMessage(text As String, Optional replacePreviousIfPossible As Boolean = False,
                                    Optional errorMessage As Boolean = False)
        ' Each carriage-return-separated line is reported on its own. With a main window, every
        ' line goes to the status area and errorMessage is ignored. Headless, error lines go to
        ' standard error and other lines to standard output.
        For Each s In text.Split(vbCr)
            If RasMapper IsNot Nothing Then
                RasMapper.StatusMessageAdd(s, replacePreviousIfPossible)
            Else
                If errorMessage Then
                    General.ConsoleWriteLineToStdErr(s)
                Else
                    Console.WriteLine(s)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Headless, each non-error line is wrapped between FONT=GREEN and FONT=BLACK marker lines on
    ''' standard output. With a main window it behaves exactly like ReportMessage.
    ''' </summary>
    Public Shared Sub ReportMessageGreen(text As String, Optional replacePreviousIfPossible As Boolean = False,
                                    Optional errorMessage As Boolean = False)
        For Each s In text.Split(vbCr)
            If RasMapper IsNot Nothing Then
                RasMapper.StatusMessageAdd(s, replacePreviousIfPossible)
            Else
                If errorMessage Then
                    General.ConsoleWriteLineToStdErr(s)
                Else
                    Console.WriteLine("FONT=GREEN")
                    Console.WriteLine(s)
                    Console.WriteLine("FONT=BLACK")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Return an anonymous function that can be used for a status of a long operation.
    ''' </summary>
    ''' <param name="text">Text used in start of header (e.g. text is "Calculating:", reports "Calculating:[ 27%]")</param>
    ''' <returns></returns>
    Public Shared Function GetProgressReporter(text As String) As Action(Of Integer)
        ' Pads the percentage to three characters: 27 gives "Calculating:[ 27%]", 5 gives
        ' "Calculating:[  5%]" and 100 gives "Calculating:[100%]". replacePreviousIfPossible is
        ' True, so successive updates can overwrite one status line.
        Return Sub(val As Integer)
                   ReportMessage(text & "[ " & String.Format("{0,3}", val) & "%]", True)
               End Sub
    End Function

    ''' <summary>
    ''' Replaces the graphics on show with every element of the nested lists, then forces a replot;
    ''' headless calls do nothing.
    ''' </summary>
    Public Shared Sub RASMapperHighlight(Of T As IGraphic)(elements As List(Of List(Of T)))
        If RasMapper IsNot Nothing Then
            RasMapper.ClearGraphicElements()
            For Each l In elements
                For Each pt In l
                    RasMapper.AddGraphicElement(pt)
                Next
            Next
            RasMapper.RefreshPlot(True)
        End If
    End Sub

    ''' <summary>
    ''' Flat-list form of the same replace-then-replot sequence.
    ''' </summary>
    Public Shared Sub RASMapperHighlight(Of T As IGraphic)(elements As List(Of T))
        If RasMapper IsNot Nothing Then
            RasMapper.ClearGraphicElements()
            For Each e As IGraphic In elements
                RasMapper.AddGraphicElement(e)
            Next
            RasMapper.RefreshPlot(True)
        End If
    End Sub

    ''' <summary>
    ''' Single-element form: clears the previous graphics first, so only this element stays
    ''' highlighted.
    ''' </summary>
    Public Shared Sub RASMapperHighlight(element As IGraphic)
        If RasMapper IsNot Nothing Then
            RasMapper.ClearGraphicElements()
            RasMapper.AddGraphicElement(element)
            RasMapper.RefreshPlot(True)
        End If
    End Sub


    ''' <summary>
    ''' Converts any IExtent to an Extent, applies Ratio(ratio) and replots to the result. An extent
    ''' with null values is ignored. The default ratio of 1 is passed straight to Ratio.
    ''' </summary>
    Public Shared Sub RASMapperZoom(Of T As IExtent)(iExt As T, Optional ratio As Integer = 1)
        If RasMapper IsNot Nothing AndAlso iExt IsNot Nothing Then
            Dim ext As New Extent(iExt)
            ext = ext.Ratio(ratio)
            If Not ext.HasNullValues() Then
                If RasMapper IsNot Nothing Then RasMapper.PlotLayers(ext)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Builds the union step by step: each pass makes an Extent from the running union and the next
    ''' extent, with the first pass starting from Nothing. A single point, or features along one
    ''' axis, leave a zero width or height, which ExpandToMaxDimension widens. The zoom runs only
    ''' when both sides end up positive.
    ''' </summary>
    Public Shared Sub RASMapperZoom(Of T As IExtent)(iExts As List(Of T), Optional ratio As Integer = 1)
        If RasMapper IsNot Nothing AndAlso Not iExts.IsNullOrEmpty Then
            Dim ext As Extent = Nothing
            For Each e In iExts
                Dim newExt = New Extent(e)
                ext = New Extent({ext, newExt})
            Next
            ext = ext.Ratio(ratio)

            'zoom to max extent if deltaX or deltaY is 0
            If ext.DeltaX = 0 OrElse ext.DeltaY = 0 Then
                ext = ext.ExpandToMaxDimension()
            End If
            If ext.DeltaX > 0 AndAlso ext.DeltaY > 0 Then
                RASMapperZoom(ext)
            End If
        End If
    End Sub

    ''' <summary>
    ''' If coordinates have not changed since a Plot perhaps one of the Symbolodies have changed - that's why rendered again
    ''' </summary>
    Public Shared Sub RASMapperReplot(Optional desiredExt As Extent = Nothing)
        ' Replots to desiredExt; with Nothing, the current map view is replotted so symbology
        ' changes show.
        If RasMapper IsNot Nothing Then
            RasMapper.PlotLayers(desiredExt)
        End If
    End Sub

#End Region

#Region "Location for new file"
    ''' <summary>
    ''' Find a file name that is not in use in the project folder (or subfolder of that folder)
    ''' </summary>
    ''' <param name="basename">Basic name of file (without extension).</param>
    ''' <param name="ext">Extension - e.g. "tff"</param>
    ''' <param name="rootFolderBeneathRM">Folder below project folder where file will be placed</param>
    ''' <returns></returns>
    Public Shared Function GetUniqueFilename(basename As String, ext As String,
                                             Optional rootFolderBeneathRM As String = "") As String
        ' Strips a leading dot, so both "tif" and ".tif" yield exactly one dot before the
        ' extension.
        If ext.StartsWith(".") Then ext = ext.Substring(1)

        Dim fn As String = basename & "." & ext
        Dim folder = IO.Path.Combine(RasMapFolder, rootFolderBeneathRM)
        Dim fullFN = IO.Path.Combine(folder, fn)

        ' Example: with basename "Terrain" and ext "hdf", "Terrain.hdf" is returned if it is free.
        ' Otherwise counters 1, 2 and so on, passed through InParentheses, are inserted before the
        ' extension until a free name appears. Only the file system is checked, so two calls made
        ' before either file exists can return the same path.
        If IO.File.Exists(fullFN) = False Then Return fullFN

        Dim count = 1
        Do Until IO.File.Exists(fullFN) = False
            fn = basename & count.ToString().InParentheses() & "." & ext
            fullFN = IO.Path.Combine(folder, fn)
            count += 1
        Loop
        Return fullFN
    End Function


#End Region

#Region "Display options for DateTime"
    ''' <summary>
    ''' Shows only the precision the value carries. A time of 14:30 with zero seconds uses the HHmm
    ''' form, "1430"; 14:30:05 adds ":05"; a nonzero millisecond adds ".fff" when allowMS is True.
    ''' With allowMS False, 14:30:00.250 prints as "1430". Midnight prints the date alone. MMM
    ''' follows the current culture's month abbreviations.
    ''' </summary>
    Public Shared Function AppropriateDatetimeString(dt As DateTime, Optional allowMS As Boolean = True) As String
        If allowMS AndAlso dt.Millisecond <> 0 Then
            Return dt.ToString("ddMMMyyyy HHmm:ss.fff")
        ElseIf dt.Second <> 0 Then
            Return dt.ToString("ddMMMyyyy HHmm:ss")
        ElseIf dt.Hour <> 0 OrElse dt.Minute <> 0 Then
            Return dt.ToString("ddMMMyyyy HHmm")
        Else
            Return dt.ToString("ddMMMyyyy")
        End If
    End Function

#End Region

#Region "Set Units  for River Station Unit"
    ''' <summary>
    ''' Display names for river station units. RSUnitsFromString and RSUnitsToString search it in
    ''' opposite directions, and these names are the text stored in project settings.
    ''' </summary>
    Public Shared ReadOnly RSUnitDictionary As New Dictionary(Of EnumRSUnits, String) From {
       {EnumRSUnits.Feet, "Feet"}, {EnumRSUnits.Miles, "Miles"}, {EnumRSUnits.Meters, "Meters"}, {EnumRSUnits.Kilometers, "Kilometers"}
   }

    ''' <summary>
    ''' Exact strings exchanged by SetUnitsSystem and UnitsSystem.
    ''' </summary>
    Public Shared sSIUnits As String = "SI Units"
    Public Shared sUSCustomaryUnits As String = "US Customary"


    ''' <summary>
    ''' Look throught the property names of all projects to see if one of them
    ''' matches the input string.
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RSUnitsFromString(s As String) As EnumRSUnits
        ' A string not in the dictionary raises NotSupportedException rather than returning a
        ' default; TrySetRSUnitsFromString turns that into a fallback.
        For Each kvp In RSUnitDictionary
            If kvp.Value = s Then Return kvp.Key
        Next
        Throw New NotSupportedException("'" & s & "' not found.")
    End Function

    ''' <summary>
    ''' Set the value from AnyUnits enum corresponding to string s.
    ''' If no corresponding value is found, then set property value
    ''' to the basic river station unit of the current unit system.
    ''' </summary>
    ''' <param name="s"></param>
    ''' <remarks></remarks>
    Public Shared Sub TrySetRSUnitsFromString(s As String)
        ' Any failure falls back to the base unit of the current Units: Meters for SI, Feet for US
        ' Customary. That includes a missing element passed in as Nothing, which matches no entry.
        ' Units must therefore already hold the project's system.
        Try
            UnitsRiverStation = RSUnitsFromString(s)
        Catch ex As Exception
            UnitsRiverStation = BasicRSUnitEquivalent(Units)
        End Try
    End Sub


    ''' <summary>
    ''' Every enum member is in the dictionary, so the exception is reached only for an undefined
    ''' integer cast to EnumRSUnits.
    ''' </summary>
    Public Shared Function RSUnitsToString(rsEnum As EnumRSUnits) As String
        For Each kvp In RSUnitDictionary
            If kvp.Key = rsEnum Then Return kvp.Value
        Next
        Throw New NotSupportedException(rsEnum.ToString())
    End Function

    ''' <summary>
    ''' Returns the basic RS unit connected to a units system.
    ''' </summary>
    ''' <param name="unitSystem"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BasicRSUnitEquivalent(unitSystem As EnumUnits) As EnumRSUnits
        ' Only two systems are defined, so the exception is reached only for an undefined integer
        ' cast to EnumUnits.
        If unitSystem = EnumUnits.SIUnits Then
            Return EnumRSUnits.Meters
        ElseIf unitSystem = EnumUnits.USCustomary Then
            Return EnumRSUnits.Feet
        Else
            Throw New NotSupportedException("Bad unit system value")
        End If
    End Function


    ''' <summary>
    ''' Factor to convert horizontal coordinates to unitsRiverStation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Uses default unitSystem and unitsRiverStation.</remarks>
    Public Shared Function RSConversionFactor() As Double
        ' Uses the current Units and UnitsRiverStation, so it changes whenever either is
        ' reassigned.
        Return RSConversionFactor(Units, UnitsRiverStation)
    End Function

    ''' <summary>
    ''' Factor to convert horizontal coordinates to unitsRiverStation
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function RSConversionFactor(un As EnumUnits, rsUn As EnumRSUnits) As Double
        ' Returns the factor that turns a horizontal length in the un system into rsUn units.
        ' Example: SI with Miles gives 1/1609.344, so 1609.344 m becomes 1 mile. US Customary with
        ' Kilometers gives 0.3048/1000, so 1000 ft becomes 0.3048 km. Matching units (SI with
        ' Meters, US Customary with Feet) give 1.
        If un = EnumUnits.SIUnits Then
            If rsUn = EnumRSUnits.Feet Then
                Return 3.280839895013123
            ElseIf rsUn = EnumRSUnits.Miles Then
                Return 1 / 1609.344
            ElseIf rsUn = EnumRSUnits.Kilometers Then
                Return 1 / 1000
            Else
                Return 1
            End If
        ElseIf un = EnumUnits.USCustomary Then
            If rsUn = EnumRSUnits.Meters Then
                Return 0.3048
            ElseIf rsUn = EnumRSUnits.Miles Then
                Return 1 / 5280
            ElseIf rsUn = EnumRSUnits.Kilometers Then
                Return 0.3048 / 1000
            Else
                Return 1
            End If
        Else
            ' An undefined unit system gives 1 here, while BasicRSUnitEquivalent throws for it.
            Return 1
        End If
    End Function

#End Region 'Handled separately from AnyUnits class.

#Region "Methods needed by VB6"

#Region "Set unitsystem from string (passed in from VB6)"
    Public Shared Sub SetUnitsSystem(s As String)
        ' Anything other than the exact sSIUnits text, including an empty string, selects US
        ' Customary.
        If s = sSIUnits Then
            Units = EnumUnits.SIUnits
        Else
            Units = EnumUnits.USCustomary
        End If
    End Sub

    Public Shared Sub SetUnitsSystem(unit As EnumUnits)
        Units = unit
    End Sub

    Public Shared Function UnitsSystem() As String
        ' Inverse of the string overload of SetUnitsSystem.
        If Units = EnumUnits.SIUnits Then
            Return sSIUnits
        Else
            Return sUSCustomaryUnits
        End If
    End Function

#End Region 'Gets called when loading a project.

#Region "SharedData.UnitsText"

#Region "Gravity"
    ''' <summary>
    ''' Gravity Value
    ''' </summary>
    Public Shared ReadOnly Property Gravity As Single
        Get
            ' Standard gravity in m/s² for SI and ft/s² for US Customary, chosen from Units on
            ' every read.
            If Units = EnumUnits.SIUnits Then
                Return GravitySI
            Else
                Return GravityUSC
            End If
        End Get
    End Property

#End Region


#Region "Length Units"
    Public Shared ReadOnly Property LengthUnits As String
        Get
            ' In these Select Case blocks, an undefined Units value falls back to the US Customary
            ' label.
            Select Case Units
                Case EnumUnits.USCustomary : Return "feet"
                Case EnumUnits.SIUnits : Return "meters"
                Case Else : Return "feet"
            End Select
        End Get
    End Property

    Public Shared ReadOnly Property ShortLengthUnits As String
        Get
            Select Case Units
                Case EnumUnits.USCustomary : Return "ft"
                Case EnumUnits.SIUnits : Return "m"
                Case Else : Return "ft"
            End Select
        End Get
    End Property

#End Region

#Region "Area Units"
    Public Shared ReadOnly Property ShortAreaUnits As String
        Get
            ' Appends a superscript character to the length label. For HDF attributes use
            ' ShortAreaUnitsHDFSafe, which appends an ASCII "2" instead.
            Return ShortLengthUnits & ChrW(178)
        End Get
    End Property
#End Region

#Region "Volume Units"
    Public Shared ReadOnly Property ShortVolumeUnits As String
        Get
            ' Same pattern as ShortAreaUnits, with the cube superscript.
            Return ShortLengthUnits & ChrW(179)
        End Get
    End Property
#End Region

#Region "Flow Units"
    Public Shared ReadOnly Property FlowUnits As String
        Get
            ' Unlike the other labels, any value other than US Customary gives the SI label here.
            Select Case Units
                Case EnumUnits.USCustomary : Return "CFS"
                Case Else : Return "CMS"
            End Select
        End Get
    End Property

#End Region

#Region "Velocity Units"
    Public Shared ReadOnly Property VelocityUnits As String
        Get
            Select Case Units
                Case EnumUnits.USCustomary : Return "feet/sec"
                Case EnumUnits.SIUnits : Return "meters/sec"
                Case Else : Return "feet/sec"
            End Select
        End Get
    End Property


    Public Shared ReadOnly Property ShortVelocityUnits As String
        Get
            Select Case Units
                Case EnumUnits.USCustomary : Return "ft/s"
                Case EnumUnits.SIUnits : Return "m/s"
                Case Else : Return "ft/s"
            End Select
        End Get
    End Property

#End Region

#Region "Shear Units"
    Public Shared ReadOnly Property ShearUnits As String
        Get
            Select Case Units
                Case EnumUnits.USCustomary : Return "lbs/sq ft"
                Case EnumUnits.SIUnits : Return "pascal"
                Case Else : Return "lbs/sq ft"
            End Select
        End Get
    End Property


#End Region

#Region "AddParen"
    Public Shared Function AddParen(units As String) As String
        ' Wraps any label, so AddParen(ShortLengthUnits) gives "(ft)" in US Customary.
        Return "(" & units & ")"
    End Function

#End Region

#End Region


#End Region

#Region "Units and settings read by layers and dialogs"
    ''' <summary>Units for small depths such as precipitation and losses: "in" or "mm".</summary>
    Public Shared ReadOnly Property SmallLengthUnits As String
        Get
            Select Case Units
                Case EnumUnits.SIUnits : Return "mm"
                Case Else : Return "in"
            End Select
        End Get
    End Property

    ''' <summary>ShortAreaUnits in plain ASCII ("ft2", "m2"), for HDF attributes.</summary>
    Public Shared ReadOnly Property ShortAreaUnitsHDFSafe As String
        Get
            ' Example: "ft2" in US Customary and "m2" in SI, built from ShortLengthUnits.
            Return ShortLengthUnits & "2"
        End Get
    End Property

    Public Shared ReadOnly Property ShortManningsNUnits As String
        Get
            ' Example: "s/m^(1/3)" in SI and "s/ft^(1/3)" in US Customary.
            Return "s/" & ShortLengthUnits & "^(1/3)"
        End Get
    End Property

    ''' <summary>Precipitation rate in the project's unit system: inches or millimetres per hour.</summary>
    Public Shared ReadOnly Property PrecipRateUnits As Global.Utility.Units.PeriodAveragePrecipitation
        Get
            If Units = EnumUnits.SIUnits Then Return Global.Utility.Units.PeriodAveragePrecipitation.MillimeterPerHour
            Return Global.Utility.Units.PeriodAveragePrecipitation.InchesPerHour
        End Get
    End Property

    ''' <summary>Precipitation depth per period in the project's unit system: inches or millimetres.</summary>
    Public Shared ReadOnly Property PrecipPeriodCumulativeUnits As Global.Utility.Units.PeriodCumulativePrecipitation
        Get
            If Units = EnumUnits.SIUnits Then Return Global.Utility.Units.PeriodCumulativePrecipitation.Millimeters
            Return Global.Utility.Units.PeriodCumulativePrecipitation.Inches
        End Get
    End Property

    ''' <summary>Number format with OutputDecimalPlaces decimals, e.g. "F2".</summary>
    Public Shared Function GetOutputDecimalPlacesStringFormat() As String
        ' Example: OutputDecimalPlaces 3 gives "F3", which formats 1.5 with three decimals.
        Return "F" & OutputDecimalPlaces.ToString
    End Function

    ''' <summary>Whether the top value of a legend that is not stretched reads "&gt;value".</summary>
    Public Shared ShowGreaterThanInLegend As Boolean = True

    Public Shared ReadOnly NorthArrowNFont As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point)

    ''' <summary>The union of the extents; Nothing entries are skipped.</summary>
    Public Shared Function UnionAll(extents As IEnumerable(Of IExtent)) As Extent
        ' Enumerates the input once into an array and hands that array to the Extent constructor,
        ' which forms the union.
        Return New Extent(extents.ToArray)
    End Function

    ''' <summary>The plans of the results loaded in the main window, each linked to its flow file.</summary>
    Public Shared ReadOnly Property PlanStructures As List(Of PlanStructure)
        Get
            ' A new list is built on every read, so callers may change it freely. Headless, the
            ' list is empty.
            If RasMapper Is Nothing Then Return New List(Of PlanStructure)
            Return RasMapper.ResultsGroup.FindAllResults.Select(Function(res) New PlanStructure(res)).ToList
        End Get
    End Property

    ''' <summary>The folder last used for downloads from the given web terrain source (a saved folder).</summary>
    Public Shared Function GetDownloadWebTerrainFolder(source As [Enum]) As String
        Dim s = ""
        ' The key is "DownloadWebTerrainFolder" plus the enum member name. Dictionary.TryGetValue
        ' sets s to Nothing when the key is absent, so a source that was never saved returns
        ' Nothing, not an empty string.
        _savedFolders.TryGetValue("DownloadWebTerrainFolder" & source.ToString, s)
        Return s
    End Function

    Public Shared Sub SetDownloadWebTerrainFolder(source As [Enum], folder As String)
        ' Stored with the per-project saved folders, so SaveCurrentSettingsToXML writes it and
        ' ResetParameters clears it. The key becomes an XML element name when the folders are
        ' saved.
        _savedFolders("DownloadWebTerrainFolder" & source.ToString) = folder
    End Sub
#End Region

#Region "HDF Metadata"

#Region "Spatial Reference System"

    Public Shared Sub HDFWriteSRS(hw As H5Assist.H5Writer)
        ' Writes the projection file's text unchanged as the "Projection" attribute on the root
        ' group. With no file set, or a missing file, no attribute is written.
        If SRSFilename <> "" AndAlso IO.File.Exists(SRSFilename) Then
            Dim wkt As String = IO.File.ReadAllText(SRSFilename)
            hw.WriteAttribute(Of String)("/", "Projection", wkt)
        End If
    End Sub
#End Region

#Region "File Type"
    Public Shared Sub HDFWriteFileType(hw As H5Assist.H5Writer, filetype As String)
        ' Stamps the root group with the File Type attribute, for example sHecTerrain for terrain
        ' files.
        hw.WriteAttribute(Of String)("/", SharedData.sFileType, filetype)
    End Sub

    ''' <summary>
    ''' Look in the file name to see if it's valid enough to contain a file type tag. 
    ''' </summary>
    ''' <param name="filename">path to file</param>
    ''' <returns>filetype or empty string</returns>
    ''' <remarks></remarks>
    Public Shared Function HDFReadFileType(filename As String) As String
        ' Returns an empty string when the file is missing. The Using block disposes the reader,
        ' so the file is released before the method returns.
        Dim s As String = ""
        If IO.File.Exists(filename) Then
            Using hr As New H5Assist.H5Reader(filename)
                s = HDFReadFileType(hr)
            End Using
        End If
        Return s
    End Function

    Public Shared Function HDFReadFileType(hr As H5Assist.H5Reader) As String
        ' Checks the attribute list first; a file without the attribute returns an empty string.
        If hr.GetAttributeNames("/").Contains(sFileType) Then
            Dim s As String = ""
            hr.ReadAttributeScalar("/", sFileType, s)
            Return s
        End If
        Return ""
    End Function

#End Region

#End Region

#Region "Caches"
    Public Shared Sub ClearAllCaches()
        ' Called by ResetParameters. Clears the results caches and every mesh cache, so no stale
        ' index, area or HDF read is reused.
        ClearMapCaches()
        ClearAllMeshCaches()
    End Sub
    Public Shared Sub ClearAllMeshCaches()
        ' Clears every per-mesh index and area list, plus the name-keyed mesh cache. When only one
        ' mesh changed, use the single-mesh overloads instead.
        ClearMeshCellSpatialIndex()
        ClearMeshFacePointSpatialIndex()
        ClearMeshFaceSpatialIndex()
        ClearMeshCellAreas()
        ClearCachedMeshes()
    End Sub

#Region "Mesh Cache - CellSpatialIndex"
    ''' <summary>
    ''' Per-mesh cell spatial index, keyed by the mesh object, built on first request and kept until
    ''' cleared.
    ''' </summary>
    Private Shared _meshCellSpatialIndexCache As New Dictionary(Of MeshFV2D, DistinctSpatialIndex)

    Public Shared Function GetMeshCellSpatialIndex(mesh As MeshFV2D) As DistinctSpatialIndex
        ' The lock is held while the index is built, so another thread asking for any mesh waits
        ' rather than building a duplicate.
        SyncLock _meshCellSpatialIndexCache
            If Not _meshCellSpatialIndexCache.ContainsKey(mesh) Then
                Dim sw As Stopwatch = Stopwatch.StartNew()

                ' ComputeCellSpatialIndex receives True here, while the face and face-point
                ' builders take no argument.
                _meshCellSpatialIndexCache.Add(mesh, mesh.ComputeCellSpatialIndex(True))
                sw.Stop()
            End If
            Return _meshCellSpatialIndexCache(mesh)
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes under the same lock, so a concurrent get cannot interleave with the removal. A mesh
    ''' not in the cache is ignored.
    ''' </summary>
    Public Shared Sub ClearMeshCellSpatialIndex(mesh As MeshFV2D)
        SyncLock _meshCellSpatialIndexCache
            If _meshCellSpatialIndexCache.ContainsKey(mesh) Then
                _meshCellSpatialIndexCache.Remove(mesh)
            End If

        End SyncLock
    End Sub

    Public Shared Sub ClearMeshCellSpatialIndex()
        SyncLock _meshCellSpatialIndexCache
            _meshCellSpatialIndexCache.Clear()
        End SyncLock
    End Sub
#End Region

#Region "Mesh Cache - Face Spatial Index"
    Private Shared _meshFaceSpatialIndexCache As New Dictionary(Of MeshFV2D, DistinctSpatialIndex)

    ''' <summary>
    ''' Same lazy, locked pattern as the cell index, but with its own lock, so face and cell builds
    ''' do not block each other.
    ''' </summary>
    Public Shared Function GetMeshFaceSpatialIndex(mesh As MeshFV2D) As DistinctSpatialIndex
        SyncLock _meshFaceSpatialIndexCache
            If Not _meshFaceSpatialIndexCache.ContainsKey(mesh) Then
                Dim sw As Stopwatch = Stopwatch.StartNew()

                _meshFaceSpatialIndexCache.Add(mesh, mesh.ComputeFaceSpatialIndex())
                sw.Stop()
            End If
            Return _meshFaceSpatialIndexCache(mesh)
        End SyncLock
    End Function

    Public Shared Sub ClearMeshFaceSpatialIndex(mesh As MeshFV2D)
        SyncLock _meshFaceSpatialIndexCache
            If _meshFaceSpatialIndexCache.ContainsKey(mesh) Then
                _meshFaceSpatialIndexCache.Remove(mesh)
            End If

        End SyncLock
    End Sub

    Public Shared Sub ClearMeshFaceSpatialIndex()
        SyncLock _meshFaceSpatialIndexCache
            _meshFaceSpatialIndexCache.Clear()
        End SyncLock
    End Sub
#End Region

#Region "Mesh Cache - Face Point Data Spatial Index"
    Private Shared _meshFacepointSpatialIndexCache As New Dictionary(Of MeshFV2D, DistinctSpatialIndex)

    ''' <summary>
    ''' Face-point index cache following the same build-once, lock-per-dictionary rule.
    ''' </summary>
    Public Shared Function GetMeshFacePointSpatialIndex(mesh As MeshFV2D) As DistinctSpatialIndex
        SyncLock _meshFacepointSpatialIndexCache
            If Not _meshFacepointSpatialIndexCache.ContainsKey(mesh) Then
                _meshFacepointSpatialIndexCache.Add(mesh, mesh.ComputeFacepointSpatialIndex())
            End If
            Return _meshFacepointSpatialIndexCache(mesh)
        End SyncLock
    End Function

    Public Shared Sub ClearMeshFacePointSpatialIndex(mesh As MeshFV2D)
        SyncLock _meshFacepointSpatialIndexCache
            If _meshFacepointSpatialIndexCache.ContainsKey(mesh) Then
                _meshFacepointSpatialIndexCache.Remove(mesh)
            End If
        End SyncLock
    End Sub

    Public Shared Sub ClearMeshFacePointSpatialIndex()
        SyncLock _meshFacepointSpatialIndexCache
            _meshFacepointSpatialIndexCache.Clear()
        End SyncLock
    End Sub
#End Region

#Region "Mesh Cache - Cached Base Meshes"
    ''' <summary>
    ''' This should be depricated.  Built originally for the RAS mesh elements, so that you don't have to reload them 
    ''' each time the user wants to edit a mesh point.  However, they should not be editing the underlying base mesh
    ''' points.  But we need to determine if this is the best way to cache meshes and if modifications to it to support
    ''' geomNodeDT need to be done here or in a more generic manner.
    ''' </summary>
    Private Shared _saveTheMeshCache As New Dictionary(Of String, Dictionary(Of String, MeshFV2D))

    ''' <summary>
    ''' Method for add a new mesh to the cache.  It uses a string as the key so that you don't have to store a reference
    ''' to a particular results object.  THIS IS WAY TO TOO EASY TO FORGET TO CLEAR A MESH.
    ''' </summary>
    ''' <param name="srcFilename">This uses a string so we don't need to load up a RASResults object.  In hind sight, this may not have been worth the work.  Just depends how many times it's needed to be referenced by a key.</param>
    ''' <param name="meshName">The mesh Name is used as the secondary reference.  It's uniqueness is not checked, so if you use it again it will be overwritten.</param>
    ''' <param name="mesh">The mesh to store.  Be sure to release it!  If you store references to any HDFSeriesEditors, they will reference that HDFFile and not release the filelock; resulting no one else can modify that file.</param>
    Public Shared Sub SetCachedMesh(srcFilename As String, meshName As String, mesh As MeshFV2D)
        ' A second call with the same file and mesh name replaces the earlier mesh. The outer key
        ' is the file name exactly as given, compared with the dictionary's default case-sensitive
        ' string comparer.
        If _saveTheMeshCache.ContainsKey(srcFilename) Then
            _saveTheMeshCache(srcFilename)(meshName) = mesh
        Else
            Dim meshNameDict As New Dictionary(Of String, MeshFV2D)
            meshNameDict.Add(meshName, mesh)
            _saveTheMeshCache.Add(srcFilename, meshNameDict)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when either the file name or the mesh name is unknown.
    ''' </summary>
    Public Shared Function TryFindCachedMesh(srcFilename As String, meshName As String) As MeshFV2D
        If _saveTheMeshCache.ContainsKey(srcFilename) Then
            Dim meshNameDict As Dictionary(Of String, MeshFV2D) = _saveTheMeshCache(srcFilename)

            If meshNameDict.ContainsKey(meshName) Then
                Return (meshNameDict(meshName))
            End If
        End If

        Return Nothing
    End Function

    Public Shared Sub ClearCachedMeshes()
        ' Removes the entries for every file at once; no removal for a single file is provided.
        _saveTheMeshCache.Clear()
    End Sub
#End Region

#Region "Mesh Cache - Cached Mesh Areas"

    Private Shared _meshCellAreaCache As New Dictionary(Of MeshFV2D, Single())

    ''' <summary>
    ''' Areas are computed once per mesh by ComputeAllCellAreas. The cached array itself is
    ''' returned, so writing into it changes what every later caller receives.
    ''' </summary>
    Public Shared Function GetMeshCellAreas(mesh As MeshFV2D) As Single()
        SyncLock _meshCellAreaCache
            If Not _meshCellAreaCache.ContainsKey(mesh) Then

                _meshCellAreaCache.Add(mesh, mesh.ComputeAllCellAreas())
            End If
            Return _meshCellAreaCache(mesh)
        End SyncLock
    End Function

    Public Shared Sub ClearMeshCellAreas(mesh As MeshFV2D)
        SyncLock _meshCellAreaCache
            If _meshCellAreaCache.ContainsKey(mesh) Then
                _meshCellAreaCache.Remove(mesh)
            End If
        End SyncLock

    End Sub

    Public Shared Sub ClearMeshCellAreas()
        SyncLock _meshCellAreaCache
            _meshCellAreaCache.Clear()
        End SyncLock
    End Sub
#End Region

#Region "Mesh Cache - Cell Perimeters"
    Private Shared _meshPerimeterCache As New Dictionary(Of MeshFV2D, DistinctSpatialIndex)
#End Region

#Region "Map Cache"

    Private Shared _mapCache As New Dictionary(Of RASResults, H5Assist.Caching.CacheCollection)


    Public Shared Function GetMapCache(map As RASResultsMap) As H5Assist.Caching.CacheCollection
        Return GetMapCache(map.Results)
    End Function

    ''' <summary>
    ''' A miss creates and registers an empty collection, so the caller always gets a collection
    ''' back.
    ''' </summary>
    Public Shared Function GetMapCache(res As RASResults) As H5Assist.Caching.CacheCollection
        Dim c As H5Assist.Caching.CacheCollection = Nothing
        If Not _mapCache.TryGetValue(res, c) Then
            c = New H5Assist.Caching.CacheCollection
            _mapCache.Add(res, c)
        Else
            'make sure hdf file is still the same as when caches were created
            'otherwise caches would now be invalid
            c.VerifyFileDate()
        End If

        Return c
    End Function

    Public Shared Sub ClearMapCaches()
        ' Clears each collection before emptying the dictionary, so a caller still holding a
        ' collection finds it empty. The loop only reads entries, so walking Keys is allowed.
        For Each res In _mapCache.Keys
            _mapCache(res).Clear()
        Next
        _mapCache.Clear()
    End Sub

    Public Shared Sub ClearMapCache(map As RASResultsMap)
        ClearMapCache(map.Results)
    End Sub

    ''' <summary>
    ''' Clears the collection and then drops it, so the next GetMapCache for these results creates a
    ''' new one.
    ''' </summary>
    Public Shared Sub ClearMapCache(res As RASResults)
        Dim c As H5Assist.Caching.CacheCollection = Nothing
        If _mapCache.TryGetValue(res, c) Then
            c.Clear()
            _mapCache.Remove(res)
        End If
    End Sub

#End Region
#End Region

#Region "SRSProjection"

    ''' <summary>
    ''' Together with _projectionFileDate, records which file and which write time the cached
    ''' _projection was built from.
    ''' </summary>
    Private Shared _projectionFilename As String = ""
    ''' <summary>
    ''' Check if _projection.Filename is same as SRSFilename
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _projection As Projection = Nothing
    Private Shared _projectionFileDate As Date

    Public Shared ReadOnly Property SRS_GDAL_CMS As String
        Get
            ' Formats the projection file as a quoted argument. It is empty when no file is set.
            ' An existing .prj file gets "ESRI::" before its quoted path; any other file is just
            ' the quoted path.
            If SRSFilename = "" Then
                Return ""
            ElseIf SRSIsESRI(SRSFilename) Then
                Return "ESRI::""" & SRSFilename & """"
            Else
                Return """" & SRSFilename & """"
            End If
        End Get
    End Property

    Private Shared Function SRSIsESRI(filename As String) As Boolean
        ' The extension test ignores case, so ".PRJ" also counts. A missing file is never treated
        ' as ESRI.
        If Not IO.File.Exists(filename) Then Return False
        Dim filex = IO.Path.GetExtension(filename).ToLower
        If filex = ".prj" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Rebuilt lazily when nothing is cached, SRSFilename has changed, the cached file has
    ''' vanished, or its last write time differs, so an edit to the projection file on disk is
    ''' picked up on the next read. A .prj file becomes an ESRIProjection; any other file is read as
    ''' WKT text. If the file is missing or construction throws, the cache is emptied and Nothing is
    ''' returned, so the next read tries again.
    ''' </summary>
    Public Shared ReadOnly Property SRSProjection As Projection
        Get
            ' -- if projection object needs to be recreated.
            If _projection Is Nothing OrElse
                _projectionFilename <> SRSFilename OrElse
                Not IO.File.Exists(_projectionFilename) OrElse
                _projectionFileDate <> IO.File.GetLastWriteTime(_projectionFilename) Then
                If IO.File.Exists(SRSFilename) Then
                    Try
                        If SRSIsESRI(SRSFilename) Then
                            _projection = New ESRIProjection(SRSFilename)
                        Else
                            _projection = New WKTProjection(IO.File.ReadAllText(SRSFilename))
                        End If
                        _projectionFilename = SRSFilename
                        _projectionFileDate = IO.File.GetLastWriteTime(SRSFilename)
                    Catch ex As Exception
                        _projection = Nothing
                        _projectionFilename = ""
                    End Try
                Else  ' the projectionFilename had been deleted at some point.
                    _projection = Nothing
                    _projectionFilename = ""
                End If
            End If
            Return _projection
        End Get
    End Property

    Private Const _NoSRSMessage As String = "Spatial Reference System for the project has not been set in RASMapper. (Goto menu item Tools/Set Project for Project)"
    Private Const _SRSNotFound As String = "Spatial Reference System for the project has been set in RASMapper, but the file does not exist " & " (check under menu item Tools/Set Project for Project)"

    ''' <summary>
    ''' Returns whether SRSFilename names an existing file. A failure is explained in a warning
    ''' dialog or on standard output, depending on showMessageDialog.
    ''' </summary>
    Public Shared Function SRSFilenameShowStatus(Optional showMessageDialog As Boolean = False) As Boolean
        If String.IsNullOrEmpty(SRSFilename) Then
            If showMessageDialog Then
                Windows.Forms.MessageBox.Show(_NoSRSMessage, "RasMapper",
                                              MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                Console.WriteLine(_NoSRSMessage)
            End If
            Return False
        ElseIf IO.File.Exists(SRSFilename) = False Then
            If showMessageDialog Then
                Windows.Forms.MessageBox.Show(_SRSNotFound, "RasMapper",
                                              MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                Console.WriteLine(_SRSNotFound)
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same test as SRSFilenameShowStatus, without any message.
    ''' </summary>
    Public Shared Function IsSRSFilenameOK() As Boolean
        If String.IsNullOrEmpty(SRSFilename) Then
            Return False
        ElseIf IO.File.Exists(SRSFilename) = False Then
            Return False
        End If
        Return True
    End Function


#End Region

#Region "XMLSerialization"
    ''' <summary>
    ''' Writes a GeneralSettings element holding decimal places, the zoom and measure tools, a
    ''' Selection group and a Highlight group. The element names must match the ones
    ''' XMLLoad_GlobalGeneralSettings looks up.
    ''' </summary>
    Public Shared Sub XMLSave_GeneralSettings(doc As Xml.XmlDocument, node As Xml.XmlNode)
        Dim ch As Xml.XmlNode = doc.CreateElement("GeneralSettings")
        node.AppendChild(ch)

        Utilities.XML.AddTextElement(doc, ch, "OutputDecimalPlaces", OutputDecimalPlaces)

        'ZOOM BOX
        Dim elm As Xml.XmlElement = Utility.Drawing.PenSaveXML(ZoomPen, doc, "ZoomPen")
        ch.AppendChild(elm)

        Dim elm2 As Xml.XmlElement = Utility.Drawing.BrushSaveXML(ZoomFill, doc, "ZoomFill")
        ch.AppendChild(elm2)

        Dim elm3 As Xml.XmlElement = Utility.Drawing.PenSaveXML(MeasurePen, doc, "MeasurePen")
        ch.AppendChild(elm3)

        ' ---------------------------------------------------------------
        '       Selection
        ' ---------------------------------------------------------------
        Dim selection As Xml.XmlNode = doc.CreateElement("Selection")
        ch.AppendChild(selection)

        'Color
        Dim elmColor = doc.CreateElement("Color")
        Utility.Drawing.SetColorAttributes(elmColor, SharedData.SelectedColor)
        selection.AppendChild(elmColor)

        Dim elmTextBush As Xml.XmlElement = Utility.Drawing.BrushSaveXML(SharedData.SelectedTextBrush, doc, "TextBrush")
        selection.AppendChild(elmTextBush)

        Dim elmPen As Xml.XmlElement = Utility.Drawing.PenSaveXML(SharedData.SelectedPen, doc, "Pen")
        selection.AppendChild(elmPen)

        Dim elmFillBrush As Xml.XmlElement = Utility.Drawing.BrushSaveXML(SharedData.SelectedPolyFillBrush, doc, "PolygonFillBrush")
        selection.AppendChild(elmFillBrush)

        ' ---------------------------------------------------------------
        '       Highlight Symbology
        ' ---------------------------------------------------------------
        Dim highlight As Xml.XmlNode = doc.CreateElement("Highlight")
        ch.AppendChild(highlight)

        Dim elmLineColor = doc.CreateElement("LineColor")
        Utility.Drawing.SetColorAttributes(elmLineColor, SharedData.HighlightLineColor)
        highlight.AppendChild(elmLineColor)

        Utilities.XML.AddTextElement(doc, highlight, "LineWidthModifier", SharedData.HighlightLineWidthModifier)

        Dim elmHighlightFillBrush As Xml.XmlElement = Utility.Drawing.BrushSaveXML(SharedData.HighlightPolygonBrush, doc, "PolygonFillBrush")
        highlight.AppendChild(elmHighlightFillBrush)

    End Sub

    ''' <summary>
    ''' A missing Selection or Highlight group leaves those members unchanged. The pen and brush
    ''' loaders receive default objects to use when their element is absent.
    ''' </summary>
    Public Shared Sub XMLLoad_GlobalGeneralSettings(node As Xml.XmlNode)
        Dim ch As Xml.XmlNode = node.SelectSingleNode("GeneralSettings")
        If ch Is Nothing Then Exit Sub

        ' Integer.MinValue marks a missing or unreadable element, and only values of zero or more
        ' are accepted.
        Dim d = Utilities.XML.IntegerTextElement(ch, "OutputDecimalPlaces", Integer.MinValue)
        If d >= 0 Then
            OutputDecimalPlaces = d
        End If

        'ZOOM BOX
        SharedData.ZoomPen = Utility.Drawing.PenLoadXML(ch, DefaultSettings.Symbologies.ZoomPen, "ZoomPen")
        SharedData.ZoomFill = Utility.Drawing.BrushLoadXML(ch, DefaultSettings.Symbologies.ZoomFill, "ZoomFill")
        SharedData.MeasurePen = Utility.Drawing.PenLoadXML(ch, DefaultSettings.Symbologies.MeasurePen, "MeasurePen")

        Dim selectionNode As Xml.XmlNode = ch.SelectSingleNode("Selection")

        If selectionNode IsNot Nothing Then

            Dim colorNode As Xml.XmlNode = selectionNode.SelectSingleNode("Color")
            If colorNode IsNot Nothing Then
                SharedData.SelectedColor = Utility.Drawing.GetColorFromXML(colorNode)
            End If
            ' These fallbacks are built from the default selected color, not from the color loaded
            ' just above.
            SharedData.SelectedTextBrush = Utility.Drawing.BrushLoadXML(selectionNode, New SolidBrush(DefaultSettings.Symbologies.SelectedColor), "TextBrush")
            SharedData.SelectedPen = Utility.Drawing.PenLoadXML(selectionNode, New Pen(DefaultSettings.Symbologies.SelectedColor, 1), "Pen")
            SharedData.SelectedPolyFillBrush = Utility.Drawing.BrushLoadXML(selectionNode, New SolidBrush(System.Drawing.Color.FromArgb(64, DefaultSettings.Symbologies.SelectedColor)), "PolygonFillBrush")
        End If

        ' ---------------------------------------------------------------
        '       Highlight Symbology
        ' ---------------------------------------------------------------
        Dim highlightNode As Xml.XmlNode = ch.SelectSingleNode("Highlight")

        If highlightNode IsNot Nothing Then
            Dim lineColor As Xml.XmlNode = highlightNode.SelectSingleNode("LineColor")
            If lineColor IsNot Nothing Then SharedData.HighlightLineColor = Utility.Drawing.GetColorFromXML(lineColor)
            ' The fallback pen uses the highlight color as it now stands, at width 2, matching the
            ' initial HighlightPen.
            SharedData.HighlightPen = Utility.Drawing.PenLoadXML(highlightNode, New Pen(SharedData.HighlightLineColor, 2), "Pen")
            SharedData.HighlightLineWidthModifier = Utilities.XML.SingleTextElement(highlightNode, "LineWidthModifier")
            SharedData.HighlightPolygonBrush = Utility.Drawing.BrushLoadXML(highlightNode, DefaultSettings.Symbologies.HighlightPolygonBrush, "PolygonFillBrush")
        End If

    End Sub


    ''' <summary>
    ''' Each layer symbology is written only when it differs from its default. A Nothing return
    ''' means unchanged and is skipped, so loading uses the default for absent entries.
    ''' </summary>
    Public Shared Sub XMLSave_RASLayerSettings(doc As Xml.XmlDocument, node As Xml.XmlNode)
        Dim ch As Xml.XmlNode = doc.CreateElement("RASLayers")
        node.AppendChild(ch)

        Dim newNode As Xml.XmlNode = SharedData.LayerSymbology.Rivers.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.Rivers, "Rivers")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.Junctions.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.Junctions, "Junctions")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.RiverStations.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.RiverStations, "RiverStations")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.CrossSections.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.CrossSections, "CrossSections")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.BankLines.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.Banklines, "BankLines")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.FlowPathLines.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.Flowpathlines, "FlowPathLines")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.Levees.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.Levees, "Levees")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.Structures.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.Structures, "Structures")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.CulvertGroups.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.CulvertGroups, "CulvertGroups")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.CulvertBarrels.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.CulvertBarrels, "CulvertBarrels")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.StorageAreas.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.StorageAreas, "StorageAreas")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.D2Areas.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.D2Areas, "D2Areas")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.MeshPoints.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.MeshPoints, "MeshPoints")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.Breaklines.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.Breaklines, "Breaklines")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.MeshRegions.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.MeshRegions, "MeshRegions")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.LandCover.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.LandCover, "LandCover")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)

        newNode = SharedData.LayerSymbology.Errors.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.Errors, "Errors")
        If newNode IsNot Nothing Then ch.AppendChild(newNode)
    End Sub

    Public Shared Sub XMLLoad_RASLayerSettings(node As Xml.XmlNode)
        Dim ch As Xml.XmlNode = node.SelectSingleNode("RASLayers")
        If ch Is Nothing Then Exit Sub

        ' Each entry gets the default to use when its element is absent, matching the save that
        ' leaves unchanged entries out.
        SharedData.LayerSymbology.Rivers = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.Rivers, "Rivers")
        SharedData.LayerSymbology.Junctions = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.Junctions, "Junctions")
        SharedData.LayerSymbology.RiverStations = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.RiverStations, "RiverStations")
        SharedData.LayerSymbology.CrossSections = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.CrossSections, "CrossSections")
        SharedData.LayerSymbology.BankLines = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.Banklines, "BankLines")
        SharedData.LayerSymbology.FlowPathLines = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.Flowpathlines, "FlowPathLines")
        SharedData.LayerSymbology.Levees = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.Levees, "Levees")
        SharedData.LayerSymbology.Structures = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.Structures, "Structures")
        SharedData.LayerSymbology.CulvertGroups = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.CulvertGroups, "CulvertGroups")
        SharedData.LayerSymbology.CulvertBarrels = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.CulvertBarrels, "CulvertBarrels")
        SharedData.LayerSymbology.StorageAreas = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.StorageAreas, "StorageAreas")
        SharedData.LayerSymbology.D2Areas = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.D2Areas, "D2Areas")
        SharedData.LayerSymbology.MeshPoints = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.MeshPoints, "MeshPoints")
        SharedData.LayerSymbology.Breaklines = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.Breaklines, "Breaklines")
        SharedData.LayerSymbology.MeshRegions = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.MeshRegions, "MeshRegions")
        SharedData.LayerSymbology.LandCover = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.LandCover, "LandCover")
        SharedData.LayerSymbology.Errors = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.Errors, "Errors")

    End Sub

    Public Shared Sub XMLSave_EditorSettings(doc As Xml.XmlDocument, node As Xml.XmlNode)
        Dim ch As Xml.XmlNode = doc.CreateElement("EditorSettings")
        node.AppendChild(ch)

        Utilities.XML.AddTextElement(doc, ch, "NearPointTolerance", NearPointTolerance)
        ' NearSegmentTolerance is stored under the element name NearLineTolerance, and
        ' SelectedColor under ActionColor. XMLLoad_EditorSettings reads the same names back into
        ' the same members.
        Utilities.XML.AddTextElement(doc, ch, "NearLineTolerance", NearSegmentTolerance)


        Dim elmActionColor = doc.CreateElement("ActionColor")
        Utility.Drawing.SetColorAttributes(elmActionColor, SharedData.SelectedColor)
        ch.AppendChild(elmActionColor)

        Dim elmEditSymbol As Xml.XmlElement = EditSymbology.XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.Edit, "Symbology")
        If elmEditSymbol IsNot Nothing Then ch.AppendChild(elmEditSymbol)

    End Sub

    Public Shared Sub XMLLoad_EditorSettings(node As Xml.XmlNode)
        Dim ch As Xml.XmlNode = node.SelectSingleNode("EditorSettings")
        If ch Is Nothing Then Exit Sub

        Dim n = Utilities.XML.IntegerTextElement(ch, "NearPointTolerance", Integer.MinValue)
        ' Zero or negative stored tolerances are ignored, and the current values stay.
        If n > 0 Then NearPointTolerance = n
        n = Utilities.XML.IntegerTextElement(ch, "NearLineTolerance", Integer.MinValue)
        If n > 0 Then NearSegmentTolerance = n


        Dim actionNode As Xml.XmlNode = ch.SelectSingleNode("ActionColor")
        If actionNode IsNot Nothing Then SharedData.SelectedColor = Utility.Drawing.GetColorFromXML(actionNode)

        SharedData.EditSymbology = Symbology.XMLLoad(ch, DefaultSettings.Symbologies.Edit, "Symbology")
    End Sub

    ''' <summary>
    ''' Project-scoped values, written inside CurrentSettings by SaveCurrentSettingsToXML. The two
    ''' mesh tolerances are stored as the text of the MeshFV2D shared values.
    ''' </summary>
    Public Shared Sub XMLSave_ProjectSettings(doc As Xml.XmlDocument, node As Xml.XmlNode)
        Dim ch As Xml.XmlNode = doc.CreateElement("ProjectSettings")
        node.AppendChild(ch)

        ' sUnitsRiverStation
        Utilities.XML.AddTextElement(doc, ch, "RiverStationUnits", SharedData.RSUnitsToString(UnitsRiverStation))
        Utilities.XML.AddTextElement(doc, ch, "RiverStationDecimalPlaces", RiverStationDecimalPlaces)

        ' iHorizontalDecimalPlaces, iVerticalDecimalPlaces
        Utilities.XML.AddTextElement(doc, ch, "HorizontalDecimalPlaces", HorizontalDecimalPlaces)
        Utilities.XML.AddTextElement(doc, ch, "VerticalDecimalPlaces", VerticalDecimalPlaces)

        'XSEditor setting
        Utilities.XML.AddTextElement(doc, ch, "XSMaxPoints", MaxNumberOfPointsOnXS)
        Utilities.XML.AddTextElement(doc, ch, "LSMaxPoints", MaxNumberOfPointsOnLS)

        ' Mesh settings  
        Utilities.XML.AddTextElement(doc, ch, "MeshTolerance_MinFaceLength", MeshFV2D.ActualMinFaceLengthRatio.ToString)

        ' MeshTolerance_EnsureCellPoint
        Utilities.XML.AddTextElement(doc, ch, "MeshTolerance_EnsureCellPoint", MeshFV2D.ActualValidatePolygonContainsCell.ToString)
    End Sub


    ''' <summary>
    ''' Missing or invalid entries reset most values to their starting defaults (1, 2, 450, 1000,
    ''' the mesh defaults, and EnsureCellPoint False). RiverStationDecimalPlaces instead keeps its
    ''' current value.
    ''' </summary>
    Public Shared Sub XMLLoad_ProjectSettings(node As Xml.XmlNode)
        Dim ch As Xml.XmlNode = node.SelectSingleNode("ProjectSettings")
        If ch Is Nothing Then Exit Sub

        ' RSDecimalPlaces
        Dim n = Utilities.XML.IntegerTextElement(ch, "RiverStationDecimalPlaces", Integer.MinValue)
        If n >= 0 Then RiverStationDecimalPlaces = n
        ' UnitRSEnumIndex
        TrySetRSUnitsFromString(Utilities.XML.StringTextElement(ch, "RiverStationUnits"))

        ' iHorizontalDecimalPlaces, iVerticalDecimalPlaces
        n = Utilities.XML.IntegerTextElement(ch, "HorizontalDecimalPlaces", Integer.MinValue)
        If n >= 0 Then HorizontalDecimalPlaces = n Else HorizontalDecimalPlaces = 1
        n = Utilities.XML.IntegerTextElement(ch, "VerticalDecimalPlaces", Integer.MinValue)
        If n >= 0 Then VerticalDecimalPlaces = n Else VerticalDecimalPlaces = 2

        'XSEditor setting
        n = Utilities.XML.IntegerTextElement(ch, "XSMaxPoints", Integer.MinValue)
        If n > 2 Then MaxNumberOfPointsOnXS = n Else MaxNumberOfPointsOnXS = 450
        n = Utilities.XML.IntegerTextElement(ch, "LSMaxPoints", Integer.MinValue)
        If n > 2 Then MaxNumberOfPointsOnLS = n Else MaxNumberOfPointsOnLS = 1000

        ' Nothing is passed as the default. When TrySetMinFaceLengthRatio rejects the value read,
        ' the mesh default ratio is restored.
        Dim val = Utilities.XML.DoubleTextElement(ch, "MeshTolerance_MinFaceLength", Nothing)
        If MeshFV2D.TrySetMinFaceLengthRatio(val) = False Then
            MeshFV2D.ResetMinFaceLengthRatio()
        End If

        ' Presence is tested first, so a missing element sets False rather than depending on what
        ' BooleanTextElement does with an absent node.
        If ch.SelectSingleNode("MeshTolerance_EnsureCellPoint") IsNot Nothing Then
            MeshFV2D.ActualValidatePolygonContainsCell = Utilities.XML.BooleanTextElement(ch, "MeshTolerance_EnsureCellPoint")
        Else
            MeshFV2D.ActualValidatePolygonContainsCell = False
        End If
    End Sub

    ''' <summary>
    ''' Builds CurrentSettings from the project settings plus a Folders element. Folders has one
    ''' child per saved folder, named by the dictionary key, with the path made relative to the
    ''' project file as its text. This lets a project be moved together with its folders.
    ''' </summary>
    Public Shared Sub SaveCurrentSettingsToXML(doc As Xml.XmlDocument, node As Xml.XmlNode)
        Dim ch As Xml.XmlNode = doc.CreateElement("CurrentSettings")

        XMLSave_ProjectSettings(doc, ch)

        'save saved folders
        Dim f As Xml.XmlNode = doc.CreateElement("Folders")
        ch.AppendChild(f)

        node.AppendChild(ch)

        For Each kvp In _savedFolders
            Utilities.XML.AddTextElement(doc, f, kvp.Key, Utilities.Path.MakeRelative(kvp.Value, RasMapFilename))
        Next
    End Sub

    ''' <summary>
    ''' Global settings are kept in the application settings as one XML string, apart from any
    ''' project file. LoadGlobalSettings reads the same three groups back.
    ''' </summary>
    Public Shared Sub SaveGlobalSettings()
        Dim doc As New Xml.XmlDocument
        Dim ch As Xml.XmlNode = doc.CreateElement("GlobalSettings")
        doc.AppendChild(ch)

        XMLSave_GeneralSettings(doc, ch)
        XMLSave_RASLayerSettings(doc, ch)
        XMLSave_EditorSettings(doc, ch)
        My.Settings.ProjectSettingsXML = doc.InnerXml
    End Sub

    ''' <summary>
    ''' Each folder's text is made absolute again against RasMapFilename, so RasMapFilename must
    ''' already point at the project being loaded. Keys found in the XML overwrite existing entries;
    ''' keys not in the XML remain.
    ''' </summary>
    Public Shared Sub LoadSettingsFromXML(node As Xml.XmlNode)
        Dim ch As Xml.XmlNode = node.SelectSingleNode("CurrentSettings")
        If ch IsNot Nothing Then
            XMLLoad_ProjectSettings(ch)
            'saved folders
            Dim f = ch.SelectSingleNode("Folders")
            If f IsNot Nothing Then
                For Each n As Xml.XmlNode In f.ChildNodes
                    Dim key = n.Name
                    Dim value = n.InnerText
                    _savedFolders(key) = Utilities.Path.MakeAbsolute(value, RasMapFilename)
                Next
            End If
        End If


    End Sub

    ''' <summary>
    ''' Empty settings or malformed XML leave current values as they are because exceptions are
    ''' swallowed. A group that fails partway keeps whatever it had loaded before the failure.
    ''' </summary>
    Public Shared Sub LoadGlobalSettings()
        Try
            Dim s = My.Settings.ProjectSettingsXML
            If String.IsNullOrEmpty(s) Then Exit Sub
            Dim doc As New Xml.XmlDocument
            doc.LoadXml(s)
            Dim ch As Xml.XmlNode = doc.SelectSingleNode("GlobalSettings")

            If ch IsNot Nothing Then
                XMLLoad_GlobalGeneralSettings(ch)
                XMLLoad_RASLayerSettings(ch)
                XMLLoad_EditorSettings(ch)
            End If
        Catch ex As Exception

        End Try
    End Sub


#End Region

#Region "Saved Folders"
    Public Shared Property TerrainSourceFolder As String
        Get
            Dim s = ""
            ' TryGetValue resets s to Nothing when the key is missing, so these folder getters
            ' return Nothing for a folder that was never saved.
            _savedFolders.TryGetValue("TerrainSourceFolder", s)
            Return s
        End Get
        Set(value As String)
            _savedFolders("TerrainSourceFolder") = value
        End Set
    End Property
    Public Shared Property TerrainDestinationFolder As String
        Get
            Dim s = ""
            _savedFolders.TryGetValue("TerrainDestinationFolder", s)
            Return s
        End Get
        Set(value As String)
            _savedFolders("TerrainDestinationFolder") = value
        End Set
    End Property

    Public Shared Property LandCoverSourceFolder As String
        Get
            Dim s = ""
            _savedFolders.TryGetValue("LandCoverSourceFolder", s)
            Return s
        End Get
        Set(value As String)
            _savedFolders("LandCoverSourceFolder") = value
        End Set
    End Property
    Public Shared Property LandCoverDestinationFolder As String
        Get
            Dim s = ""
            _savedFolders.TryGetValue("LandCoverDestinationFolder", s)
            Return s
        End Get
        Set(value As String)
            _savedFolders("LandCoverDestinationFolder") = value
        End Set
    End Property

    Public Shared Property SaveAsFolder As String
        Get
            Dim s = ""
            _savedFolders.TryGetValue("SaveAsFolder", s)
            Return s
        End Get
        Set(value As String)
            _savedFolders("SaveAsFolder") = value
        End Set
    End Property

    Public Shared Property AddDataFolder As String
        Get
            Dim s = ""
            _savedFolders.TryGetValue("AddDataFolder", s)
            Return s
        End Get
        Set(value As String)
            _savedFolders("AddDataFolder") = value
        End Set
    End Property

    ''' <summary>
    ''' Per-project remembered folders keyed by name. It is declared last but initialized with the
    ''' other shared fields, before the shared constructor body runs, so it exists before any member
    ''' uses it.
    ''' </summary>
    Private Shared _savedFolders As New Dictionary(Of String, String)
#End Region

#Region "Mesh Rendering Settings"
    Public Enum FacePointComputeMethod
        FaceTrueVelocityWeighted
        FacePerpLeastSquaresWeighted
    End Enum

    Public Enum VelocityRenderMethod
        OldFacepoint
        CIndependent
        CAveraged
        CandH
    End Enum

    Public Enum CellRenderMethod
        Pretty
        AsComputed
    End Enum

    Public Enum FaceWSMethod
        Ben
        Adjusted
    End Enum

    Public Enum CellStencilMethod
        JustFacepoints
        WithFaces
    End Enum

    Public Enum FacepointAdjustmentMethod
        None
        DragAverage
    End Enum
    Public Enum ShallowBehavior
        None
        ReduceToHorizontal
    End Enum

    ''' <summary>
    ''' The starting values equal the SetHybridRenderingMode preset, so IsHybridRenderingMode is
    ''' True at start-up. FacePointMode, VelocityRenderMode and FaceWSMode are not touched by any
    ''' preset.
    ''' </summary>
    Public Shared FacePointMode As FacePointComputeMethod = FacePointComputeMethod.FaceTrueVelocityWeighted
    Public Shared VelocityRenderMode As VelocityRenderMethod = VelocityRenderMethod.CAveraged
    Public Shared CellRenderMode As CellRenderMethod = CellRenderMethod.Pretty
    Public Shared FaceWSMode As FaceWSMethod = FaceWSMethod.Adjusted
    Public Shared CellStencilMode As CellStencilMethod = CellStencilMethod.WithFaces
    Public Shared FacepointAdjustmentMode As FacepointAdjustmentMethod = FacepointAdjustmentMethod.DragAverage
    Public Shared ShallowBehaviorMode As ShallowBehavior = ShallowBehavior.ReduceToHorizontal

    ''' <summary>
    ''' Indicators for whether to use the updated lookup table method for copying values into
    ''' result arrays for samples, representations and most warping.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared UseMarksNewWarpMethod As Boolean = False

    ''' <summary>
    ''' Each preset sets four settings together. The horizontal and sloping presets differ only in
    ''' CellRenderMode.
    ''' </summary>
    Public Shared Sub SetHorizontalRenderingMode()
        CellRenderMode = CellRenderMethod.AsComputed
        FacepointAdjustmentMode = FacepointAdjustmentMethod.None
        ShallowBehaviorMode = ShallowBehavior.None
        CellStencilMode = CellStencilMethod.JustFacepoints
    End Sub

    Public Shared Function IsHorizontalRenderingMode() As Boolean
        ' Tests only CellRenderMode, the one setting that separates this preset from the sloping
        ' one.
        Return CellRenderMode = CellRenderMethod.AsComputed
    End Function

    Public Shared Sub SetSlopingRenderingMode()
        CellRenderMode = CellRenderMethod.Pretty
        FacepointAdjustmentMode = FacepointAdjustmentMethod.None
        ShallowBehaviorMode = ShallowBehavior.None
        CellStencilMode = CellStencilMethod.JustFacepoints
    End Sub

    Public Shared Function IsSlopingRenderingMode() As Boolean
        ' Tests only FacepointAdjustmentMode. The horizontal preset also sets it to None, so this
        ' returns True after SetHorizontalRenderingMode as well.
        Return FacepointAdjustmentMode = FacepointAdjustmentMethod.None
    End Function

    Public Shared Sub SetHybridRenderingMode()
        CellRenderMode = CellRenderMethod.Pretty
        FacepointAdjustmentMode = FacepointAdjustmentMethod.DragAverage
        ShallowBehaviorMode = ShallowBehavior.ReduceToHorizontal
        CellStencilMode = CellStencilMethod.WithFaces
    End Sub

    Public Shared Function IsHybridRenderingMode() As Boolean
        ' True at start-up, because the field defaults match the hybrid preset.
        Return FacepointAdjustmentMode = FacepointAdjustmentMethod.DragAverage
    End Function

#End Region

#Region "Default surface fills"
    ''' <summary>
    ''' The user's default surface fills, set on the options' map surface fill page: one per results
    ''' map type and one per layer type. Layers without a stored default use their built-in fill.
    ''' </summary>
    Public Class MapTypeSurfaceFill
        ''' <summary>
        ''' Keyed by map type value and by exact layer Type. A subclass does not inherit a fill
        ''' stored for its base class.
        ''' </summary>
        Private Shared ReadOnly _byMapType As New Dictionary(Of Mapping.MapTypes, ISurfaceFill)
        Private Shared ReadOnly _byLayerType As New Dictionary(Of Type, ISurfaceFill)
        ''' <summary>Open MapTypeSurfaceFillTemporaryAllDefaults scopes; while any is open no stored default is found.</summary>
        Private Shared _allDefaultsScopes As Integer

        Public Shared Function TryGetDefaultSurfaceFillForMapName(mapType As Mapping.MapTypes, ByRef surfaceFill As ISurfaceFill) As Boolean
            ' Any open all-defaults scope hides every stored fill, and a Nothing map type counts
            ' as not found.
            If _allDefaultsScopes > 0 OrElse mapType Is Nothing Then Return False
            Return _byMapType.TryGetValue(mapType, surfaceFill)
        End Function

        Public Shared Sub SetDefaultSurfaceFillForMapName(mapType As Mapping.MapTypes, surfaceFill As ISurfaceFill)
            ' Overwrites any earlier default for the same map type.
            _byMapType(mapType) = surfaceFill
        End Sub

        Public Shared Function TryGetDefaultSurfaceFillForLayer(layerType As Type, ByRef surfaceFill As ISurfaceFill) As Boolean
            If _allDefaultsScopes > 0 Then Return False
            Return _byLayerType.TryGetValue(layerType, surfaceFill)
        End Function

        Public Shared Sub SetDefaultSurfaceFillForLayer(layer As Layer, surfaceFill As ISurfaceFill)
            ' The key is the layer's runtime type, so a default set through one layer applies to
            ' every layer of exactly that type.
            _byLayerType(layer.GetType) = surfaceFill
        End Sub

        ''' <summary>Forgets every stored default, so all layers use their built-in fills again.</summary>
        Public Shared Sub ResetDefaults()
            ' Leaves any open all-defaults scopes as they are; only the stored fills are
            ' forgotten.
            _byMapType.Clear()
            _byLayerType.Clear()
        End Sub

        ''' <summary>
        ''' While this object exists no stored default is found, so layers reset inside its scope
        ''' take their built-in fills. Use it in a Using block.
        ''' </summary>
        Public Class MapTypeSurfaceFillTemporaryAllDefaults
            Implements IDisposable
            Private _disposed As Boolean

            Public Sub New()
                ' Opening a scope increments a shared counter, so scopes can nest or overlap.
                ' Stored fills stay hidden until every scope has been disposed.
                _allDefaultsScopes += 1
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' A second Dispose does not decrement again; otherwise stored fills would reappear
                ' while another scope is still open.
                If _disposed Then Return
                _disposed = True
                _allDefaultsScopes -= 1
            End Sub
        End Class
    End Class
#End Region

#Region "Layer Symbology"
    ''' <summary>
    ''' The symbology for map layers loaded in RASMapper, as well as layers that are within the XSEditor.
    ''' </summary>
    ''' <remarks>
    ''' This information is stored on disk in the User's file.
    ''' </remarks>
    Public Class LayerSymbology
        ''' <summary>
        ''' Current shared symbologies, started from the defaults and replaced by
        ''' XMLLoad_RASLayerSettings.
        ''' </summary>
        Public Shared Rivers As Symbology = DefaultSettings.Symbologies.Rivers
        Public Shared Junctions As Symbology = DefaultSettings.Symbologies.Junctions
        Public Shared RiverStations As Symbology = DefaultSettings.Symbologies.RiverStations
        Public Shared CrossSections As Symbology = DefaultSettings.Symbologies.CrossSections
        Public Shared BankLines As Symbology = DefaultSettings.Symbologies.Banklines
        Public Shared InterpolationSurfaceZ As Symbology = DefaultSettings.Symbologies.InterpolationSurfaceZ
        Public Shared InterpolationSurfaceM As Symbology = DefaultSettings.Symbologies.InterpolationSurfaceM
        Public Shared FlowPathLines As Symbology = DefaultSettings.Symbologies.Flowpathlines
        Public Shared Levees As Symbology = DefaultSettings.Symbologies.Levees
        Public Shared Structures As Symbology = DefaultSettings.Symbologies.Structures
        ''' <summary>
        ''' Symbology of the polygons that show structures at their plotted width: the structures' own
        ''' (outline and translucent fill), read when drawn so that a change to it shows.
        ''' </summary>
        Public Shared ReadOnly Property StructuresWidth As Symbology
            Get
                ' Returns the Structures field on every read, so a reassigned Structures symbology
                ' shows up here too.
                Return Structures
            End Get
        End Property
        Public Shared CulvertGroups As Symbology = DefaultSettings.Symbologies.CulvertGroups
        Public Shared CulvertBarrels As Symbology = DefaultSettings.Symbologies.CulvertBarrels
        Public Shared StorageAreas As Symbology = DefaultSettings.Symbologies.StorageAreas
        Public Shared D2Areas As Symbology = DefaultSettings.Symbologies.D2Areas
        Public Shared MeshPoints As Symbology = DefaultSettings.Symbologies.MeshPoints
        Public Shared Breaklines As Symbology = DefaultSettings.Symbologies.Breaklines
        Public Shared MeshRegions As Symbology = DefaultSettings.Symbologies.MeshRegions
        Public Shared LandCover As Symbology = DefaultSettings.Symbologies.LandCover
        Public Shared Errors As Symbology = DefaultSettings.Symbologies.Errors
        ''' <summary>Outlines of the blocked obstructions and ineffective flow areas drawn along cross sections.</summary>
        Public Shared BlockedObstructs As New Symbology(DefaultSettings.Symbologies.XSBlockedObstructionPen, New SolidBrush(Color.FromArgb(50, DefaultSettings.Symbologies.XSBlockedObstructionPen.Color)), PointSymbol.DefaultCircle)
        ''' <summary>
        ''' Both fills use alpha 50 over the pen color, giving a faint tint behind the outline.
        ''' </summary>
        Public Shared IneffectFlowAreas As New Symbology(DefaultSettings.Symbologies.XSIneffectivePen, New SolidBrush(Color.FromArgb(50, DefaultSettings.Symbologies.XSIneffectivePen.Color)), PointSymbol.DefaultCircle)

        Public Shared Function GetForType(layerType As Type) As Symbology
            ' Matches on the exact Type, so a subclass of a listed layer type gets the base
            ' symbology. Some types share an entry: bank stations use BankLines, and gate groups
            ' and openings use the culvert entries. Each branch returns Clone of the shared entry
            ' rather than the entry itself.
            If layerType Is GetType(RASRiver) Then Return Rivers.Clone()
            If layerType Is GetType(RASJunction) Then Return Junctions.Clone()
            If layerType Is GetType(RiverStations) Then Return RiverStations.Clone()
            If layerType Is GetType(RASXS) Then Return CrossSections.Clone()
            If layerType Is GetType(RASBankLines) Then Return BankLines.Clone()
            If layerType Is GetType(BankStationLayer) Then Return BankLines.Clone()
            If layerType Is GetType(StructureLayer) Then Return Structures.Clone()
            If layerType Is GetType(CulvertGroupLayer) Then Return CulvertGroups.Clone()
            If layerType Is GetType(CulvertBarrelLayer) Then Return CulvertBarrels.Clone()
            If layerType Is GetType(GateGroupLayer) Then Return CulvertGroups.Clone()
            If layerType Is GetType(GateOpeningLayer) Then Return CulvertBarrels.Clone()
            If layerType Is GetType(FlowPaths) Then Return FlowPathLines.Clone()
            If layerType Is GetType(RASStorageArea) Then Return StorageAreas.Clone()
            If layerType Is GetType(RASD2FlowArea) Then Return D2Areas.Clone()
            If layerType Is GetType(RASBreakLines) Then Return Breaklines.Clone()
            If layerType Is GetType(MeshRegionLayer) Then Return MeshRegions.Clone()
            If layerType Is GetType(MeshPointLayer) Then Return MeshPoints.Clone()
            If layerType Is GetType(RASXSInterpolationSurface) Then Return InterpolationSurfaceZ.Clone()
            If layerType Is GetType(RASLandCoverManningsN) Then Return LandCover.Clone()
            If layerType Is GetType(RASErrors) Then Return Errors.Clone()


            ' Any type not listed above gets a Clone of the base default symbology.
            Return DefaultSettings.Symbologies.Base.Clone()
        End Function

    End Class

#End Region


End Class
