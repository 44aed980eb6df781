Imports System.Reflection
Imports Utility
Imports Utility.Processes
Imports Utility.Extensions
Imports System.Xml.Linq
Imports System.IO

Namespace Scripting

''' <summary>
''' Base Class for a RASMapper Command
''' </summary>
''' <remarks>
''' Intended to be some common model for command execution and for scripting - RAS Mapper 
''' will need to support some sort of Command Queue that would just fire these. Commands
''' also offer a possible mechanism to expose all RAS Mapper commands for python or other
''' scripting languages.
''' One particular need is that RAS 5.0 allows simulations with Terrain revision changes
''' during a run. It would be a good idea to have commands that would allow this to be
''' scripted and may require spinning off these commands as separate processes. When 
''' scripting, if a command needed to be spun off as a separate process, we want to know 
''' if that spun-off process worked or failed. Well, not exactly - what we'd really like
''' to know is WHY (if applicable) it failed (ie something didn't simply go up in smoke).
''' Or rather, what messages came out of it. Enhancing the Progress System to allow
''' transmission of messages across computers (essentially) is more painful than simply 
''' having a different mechanism to send back Command Results (like a message queue of 
''' command results).
''' </remarks>
Public MustInherit Class Command

    ''' <summary>
    ''' Root element of every saved command. Its Type attribute holds CommandName, which is how
    ''' XMLLoad chooses the class to build.
    ''' </summary>
    Public Const XMLTag As String = "Command"
    Private Const XMLTypeTag As String = "Type"

    ''' <summary>
    ''' Name of the RAS Mapper EXE - usde for executing commands out-of-process
    ''' </summary>
    Public Shared RASProcessEXE As String

    ''' <summary>
    ''' Maps the lower-cased CommandName to its concrete type. Lookups must lower-case the name too.
    ''' </summary>
    Private Shared _commandNameMap As Dictionary(Of String, Type)

    ''' <summary>
    ''' Acts as a reference to the type of command. And for serialization.
    ''' </summary>
    ''' <remarks>
    ''' This is different than the 0th Command line argument, which would
    ''' be along the lines of "StoreAllMaps.exe" (assuming that was the built
    ''' EXE filename). This is used more inthe context of the user interface
    ''' and how this reads in scripting languages.
    ''' </remarks>
    Public MustOverride ReadOnly Property CommandName As String

    ''' <summary>
    ''' Runs before any Command member is first used, so the map exists before XMLLoad runs. Every
    ''' concrete command is constructed once here, so its empty constructor must not throw.
    ''' </summary>
    Shared Sub New()
        ' Initialize the command names
        Command.RefreshCommandTypeList()
        ' The helper executable is expected in the same folder as this assembly.
        RASProcessEXE = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location), "RasProcess.exe")
    End Sub

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Only LoadSaveGeometry is handled, matched with case; any other cmd does nothing. The
    ''' Filename key ignores case, and if it appears more than once the last match wins.
    ''' </summary>
    Public Shared Sub Execute(cmd As String, args As Dictionary(Of String, String))
        If cmd.Equals("LoadSaveGeometry") Then
            ' Parse the argument list out.
            Dim f As String = ""
            For Each pair In args
                If pair.Key.Equals("Filename", StringComparison.InvariantCultureIgnoreCase) Then
                    f = pair.Value
                End If
            Next

            If String.IsNullOrEmpty(f) Then
                Throw New Exception("Filename argument missing")
            End If

            Dim cmdObj As New LoadSaveGeometryCommand(f)
            cmdObj.Execute()
        End If
    End Sub

    ''' <summary>
    ''' Prepare and execute the command in a separate process
    ''' </summary>
    ''' <remarks>
    ''' At debug time, this would be nice to run in a loop.
    ''' </remarks>
    Public Sub ExecuteOutOfProcess(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
        ' Serialize first. Only what XMLSaveTags writes reaches the other process.
        Dim xstore As XElement = XMLSave()

        ' Create a temporary file 
        Dim xmlCommandFile As String = Path.GetTempFileName()
        ' GetTempFileName creates the file; Save overwrites it.
        xstore.Save(xmlCommandFile)

        ' Kick off another copy of the EXE. Pray that just works.
        ProcessHelper.Run(RASProcessEXE, MakeCommandFileArgs(xmlCommandFile), reporter:=prog?.ListenToConsole)

        ' Delete the temporary file
        Try
            ' Runs after Run returns. A failed delete is ignored.
            File.Delete(xmlCommandFile)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Argument given to RASProcessEXE to name the saved command file.
    ''' </summary>
    Public Shared Function MakeCommandFileArgs(filename As String) As String
        Return "-CommandFile=" & filename.InDoubleQuotes
    End Function


    ''' <summary>
    ''' Returns the process task itself, not the cleanup continuation, so the delete can still be
    ''' pending when the caller sees completion. ContinueWith with no options runs whether the task
    ''' succeeds or faults.
    ''' </summary>
    Public Function ExecuteOutOfProcessAsync(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Task
        Dim xstore As XElement = XMLSave()

        ' Create a temporary file 
        Dim xmlCommandFile As String = Path.GetTempFileName()
        xstore.Save(xmlCommandFile)

        ' Kick off another copy of the EXE. Pray that just works.
        Dim t As Task = ProcessHelper.RunAsync(RASProcessEXE, MakeCommandFileArgs(xmlCommandFile), prog?.ListenToConsole)

        ' Delete the temporary file once the task is complete
        t.ContinueWith(Sub()
                           Try
                               File.Delete(xmlCommandFile)
                           Catch ex As Exception

                           End Try

                       End Sub)

        Return t
    End Function

    Protected MustOverride Sub XMLSaveTags(ele As XElement)

    ''' <summary>
    ''' The Type attribute is written before the subclass tags, so every saved command carries its
    ''' CommandName.
    ''' </summary>
    Public Function XMLSave() As XElement
        Dim ele As New XElement(XMLTag)
        ele.SetAttributeValue(XMLTypeTag, CommandName)
        XMLSaveTags(ele)
        Return ele
    End Function

    Protected MustOverride Sub XMLLoadTags(ele As XElement)

    Public Shared Function XMLLoad(file As String) As Command
        Return XMLLoad(XElement.Load(file))
    End Function

    ''' <summary>
    ''' Returns Nothing when the Type attribute is missing or empty, or when the name is unknown.
    ''' Name lookup ignores case.
    ''' </summary>
    Public Shared Function XMLLoad(ByVal el As XElement) As Command
        ' Load the TypeName
        Dim typeAttr = el.Attribute(XMLTypeTag)
        If typeAttr Is Nothing Then Return Nothing

        Dim cmdName As String = typeAttr.Value
        If String.IsNullOrEmpty(cmdName) Then Return Nothing

        ' cmdname to the appropriate type
        Dim cmdType As Type = Nothing
        If _commandNameMap.TryGetValue(cmdName.ToLowerInvariant(), cmdType) Then
            ' Built with the empty constructor, then filled by the subclass. Tags missing from the
            ' XML keep their constructor defaults.
            Dim cmd As Command = ConstructEmpty(cmdType)
            ' and then call the XMLLoadTags
            cmd.XMLLoadTags(el)

            Return cmd
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Rebuilds the map from scratch by scanning this assembly for concrete Command subclasses. If
    ''' two classes share a CommandName (ignoring case), the later one in GetTypes order wins.
    ''' </summary>
    Public Shared Sub RefreshCommandTypeList()
        ' Refresh the command name map, so if more types are added then 
        ' they show up in the command name right out of the box.
        _commandNameMap = New Dictionary(Of String, Type)

        Dim types As Type() = System.Reflection.Assembly.GetExecutingAssembly.GetTypes()
        ' The program that hosts this library (RasProcess) may hold commands of its own.
        Dim host As Assembly = Assembly.GetEntryAssembly()
        If host IsNot Nothing AndAlso host.GetReferencedAssemblies().Any(Function(a) a.Name = Assembly.GetExecutingAssembly.GetName.Name) Then types = types.Concat(host.GetTypes()).ToArray()
        Dim cmds As List(Of Type) = (From t In types Where t.IsClass AndAlso Not t.IsAbstract AndAlso t.IsSubclassOf(GetType(Command))).ToList

        ' we want to know what the name of the Command is,
        ' but we need an iinstance to obtain that name.
        For Each cmdt As Type In cmds
            Dim cmdPrototype As Command = ConstructEmpty(cmdt)
            _commandNameMap(cmdPrototype.CommandName.ToLowerInvariant) = cmdt
        Next

    End Sub

    ''' <summary>
    ''' Needs a public parameterless constructor. When called from the shared constructor, a throw
    ''' here surfaces as a type initialization failure.
    ''' </summary>
    Private Shared Function ConstructEmpty(cmdType As Type) As Command
        Dim ci As ConstructorInfo = cmdType.GetConstructor(Type.EmptyTypes)
        If ci Is Nothing Then
            Throw New Exception("Command type " & cmdType.FullName & " needs an explicit empty constructor.")
        End If
        Dim obj As Command = TryCast(ci.Invoke(New Object() {}), Command)
        If obj Is Nothing Then
            Throw New Exception("Command type " & cmdType.FullName & " could not be constructed with an explicit empty constructor.")
        End If
        Return obj
    End Function

    Public MustOverride Sub Execute(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)

    ''' <summary>
    ''' Finds the command by name, as XMLLoad does, and runs it with its arguments.
    ''' </summary>
    Public Shared Sub ExecuteWith(cmdName As String, kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
        Dim cmdType As Type = Nothing
        If Not _commandNameMap.TryGetValue(cmdName.ToLowerInvariant(), cmdType) Then
            prog?.ReportError("Unknown command: " & cmdName)
            Return
        End If
        ConstructEmpty(cmdType).ExecuteWith(kvpArgs, otherArgs, prog)
    End Sub

    ''' <summary>
    ''' Commands with no argument parser of their own take each key=value argument as one of
    ''' their XML tags.
    ''' </summary>
    Public Overridable Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
        XMLLoadTags(New XElement(XMLTag, From kvp In kvpArgs Select New XElement(kvp.Key, kvp.Value)))
        If ValidateArguments(prog) Then Execute(prog)
    End Sub

    ''' <summary>
    ''' Validate that the command is OK to run, reporting why not
    ''' </summary>
    Public Overridable Function ValidateArguments(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
        Dim errorMessages As New List(Of String)
        Dim ok As Boolean = IsValid(errorMessages)
        For Each msg In errorMessages
            prog?.ReportError(msg)
        Next
        Return ok
    End Function

    ''' <summary>
    ''' Validate that the command is OK to run. A command overrides this or ValidateArguments.
    ''' </summary>
    Public Overridable Function IsValid(errorMessages As List(Of String)) As Boolean
        Return ValidateArguments()
    End Function


End Class

End Namespace
