' Runs a remote export job in three blocking HTTP steps: it posts form fields to start an export,
' polls a task URL every 60 seconds until the reported state appears in a success or failure list,
' then fetches the export record to get a download URL and passes it to DownloadFilesCommand.
' Response shapes are set at run time: each JSON body is deserialized into a configured Type, and
' the task ID, export ID, state and URL are found by a recursive reflection search for a property
' name. All settings live in private fields filled by the constructor or XMLLoadTags, written back
' by XMLSaveTags and checked by ValidateArguments. Execute runs the steps directly, or inside a
' ComputeWindow that echoes progress messages when the out-of-process flag is set.
Imports Utility.Progress
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Reflection
Imports System.Net.Http.Headers

Namespace Scripting

    ''' <summary>
    ''' A Command that overrides the command name, execution, XML persistence and argument
    ''' validation for a configurable polled web export.
    ''' </summary>
    Public Class WebTaskQueryCommand
        Inherits Command

        Public Overrides ReadOnly Property CommandName As String = "WebTaskQuery"

        ''' <summary>
        ''' Element names shared by XMLSaveTags and XMLLoadTags; renaming one means elements already
        ''' saved under the old name are no longer read back.
        ''' </summary>
        Public Const sDownloadDirectory As String = "DownloadDirectory"
        Public Const sOpenInComputeWindowOutOfProcess As String = "OpenInComputeWindowOutOfProcess"
        Public Const sOpenFolderAfterDownload As String = "OpenFolderAfterDownload"
        Public Const sGenerateExportURI As String = "GenerateExportURI"
        Public Const sGenerateExportHTTPContents As String = "GenerateExportHTTPContents"
        Public Const sExportStartedResponseType As String = "ExportStartedResponseType"
        Public Const sTaskIDField As String = "TaskIDField"
        Public Const sExportIDField As String = "ExportIDField"
        Public Const sGetTaskURI As String = "GetTaskURI"
        Public Const sTaskURIFormatStr As String = "TaskURIFormatStr"
        Public Const sTaskResponseType As String = "TaskResponseType"
        Public Const sStateField As String = "StateField"
        Public Const sSuccessStates As String = "SuccessStates"
        Public Const sFailureStates As String = "FailureStates"
        Public Const sGetExportURI As String = "GetExportURI"
        Public Const sExportResponseType As String = "ExportResponseType"
        Public Const sExportURLField As String = "ExportURLField"
        Public Const sExportURIFormatStr As String = "ExportURIFormatStr"
        Public Const sAuthenticationScheme As String = "AuthenticationScheme"
        Public Const sAuthenticationParameter As String = "AuthenticationParameter"

        ''' <summary>
        ''' Chooses the windowed path in Execute. It is set to True only by
        ''' ExecuteOutOfProcessShowComputeWindow or by loading XML, is never reset, and is saved
        ''' with the other settings.
        ''' </summary>
        Private _openInComputeWindowOutOfProcess As Boolean = False

        Private _downloadDirectory As String
        Private _openFolderAfterDownload As Boolean
        Private _generateExportURI As String
        ''' <summary>
        ''' Form fields posted to start the export, encoded as application/x-www-form-urlencoded;
        ''' saved as Header elements with Key and Value attributes.
        ''' </summary>
        Private _generateExportHttpContents() As KeyValuePair(Of String, String)
        ''' <summary>
        ''' Target type for deserializing the start-export response; persisted by assembly-qualified
        ''' name so Type.GetType can resolve it on load.
        ''' </summary>
        Private _exportStartedResponseType As Type
        Private _taskIDField As String
        Private _exportIDField As String
        Private _getTaskURI As String
        ''' <summary>
        ''' Literal placeholder text inside _getTaskURI that is replaced by the task ID to form the
        ''' polling URL.
        ''' </summary>
        Private _taskURIFormatStr As String
        Private _taskResponseType As Type
        Private _stateField As String
        ''' <summary>
        ''' Terminal task states, compared by exact string match against the state read from each
        ''' poll; a state found in both lists counts as failure.
        ''' </summary>
        Private _successStates() As String
        Private _failureStates() As String
        Private _getExportURI As String
        Private _exportResponseType As Type
        Private _exportURLField As String
        Private _exportURIFormatStr As String
        ''' <summary>
        ''' The authentication header is kept as two strings so it can be written to and read from
        ''' XML, and rebuilt when needed.
        ''' </summary>
        Private _authenticationScheme As String
        Private _authenticationParameter As String


        ''' <summary>
        ''' Leaves every field at its default, so the settings must be filled in, for example by
        ''' XMLLoadTags, before ValidateArguments can return True.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Stores each argument as given, without checking. Only the scheme and parameter of the
        ''' optional header are kept; if the header's parameter is Nothing, ExecuteInternal adds no
        ''' Authorization header.
        ''' </summary>
        Public Sub New(downloadDirectory As String,
                                    generateExportURI As String,
                                    generateExportHTTPContents() As KeyValuePair(Of String, String),
                                    exportedStartedResponseType As Type,
                                    taskIDField As String,
                                    exportIDField As String,
                                    getTaskURI As String,
                                    taskURLFormatStr As String,
                                    taskResponseType As Type,
                                    stateField As String,
                                    successStates() As String,
                                    failureStates() As String,
                                    getExportURI As String,
                                    exportURIFormatStr As String,
                                    exportResponseType As Type,
                                    exportURLField As String,
                                    openFolderAfterDownload As Boolean,
                                    Optional authentication As AuthenticationHeaderValue = Nothing
                                      )

            _downloadDirectory = downloadDirectory
            _generateExportURI = generateExportURI
            _generateExportHttpContents = generateExportHTTPContents
            _exportStartedResponseType = exportedStartedResponseType
            _taskIDField = taskIDField
            _exportIDField = exportIDField
            _getTaskURI = getTaskURI
            _taskURIFormatStr = taskURLFormatStr
            _taskResponseType = taskResponseType
            _stateField = stateField
            _successStates = successStates
            _failureStates = failureStates
            _getExportURI = getExportURI
            _exportResponseType = exportResponseType
            _exportURLField = exportURLField
            _exportURIFormatStr = exportURIFormatStr

            If authentication IsNot Nothing Then
                _authenticationScheme = authentication.Scheme
                _authenticationParameter = authentication.Parameter
            End If
            _openFolderAfterDownload = openFolderAfterDownload

        End Sub

        ''' <summary>
        ''' Sets the windowed flag before starting out-of-process execution. Because the flag is
        ''' never cleared, later Execute calls on this instance also use the window, and the flag is
        ''' included when the command is saved.
        ''' </summary>
        Public Sub ExecuteOutOfProcessShowComputeWindow(Optional prog As ProgressReporter = Nothing)

            _openInComputeWindowOutOfProcess = True
            Me.ExecuteOutOfProcessAsync(prog)

        End Sub

        Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)

            If _openInComputeWindowOutOfProcess Then

                ' The window shows the run; each message reported during the run is appended
                ' through Invoke so AddLine runs on the window's thread.
                Dim w As New ComputeWindow
                Dim c As New Computable(Sub(progInner As ProgressReporter)
                                            AddHandler progInner.MessageReported, Sub(msg, msgType) w?.Invoke(Sub() w?.AddLine(msg))
                                            ExecuteInternal(progInner)
                                        End Sub, "Waiting on Download...")
                w.Run(c)

            Else
                ExecuteInternal(prog)
            End If

        End Sub

        ''' <summary>
        ''' Each step that fails reports an error through prog and returns without throwing. The
        ''' Using block disposes the HttpClient on every exit path, including those early returns.
        ''' </summary>
        Private Sub ExecuteInternal(ByRef prog As ProgressReporter)

            prog.ReportMessage("Started " & DateTime.Now.ToString(), MessageType.Info)

            'Make a request to the webservice to generate the tag and retrieve the ID of the task and the ID for the export.
            prog.ReportMessage("Sending export request...", MessageType.Info)
            ' One client is used for every request, so the Authorization header set here applies
            ' to the POST, every poll and the export GET.
            Using client As New HttpClient()

            ' Both parts must be non-Nothing here. Setting SecurityProtocol changes a process-wide
            ' ServicePointManager setting, not just this client.
            If _authenticationScheme IsNot Nothing AndAlso _authenticationParameter IsNot Nothing Then
                'Make sure we are using the most recent security protocol type.
                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue(_authenticationScheme, _authenticationParameter)
            End If

            Dim postGenerateExportResp As HttpResponseMessage
            ' The Wait call blocks the calling thread until the POST completes; the response is
            ' then read synchronously from Result.
            Using contents As New FormUrlEncodedContent(_generateExportHttpContents)
                With client.PostAsync(_generateExportURI, contents)
                    .Wait()
                    postGenerateExportResp = .Result
                End With
            End Using

            ' Any non-2xx status stops the job here, before the response body is read.
            If Not postGenerateExportResp.IsSuccessStatusCode Then
                prog.ReportError("Could not generate export.  HTTP Error:" & postGenerateExportResp.StatusCode.ToString() & " Reason: " & postGenerateExportResp.ReasonPhrase)
                Exit Sub
            End If

            ' Deserialization and both property searches share one Try, so a malformed body or a
            ' type mismatch is reported as a missing task ID.
            Dim taskIDAsObj, exportIDAsObj As Object
            Try
                Dim postGenerageExportMsgContent As Task(Of String) = postGenerateExportResp.Content.ReadAsStringAsync()
                postGenerageExportMsgContent.Wait()
                Dim exportStartedResult As Object = JsonDeserializeReflection(postGenerageExportMsgContent, _exportStartedResponseType)
                ' Each search gets its own HashSet, because the set records visited types; sharing
                ' one would make the second search skip every type the first one had visited.
                taskIDAsObj = TryFindPropertyWithName(exportStartedResult, _taskIDField, New HashSet(Of Type))
                exportIDAsObj = TryFindPropertyWithName(exportStartedResult, _exportIDField, New HashSet(Of Type))
            Catch ex As Exception
                prog.ReportError("Could not find task ID for export. Reason: " & ex.Message)
                Exit Sub
            End Try

            ' Nothing covers both an absent property and a property whose value is Nothing.
            If taskIDAsObj Is Nothing Then
                prog.ReportError("Could not find task ID for export. Reason: Could not find TaskIDField " & _taskIDField & " in response")
                Exit Sub
            End If

            If exportIDAsObj Is Nothing Then
                prog.ReportError("Could not find task ID for export. Reason: Could not find ExportIDField " & _exportIDField & " in response")
                Exit Sub
            End If

            'Monitor the task until it is complete.
            Dim state As String = ""
            Try
                Dim taskURL As String = _getTaskURI.Replace(_taskURIFormatStr, taskIDAsObj.ToString())
                ' The task URL is the GET task URI with every occurrence of the placeholder replaced
                ' by the task ID, e.g. ".../tasks/{id}" with "{id}" and ID 42 gives ".../tasks/42".
                ' Polling ends only when the state appears in one of the two lists; a state in
                ' neither keeps polling with no attempt limit. Matching is exact and
                ' case-sensitive.
                While Not _successStates.Contains(state) And Not _failureStates.Contains(state)

                    ' Each poll is a fresh GET; a non-success status ends the job at once, without
                    ' a retry.
                    Dim resp As Task(Of HttpResponseMessage) = client.GetAsync(taskURL)
                    resp.Wait()
                    Dim getTaskResp As HttpResponseMessage = resp.Result
                    If Not getTaskResp.IsSuccessStatusCode Then
                        prog.ReportError("Could not get task.  HTTP Error:" & getTaskResp.StatusCode.ToString() & " Reason: " & getTaskResp.ReasonPhrase)
                        Exit Sub
                    End If

                    Dim taskContent As Task(Of String) = getTaskResp.Content.ReadAsStringAsync()
                    taskContent.Wait()
                    Dim taskResult As Object = JsonDeserializeReflection(taskContent, _taskResponseType)

                    ' Any property type is turned into a string with ToString, so the state lists
                    ' must hold that text; for example, a numeric state of 3 must be listed as
                    ' "3".
                    state = TryFindPropertyWithName(taskResult, _stateField, New HashSet(Of Type))?.ToString()
                    If state Is Nothing Then
                        prog.ReportError("Could not find state for task.  Reason: Could not find StateField " & _stateField & " in response")
                        Exit Sub
                    End If

                    prog.ReportMessage("Current task status: " & state.ToString() & " (Last checked at " & DateTime.Now.ToString & ")", MessageType.Info)

                    ' The 60-second sleep happens only when the state is not terminal, so the loop
                    ' exits right after a terminal state without another wait. The calling thread
                    ' is blocked for the whole sleep.
                    If Not (_successStates.Contains(state) OrElse _failureStates.Contains(state)) Then
                        System.Threading.Thread.Sleep(60000)
                    End If

                End While
            Catch ex As Exception
                ' Catches exceptions from the blocking GET, from deserialization and from the
                ' reflection search during polling.
                prog.ReportError("Could not find state for task. Reason: " & ex.Message)
                Exit Sub
            End Try

            ' The loop ends normally only in a listed state, so a state that is not a failure
            ' state is treated as success; failure is checked first when a state appears in both
            ' lists.
            If _failureStates.Contains(state) Then
                prog.ReportError("Web service reported task failed.")
                Exit Sub
            End If

            'We now have hopefully succeeded and have an export ID to use to get the download URLs.
            prog.ReportMessage("Retrieving download URLs", MessageType.Info)
            Dim url As String = ""
            Try
                ' The export ID replaces every occurrence of its placeholder. For example,
                ' ".../exports/{e}" with "{e}" and ID 7 gives ".../exports/7".
                Dim getExportURL As String = _getExportURI.Replace(_exportURIFormatStr, exportIDAsObj.ToString())
                Dim resp As Task(Of HttpResponseMessage) = client.GetAsync(getExportURL)
                resp.Wait()
                Dim getExportsResponseMsg As HttpResponseMessage = resp.Result
                If Not getExportsResponseMsg.IsSuccessStatusCode Then
                    prog.ReportError("Could not get export.  HTTP Error:" & getExportsResponseMsg.StatusCode.ToString() & " Reason: " & getExportsResponseMsg.ReasonPhrase)
                    Exit Sub
                End If

                Dim getExportsResponseMsgContent As Task(Of String) = getExportsResponseMsg.Content.ReadAsStringAsync()
                getExportsResponseMsgContent.Wait()
                Dim exportResult As Object = JsonDeserializeReflection(getExportsResponseMsgContent, _exportResponseType)

                ' Only the first property found with that name is used; a Nothing value is
                ' reported below as a missing URL field.
                url = TryFindPropertyWithName(exportResult, _exportURLField, New HashSet(Of Type))?.ToString()
            Catch ex As Exception
                prog.ReportError("Could not find url for export. Reason: " & ex.Message)
                Exit Sub
            End Try


            If url Is Nothing Then
                prog.ReportError("Could not find url for export. Reason: Could not find ExportURLField " & _exportURLField & " in response")
                Exit Sub
            End If

            Dim authentication As AuthenticationHeaderValue = Nothing
            ' Unlike the check before the requests, this one also rejects empty strings, so an
            ' empty scheme or parameter means the download is made without authentication.
            If Not String.IsNullOrEmpty(_authenticationScheme) AndAlso Not String.IsNullOrEmpty(_authenticationParameter) Then
                authentication = New AuthenticationHeaderValue(_authenticationScheme, _authenticationParameter)
            End If

            'Download the file
            Dim cmd As New DownloadFilesCommand(_downloadDirectory, {url.ToString()}, _openFolderAfterDownload, authentication)
            Dim worked As Boolean
            Dim urls() As String
            ' The validation result and the URL array are passed out of the lambda through the
            ' closure into worked and urls.
            SimpleComputeWindow.Compute(Sub(progInner)
                                            worked = cmd.TryGetValidatedURLs(urls, progInner)
                                        End Sub, "Retrieving Files...", Nothing, False)

            ' When validation fails, this method ends here without reporting an error of its own.
            If worked Then
                'DONE
                prog.ReportMessage("Download manager will take over from here.  You can close this window now.", MessageType.Info)
                ' From here the download is handled by DownloadFilesCommand, which takes the same
                ' directory, URL, open-folder flag and authentication.
                cmd.ExecuteOutOfProcessShowComputeWindow(Nothing, True)
            End If
            End Using


        End Sub


        'Calls JsonConvert.DeserializeObject with a type that is only known at runtime.
        Private Function JsonDeserializeReflection(postGenerateExportMsgContent As Task(Of String), genericType As Type) As Object

            ' Looks up JsonConvert's public methods named DeserializeObject, takes the first
            ' generic one, closes it over genericType and invokes it as a static method with the
            ' body string. The task passed in has already been waited on, so reading Result does
            ' not block. All three response types go through this method.
            Dim allMeths As MethodInfo() = GetType(JsonConvert).GetMethods()
            Dim deserializeMethods = allMeths.Where(Function(x) x.Name = "DeserializeObject")
            Return deserializeMethods.FirstOrDefault(Function(x) x.IsGenericMethod()).MakeGenericMethod(genericType).Invoke(Nothing, {postGenerateExportMsgContent.Result})

        End Function


        'navigates the object looking for a property with the name given.  Returns the first match.
        Private Function TryFindPropertyWithName(obj As Object, propName As String, seenTypes As HashSet(Of Type)) As Object

            ' A depth-first search over public properties in the order GetProperties returns them.
            ' The getter of each visited property runs before its name is checked. A name match
            ' returns its value at once, even when that value is Nothing, which ends the search.
            ' seenTypes limits each type to one visit per search, which also stops cycles. For
            ' example, if Items holds two Item objects and the first one's match is Nothing, that
            ' Nothing is returned; if the first Item has no match at all, the second is skipped
            ' because its type was already seen.
            If obj Is Nothing Then Return Nothing
            If seenTypes.Contains(obj.GetType) Then Return Nothing
            seenTypes.Add(obj.GetType)
            For Each pi As PropertyInfo In obj.GetType.GetProperties()
                Dim val As Object = pi.GetValue(obj, Nothing)
                If pi.Name = propName Then
                    Return val
                Else
                    ' Primitives and strings are leaves. Without the String check, a string would
                    ' be treated as an IEnumerable of characters. Non-primitive value types such
                    ' as DateTime are still searched.
                    If Not pi.PropertyType.IsPrimitive AndAlso pi.PropertyType IsNot GetType(String) Then

                        ' Each element of a collection is searched in turn, and the first
                        ' non-Nothing hit wins. A Nothing value falls to the object branch, which
                        ' returns Nothing at once.
                        If val IsNot Nothing AndAlso GetType(IEnumerable).IsAssignableFrom(pi.PropertyType) Then
                            Dim tryVal As Object
                            For Each o As Object In CType(val, IEnumerable)
                                tryVal = TryFindPropertyWithName(o, propName, seenTypes)
                                If tryVal IsNot Nothing Then
                                    Return tryVal
                                End If
                            Next
                        Else
                            'Try as object
                            Dim tryval As Object = TryFindPropertyWithName(val, propName, seenTypes)
                            If tryval IsNot Nothing Then
                                Return tryval
                            End If
                        End If
                    End If

                End If
            Next

            Return Nothing

        End Function

        Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Writes each setting as a child element. Types are stored as assembly-qualified names.
        ''' The download directory is written only when it is set, and the authentication pair only
        ''' when both parts are non-empty.
        ''' </summary>
        Protected Overrides Sub XMLSaveTags(parentEle As XElement)

            If _downloadDirectory IsNot Nothing Then
                parentEle.Add(New XElement(sDownloadDirectory, _downloadDirectory))
            End If

            parentEle.Add(New XElement(sOpenFolderAfterDownload, _openFolderAfterDownload))
            parentEle.Add(New XElement(sOpenInComputeWindowOutOfProcess, _openInComputeWindowOutOfProcess))

            parentEle.Add(New XElement(sGenerateExportURI, _generateExportURI))

            Dim eleGenerateExportHTTPContents As New XElement(sGenerateExportHTTPContents)
            parentEle.Add(eleGenerateExportHTTPContents)
            ' Each form field becomes a Header element with Key and Value attributes, in array
            ' order, which XMLLoadTags reads back in the same order.
            For Each kvp In _generateExportHttpContents
                Dim header As New XElement("Header")
                header.Add(New XAttribute("Key", kvp.Key))
                header.Add(New XAttribute("Value", kvp.Value))
                eleGenerateExportHTTPContents.Add(header)
            Next

            parentEle.Add(New XElement(sExportStartedResponseType, _exportStartedResponseType.AssemblyQualifiedName))
            parentEle.Add(New XElement(sTaskIDField, _taskIDField))
            parentEle.Add(New XElement(sExportIDField, _exportIDField))
            parentEle.Add(New XElement(sGetTaskURI, _getTaskURI))
            parentEle.Add(New XElement(sTaskURIFormatStr, _taskURIFormatStr))
            parentEle.Add(New XElement(sTaskResponseType, _taskResponseType.AssemblyQualifiedName))
            parentEle.Add(New XElement(sStateField, _stateField))

            Dim successStatesEle As New XElement(sSuccessStates)
            parentEle.Add(successStatesEle)
            ' Each state is written as a State element, keeping the list order.
            For Each item In _successStates
                successStatesEle.Add(New XElement("State", item))
            Next

            Dim failureStatesEle As New XElement(sFailureStates)
            parentEle.Add(failureStatesEle)
            For Each item In _failureStates
                failureStatesEle.Add(New XElement("State", item))
            Next

            parentEle.Add(New XElement(sGetExportURI, _getExportURI))
            parentEle.Add(New XElement(sExportResponseType, _exportResponseType.AssemblyQualifiedName))
            parentEle.Add(New XElement(sExportURLField, _exportURLField))
            parentEle.Add(New XElement(sExportURIFormatStr, _exportURIFormatStr))

            If Not String.IsNullOrEmpty(_authenticationScheme) AndAlso Not String.IsNullOrEmpty(_authenticationParameter) Then
                parentEle.Add(New XElement(sAuthenticationScheme, _authenticationScheme))
                parentEle.Add(New XElement(sAuthenticationParameter, _authenticationParameter))
            End If

        End Sub

        ''' <summary>
        ''' Every element is optional. An absent element leaves its field unchanged, so loading onto
        ''' an instance that already has settings only overwrites what the XML contains.
        ''' </summary>
        Protected Overrides Sub XMLLoadTags(parentEle As XElement)
            Dim ele As XElement

            ele = parentEle.Element(sDownloadDirectory)
            If ele IsNot Nothing Then
                _downloadDirectory = ele.Value
            End If

            ele = parentEle.Element(sOpenInComputeWindowOutOfProcess)
            If ele IsNot Nothing Then
                ' Boolean.TryParse sets the field to False when the text is not "True" or "False",
                ' ignoring case.
                Boolean.TryParse(ele.Value, _openInComputeWindowOutOfProcess)
            End If

            ele = parentEle.Element(sOpenFolderAfterDownload)
            If ele IsNot Nothing Then
                Boolean.TryParse(ele.Value, _openFolderAfterDownload)
            End If

            ele = parentEle.Element(sGenerateExportURI)
            If ele IsNot Nothing Then
                _generateExportURI = ele.Value
            End If

            ele = parentEle.Element(sGenerateExportHTTPContents)
            If ele IsNot Nothing Then

                Dim content As New List(Of KeyValuePair(Of String, String))
                Dim headers = ele.Elements("Header")
                If headers IsNot Nothing Then
                    For Each header In headers
                        ' A missing Key or Value attribute gives a Nothing entry, which
                        ' ValidateArguments later rejects.
                        content.Add(New KeyValuePair(Of String, String)(header.Attribute("Key")?.Value, header.Attribute("Value")?.Value))
                    Next
                End If
                _generateExportHttpContents = content.ToArray()
            End If

            ele = parentEle.Element(sExportStartedResponseType)
            If ele IsNot Nothing Then
                ' Type.GetType returns Nothing when the name cannot be resolved, for example when
                ' its assembly cannot be loaded; ValidateArguments then returns False.
                _exportStartedResponseType = Type.GetType(ele.Value)
            End If

            ele = parentEle.Element(sTaskIDField)
            If ele IsNot Nothing Then
                _taskIDField = ele.Value
            End If

            ele = parentEle.Element(sExportIDField)
            If ele IsNot Nothing Then
                _exportIDField = ele.Value
            End If

            ele = parentEle.Element(sGetTaskURI)
            If ele IsNot Nothing Then
                _getTaskURI = ele.Value
            End If

            ele = parentEle.Element(sTaskURIFormatStr)
            If ele IsNot Nothing Then
                _taskURIFormatStr = ele.Value
            End If

            ele = parentEle.Element(sTaskResponseType)
            If ele IsNot Nothing Then
                _taskResponseType = Type.GetType(ele.Value)
            End If

            ele = parentEle.Element(sStateField)
            If ele IsNot Nothing Then
                _stateField = ele.Value
            End If

            ele = parentEle.Element(sSuccessStates)
            If ele IsNot Nothing Then
                Dim content As New List(Of String)
                Dim states = ele.Elements("State")
                If states IsNot Nothing Then
                    For Each state In states
                        content.Add(state?.Value)
                    Next
                End If
                _successStates = content.ToArray()
            End If

            ele = parentEle.Element(sFailureStates)
            If ele IsNot Nothing Then
                Dim content As New List(Of String)
                Dim states = ele.Elements("State")
                If states IsNot Nothing Then
                    For Each state In states
                        content.Add(state?.Value)
                    Next
                End If
                _failureStates = content.ToArray()
            End If

            ele = parentEle.Element(sGetExportURI)
            If ele IsNot Nothing Then
                _getExportURI = ele.Value
            End If

            ele = parentEle.Element(sExportResponseType)
            If ele IsNot Nothing Then
                _exportResponseType = Type.GetType(ele.Value)
            End If

            ele = parentEle.Element(sExportURLField)
            If ele IsNot Nothing Then
                _exportURLField = ele.Value
            End If

            ele = parentEle.Element(sExportURIFormatStr)
            If ele IsNot Nothing Then
                _exportURIFormatStr = ele.Value
            End If

            ele = parentEle.Element(sAuthenticationScheme)
            If ele IsNot Nothing Then
                _authenticationScheme = ele.Value
            End If

            ele = parentEle.Element(sAuthenticationParameter)
            If ele IsNot Nothing Then
                _authenticationParameter = ele.Value
            End If

        End Sub

        ''' <summary>
        ''' Returns False on the first unmet requirement, without reporting which one through prog.
        ''' </summary>
        Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
            If String.IsNullOrEmpty(_downloadDirectory) Then
                Return False
            End If

            Try
                ' GetAccessControl throws when the directory does not exist or its access control
                ' list cannot be read; any such exception means the arguments are invalid.
                System.IO.Directory.GetAccessControl(_downloadDirectory)
            Catch ex As Exception
                Return False
            End Try

            If _generateExportHttpContents Is Nothing Then
                Return False
            End If

            ' Every form field needs a non-empty key and value; an empty array passes this check.
            For Each kvp In _generateExportHttpContents
                If String.IsNullOrEmpty(kvp.Key) Then Return False
                If String.IsNullOrEmpty(kvp.Value) Then Return False
            Next
            If String.IsNullOrEmpty(_generateExportURI) Then Return False
            If _exportStartedResponseType Is Nothing Then Return False
            If String.IsNullOrEmpty(_taskIDField) Then Return False
            If String.IsNullOrEmpty(_getTaskURI) Then Return False
            If _taskResponseType Is Nothing Then Return False
            If String.IsNullOrEmpty(_stateField) Then Return False
            If _successStates Is Nothing Then Return False
            If _failureStates Is Nothing Then Return False
            If String.IsNullOrEmpty(_getExportURI) Then Return False
            If _exportResponseType Is Nothing Then Return False
            If String.IsNullOrEmpty(_exportURLField) Then Return False
            If String.IsNullOrEmpty(_exportURIFormatStr) Then Return False

            Return True

        End Function

    End Class

End Namespace
