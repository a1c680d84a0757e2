Imports System.Reflection
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test's installed add-in: a fresh Windows folder (windir) with the shipped ini set and the
''' installer's keys, an app data folder (APPDATA), a temp folder for the export (TMPDIR_VB), a
''' documents folder (PUTTEXTDOCDIR) and the patched .AddIn file.
''' </summary>
Public Class TestEnv
    Public ReadOnly Root As String
    Public ReadOnly WinDir As String
    Public ReadOnly AppData As String
    Public ReadOnly IniDir As String
    Public ReadOnly Docs As String
    Public ReadOnly Tmp As String
    Public ReadOnly AddInFile As String

    ''' <summary>
    ''' Found by walking up from the test binaries to the folder that holds HotDocument.sln.
    ''' </summary>
    Public Shared ReadOnly RepoDir As String = FindRepoDir()
    Public Shared ReadOnly Examples As String = Path.Combine(RepoDir, "HotDocument", "tests", "Examples")

    Public Sub New()
        ' A fresh root named by a GUID for each TestEnv keeps tests out of each other's files;
        ' nothing here deletes it.
        Root = Path.Combine(Path.GetTempPath(), "hdtest-" & Guid.NewGuid().ToString("N"))
        WinDir = Path.Combine(Root, "windir")
        AppData = Path.Combine(Root, "appdata")
        ' IniDir is only named here; CopiedBefore or the add-in creates it.
        IniDir = Path.Combine(AppData, "HotDocument", "Ini02")
        Docs = Path.Combine(Root, "docs")
        Tmp = Path.Combine(Root, "tmp")
        For Each d In {WinDir, AppData, Docs, Tmp}
            Directory.CreateDirectory(d)
        Next
        For Each f In Directory.GetFiles(Path.Combine(RepoDir, "HotDocument", "src", "Ini"))
            File.Copy(f, Path.Combine(WinDir, Path.GetFileName(f)))
        Next
        ' Appends the installer's keys to both editions' settings files. NETLANG is 0 for 53 and 1
        ' for 54, and PUTTEXTDOCDIR points at this test's Docs.
        For Each Edition In {53, 54}
            File.AppendAllText(Path.Combine(WinDir, "HotDocV" & Edition & ".Ini"),
                               "NETLANG=" & (Edition - 53) & vbLf & "VBVERSION=""8.0""" & vbLf & "VSVER=2005" & vbLf &
                               "PUTTEXTDOCDIR=" & Docs & vbLf)
            ' IniDir does not exist yet, so only the Windows folder copy gets TMPDIR_VB;
            ' CopiedBefore carries it over later.
            SetSetting(Edition, "TMPDIR_VB", Tmp)
        Next
        AddInFile = Path.Combine(Root, "HotDocument.AddIn")
        ' The .AddIn template is read and written as UTF-16, with the version and this build's
        ' add-in assembly put into its placeholders.
        File.WriteAllText(AddInFile, File.ReadAllText(Path.Combine(RepoDir, "HotDocument", "src", "Etc", "HotDocument.AddIn"), Encoding.Unicode).
                          Replace("$$VSVERSION$$", "8.0").Replace("$$DLLFILENAME$$", GetType(HotDocument.Connect).Assembly.Location), Encoding.Unicode)
        ' windir and APPDATA are process-wide, so the newest TestEnv wins. The assembly's
        ' DisableTestParallelization keeps tests from racing on them.
        Environment.SetEnvironmentVariable("windir", WinDir)
        Environment.SetEnvironmentVariable("APPDATA", AppData)
    End Sub

    ''' <summary>The app data copy of the ini set, as an earlier run of the add-in left it.</summary>
    Public Sub CopiedBefore()
        Directory.CreateDirectory(IniDir)
        ' File.Copy without overwrite throws if IniDir already holds the file, so this must run at
        ' most once for each env.
        For Each f In Directory.GetFiles(WinDir)
            File.Copy(f, Path.Combine(IniDir, Path.GetFileName(f)))
        Next
    End Sub

    ''' <summary>Sets a key of the edition's settings file, in each copy there is.</summary>
    Public Sub SetSetting(ByVal Edition As Integer, ByVal Key As String, ByVal Value As String)
        For Each f In {Path.Combine(WinDir, "HotDocV" & Edition & ".Ini"), Path.Combine(IniDir, "HotDocV" & Edition & ".Ini")}
            If Not File.Exists(f) Then Continue For
            ' Drops every line that starts with Key= and appends the new one at the end, so the
            ' key ends up with exactly one line.
            Dim Lines = File.ReadAllLines(f).Where(Function(l) Not l.StartsWith(Key & "=")).ToList()
            Lines.Add(Key & "=" & Value)
            File.WriteAllLines(f, Lines)
        Next
    End Sub

    Public Function Setting(ByVal Edition As Integer, ByVal Key As String) As String
        ' Reads only the app data copy and returns the value of the first Key= line, or Nothing
        ' when there is none. It throws if that copy does not exist.
        Return File.ReadAllLines(Path.Combine(IniDir, "HotDocV" & Edition & ".Ini")).Where(Function(l) l.StartsWith(Key & "=")).Select(Function(l) l.Substring(Key.Length + 1)).FirstOrDefault()
    End Function

    ''' <summary>A file of the export, e.g. Out("WinApp", "WinApp.VBP").</summary>
    Public Function Out(ParamArray Parts() As String) As String
        Return File.ReadAllText(Path.Combine({Tmp}.Concat(Parts).ToArray()))
    End Function

    Public Shared Function CallPrivate(ByVal ModuleName As String, ByVal Name As String, ParamArray Args() As Object) As Object
        Dim t = GetType(HotDocument.Connect).Assembly.GetType("HotDocument." & ModuleName)
        ' Finds a static method by name in a HotDocument module, public or not. Args must fit its
        ' parameters, and GetMethod throws on an ambiguous overload.
        Return t.GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static).Invoke(Nothing, Args)
    End Function

    Private Shared Function FindRepoDir() As String
        Dim d = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(d, "HotDocument.sln"))
            ' TrimEnd removes the trailing / so that GetDirectoryName climbs one level at a time.
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        Loop
        Return d
    End Function
End Class
