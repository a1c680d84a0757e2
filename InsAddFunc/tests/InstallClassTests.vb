Imports System.Configuration.Install
Imports System.Text

Public Class InstallClassTests

    Private ReadOnly RepoDir As String
    Private ReadOnly WinDir As String
    Private ReadOnly InsDir As String

    ''' <summary>
    ''' What the setup program lays out before the custom action: the install folder with
    ''' Etc\HotDocument.AddIn and Menu\SetAddinMenu.exe, the ini set in the Windows folder, and
    ''' cacls.exe on PATH.
    ''' </summary>
    Public Sub New()
        RepoDir = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up to the folder with HotDocument.sln, the same way TestEnv does.
        Do Until File.Exists(Path.Combine(RepoDir, "HotDocument.sln"))
            RepoDir = Path.GetDirectoryName(RepoDir.TrimEnd("/"c))
        Loop
        Dim Root = Path.Combine(Path.GetTempPath(), "instest-" & Guid.NewGuid().ToString("N"))
        WinDir = Path.Combine(Root, "windir")
        ' InsDir ends with /, because the setup code and the asserts append names straight onto
        ' it.
        InsDir = Path.Combine(Root, "HotDocument") & "/"
        Directory.CreateDirectory(WinDir)
        Directory.CreateDirectory(InsDir & "Etc")
        Directory.CreateDirectory(InsDir & "Menu")
        For Each f In Directory.GetFiles(Path.Combine(RepoDir, "HotDocument", "src", "Ini"))
            File.Copy(f, Path.Combine(WinDir, Path.GetFileName(f)))
        Next
        File.Copy(Path.Combine(RepoDir, "HotDocument", "src", "Etc", "HotDocument.AddIn"), InsDir & "Etc/HotDocument.AddIn")
        ' SetAddinMenu.exe is taken from the built stubs tree, so that project must be built
        ' before these tests run.
        File.Copy(Path.Combine(RepoDir, "stubs", "Tools", "SetAddinMenu", "bin", "Debug", "net48", "SetAddinMenu.exe"), InsDir & "Menu/SetAddinMenu.exe")
        Environment.SetEnvironmentVariable("windir", WinDir)
        Dim Cacls = Path.Combine(RepoDir, "stubs", "Tools", "cacls", "bin", "Debug", "net48")
        ' Puts the cacls folder first on PATH only once; later instances find it already at the
        ' front. The : separator fits the Unix hosts these tests run on.
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(Cacls) Then
            Environment.SetEnvironmentVariable("PATH", Cacls & ":" & Environment.GetEnvironmentVariable("PATH"))
        End If
    End Sub

    Private Sub Install(ByVal Lang As String)
        ' Runs the custom action in this process. Args carries the install folder, and Lang picks
        ' the edition: VB8, CS8 or VB in these tests.
        Dim Inst As New InsAddFunc.InstallClass()
        Inst.Context = New InstallContext()
        Inst.Context.Parameters("Args") = InsDir
        Inst.Context.Parameters("Lang") = Lang
        ' Install gets an empty table for its saved state.
        Inst.Install(New Hashtable())
    End Sub

    Private Function Settings(ByVal Name As String) As String
        Return File.ReadAllText(Path.Combine(WinDir, Name))
    End Function

    Private Function AddInFile() As String
        Return File.ReadAllText(InsDir & "Etc/HotDocument.AddIn", Encoding.Unicode)
    End Function

    <Theory>
    <InlineData("VB8", "HotDocV53.Ini", "NETLANG=0", "ADDINEXECSTAT=0")>
    <InlineData("CS8", "HotDocV54.Ini", "NETLANG=1", "ADDINEXECSTAT_CS=0")>
    Public Sub InstallWritesTheEditionsSettingsAndPatchesTheAddInFile(ByVal Lang As String, ByVal IniName As String, ByVal NetLang As String, ByVal ExecStat As String)
        Install(Lang)

        Dim Ini = Settings(IniName)
        ' Each expected value is followed by LF, so the key must end a line. Each edition gets its
        ' own NETLANG and its own ADDINEXECSTAT key.
        Assert.Contains(NetLang & vbLf, Ini)
        Assert.Contains(ExecStat & vbLf, Ini)
        Assert.Contains("VBVERSION=""8.0""" & vbLf, Ini)
        Assert.Contains("VSVER=2005" & vbLf, Ini)
        Assert.Contains("MAKE_CHM=False" & vbLf, Ini)
        Assert.Contains("HOTDOCINSDIR=" & InsDir & vbLf, Ini)
        ' Only checks that PUTTEXTDOCDIR has a value, since its path depends on the machine.
        Assert.Matches("PUTTEXTDOCDIR=.+\n", Ini)
        ' The settings the add-in ships are kept.
        Assert.Contains("ADDINEXITTIME=30" & vbLf, Ini)

        Dim AddIn = AddInFile()
        Assert.Contains("<Version>8.0</Version>", AddIn)
        Assert.Contains("<Assembly>" & InsDir & "HotDocument.dll</Assembly>", AddIn)
        ' No $$ placeholder is left in the .AddIn file after the version and the DLL path are
        ' filled in.
        Assert.DoesNotContain("$$", AddIn)
    End Sub

    <Fact>
    Public Sub InstallGrantsEveryoneOnlyReadOnTheLibraries()
        Dim Host = Path.Combine(RepoDir, "stubs", "Tools", "InstallUtil", "bin", "Debug", "net48", "InstallUtil.exe")
        ' Runs the installer host under mono with /Args and /Lang as switches. PATH is inherited,
        ' so the cacls on it prints each call the custom action makes.
        Dim Run = Process.Start(New ProcessStartInfo("mono", """" & Host & """ ""/Args=" & InsDir & """ /Lang=VB8 """ & GetType(InsAddFunc.InstallClass).Assembly.Location & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Output = Run.StandardOutput.ReadToEnd()
        Run.WaitForExit()

        ' Everyone gets read access (R) on the install folder's DLLs and on MSVBVM60.DLL, and no
        ' call grants full control.
        Assert.Contains("cacls.exe " & InsDir & "*.dll /C /E /G Everyone:R" & vbLf, Output)
        Assert.Contains("cacls.exe /MSVBVM60.DLL /C /E /G Everyone:R" & vbLf, Output)
        Assert.DoesNotContain("Everyone:F", Output)
    End Sub

    <Fact>
    Public Sub InstallForVisualStudio7ClearsTheLaterFunctionItemsAndLeavesTheAddInFile()
        ' A settings file for the Visual Studio 7 edition, with function items 1 and 4 set.
        File.WriteAllText(Path.Combine(WinDir, "HotDocV48.Ini"), "[HOTDOC]" & vbLf & "FUNCITEM(1)=summary" & vbLf & "FUNCITEM(4)=remarks" & vbLf)
        Install("VB")

        Dim Ini = Settings("HotDocV48.Ini")
        Assert.Contains("FUNCITEM(1)=summary" & vbLf, Ini)
        ' Items 4 to 15 are emptied, while item 1 keeps its value.
        For i = 4 To 15
            Assert.Contains("FUNCITEM(" & i & ")=" & vbLf, Ini)
        Next
        ' VBVERSION lists 7.00 and 7.10 separated by a tab.
        Assert.Contains("VBVERSION=""7.00" & vbTab & "7.10""", Ini)
        ' The .AddIn placeholders are left in place for this edition.
        Assert.Contains("$$VSVERSION$$", AddInFile())
    End Sub

End Class
