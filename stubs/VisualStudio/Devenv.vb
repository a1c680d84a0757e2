' Stand-in for the Visual Studio IDE (devenv), the host of the add-in, which cannot be had here. It
' does the host's part as the IDE does: reads the .AddIn file, loads and connects the add-in
' (IDTExtensibility2), offers its commands, runs QueryStatus and Exec for the command named on its
' command line, and disconnects. Its DTE is built from a real solution on disk (Solution.vb, Ide.vb)
' with a code model from Roslyn (CodeModel.vb), and answers only the members that the add-in calls.
'   mono devenv.exe <file.AddIn> <solution.sln> <command> [/version:8.0] [/unsaved:<source file>]
Imports EnvDTE
Imports Extensibility
Imports Microsoft.Win32

Public Module Devenv

    Function Main(ByVal Args() As String) As Integer
        Dim IsOption = Function(a As String) Text.RegularExpressions.Regex.IsMatch(a, "^/(version|unsaved):", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim Positional = Args.Where(Function(a) Not IsOption(a)).ToArray()
        Dim Options = Args.Where(IsOption).ToDictionary(Function(a) a.Substring(1, a.IndexOf(":") - 1).ToLower(), Function(a) a.Substring(a.IndexOf(":") + 1))
        If Positional.Length <> 3 Then
            Console.Error.WriteLine("usage: devenv.exe <file.AddIn> <solution.sln> <command> [/version:8.0] [/unsaved:<source file>]")
            Return 2
        End If
        Dim Code = 0
        ' The add-in's forms need a single-threaded apartment, as in the IDE.
        Dim Ui = New Threading.Thread(Sub() Code = Run(Positional(0), Positional(1), Positional(2),
                                                       If(Options.ContainsKey("version"), Options("version"), "8.0"),
                                                       If(Options.ContainsKey("unsaved"), Options("unsaved"), Nothing)))
        Ui.SetApartmentState(Threading.ApartmentState.STA)
        Ui.Start()
        Ui.Join()
        Return Code
    End Function

    ''' <summary>
    ''' One session of the IDE on the solution: connect the add-in, run the command, disconnect.
    ''' </summary>
    Public Function Run(ByVal AddInFile As String, ByVal SlnFile As String, ByVal CommandName As String, ByVal Version As String, Optional ByVal Unsaved As String = Nothing) As Integer
        Dim Ide = New IdeModel(Version)
        If Unsaved IsNot Nothing Then Ide.Unsaved.Add(Unsaved)
        Ide.Solution = New SolutionModel(Ide, SlnFile)
        IdeModel.Report("version " & Version & ", solution " & Ide.Solution.FullName & " with " & Ide.Solution.Count & " project(s)")

        Dim Doc = XDocument.Load(AddInFile)
        Dim Field = Function(n As String) Doc.Descendants().First(Function(e) e.Name.LocalName = n).Value
        Dim HostVersion = Doc.Descendants().Where(Function(e) e.Name.LocalName = "HostApplication").Elements().First(Function(e) e.Name.LocalName = "Version").Value
        If HostVersion <> Version Then
            IdeModel.Report("the add-in " & AddInFile & " is for version " & HostVersion & "; not loaded")
            Return 1
        End If
        Dim ClassName = Field("FullClassName")
        Dim AddInInfo = New AddInModel(Field("FriendlyName"), ClassName, Field("Description"))
        Ide.AddIns.Items.Add(AddInInfo)
        Dim AddInType = Reflection.Assembly.LoadFrom(Unix(Field("Assembly"))).GetType(ClassName, True)
        Dim AddIn = CType(Activator.CreateInstance(AddInType), IDTExtensibility2)
        IdeModel.Report("loaded " & ClassName & " from " & Field("Assembly"))

        ' The add-in's commands are set up when its preload value is 1; the IDE then sets it to 0.
        Dim Custom As Array = New Object() {}
        Dim Preload = Registry.CurrentUser.CreateSubKey(Ide.RegistryRoot & "\PreloadAddinStateManaged")
        Dim ValueName = ClassName & ";" & Path.GetFullPath(AddInFile)
        If Preload.GetValue(ValueName) Is Nothing Then Preload.SetValue(ValueName, 1, RegistryValueKind.DWord)
        If CInt(Preload.GetValue(ValueName)) = 1 Then
            IdeModel.Report("OnConnection (UI setup)")
            AddIn.OnConnection(Ide.AsInterface(), ext_ConnectMode.ext_cm_UISetup, AddInInfo.AsInterface(), Custom)
            Preload.SetValue(ValueName, 0, RegistryValueKind.DWord)
        End If
        IdeModel.Report("OnConnection")
        AddIn.OnConnection(Ide.AsInterface(), ext_ConnectMode.ext_cm_Startup, AddInInfo.AsInterface(), Custom)
        AddInInfo.Connected = True
        AddIn.OnStartupComplete(Custom)

        Dim Code = 0
        Dim Command = Ide.Commands.Items.Cast(Of CommandModel).FirstOrDefault(Function(c) c.Name = CommandName Or c.Name.EndsWith("." & CommandName))
        If Command Is Nothing Then
            IdeModel.Report("no command " & CommandName)
            Code = 1
        Else
            Dim Target = CType(AddIn, IDTCommandTarget)
            Dim Status As vsCommandStatus = vsCommandStatus.vsCommandStatusUnsupported
            Target.QueryStatus(Command.Name, vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, Status, Nothing)
            IdeModel.Report("QueryStatus " & Command.Name & ": " & Status.ToString())
            If (Status And vsCommandStatus.vsCommandStatusEnabled) <> 0 Then
                Dim Handled As Boolean
                IdeModel.Report("Exec " & Command.Name)
                Target.Exec(Command.Name, vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, Handled)
                IdeModel.Report("Exec done, handled: " & Handled)
            End If
        End If

        AddIn.OnBeginShutdown(Custom)
        IdeModel.Report("OnDisconnection")
        AddIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, Custom)
        AddInInfo.Connected = False
        Preload.Close()
        Return Code
    End Function

End Module
