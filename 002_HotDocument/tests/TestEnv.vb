Imports System.Diagnostics
Imports System.Reflection
Imports System.Runtime.CompilerServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh Windows folder (windir) and app data folder (APPDATA) for one test, with the shipped
''' ini set copied into the Windows folder as the setup program does.
''' </summary>
Public Class TestEnv
    Public ReadOnly Root As String
    Public ReadOnly WinDir As String
    Public ReadOnly AppData As String
    Public ReadOnly Docs As String

    Public Shared ReadOnly RepoDir As String = FindRepoDir()

    Public Sub New()
        Root = Path.Combine(Path.GetTempPath(), "hdtest-" & Guid.NewGuid().ToString("N"))
        WinDir = Path.Combine(Root, "windir")
        AppData = Path.Combine(Root, "appdata")
        Docs = Path.Combine(Root, "docs")
        Directory.CreateDirectory(WinDir)
        Directory.CreateDirectory(AppData)
        Directory.CreateDirectory(Docs)
        For Each f In Directory.GetFiles(Path.Combine(RepoDir, "002_HotDocument", "src", "Ini"))
            File.Copy(f, Path.Combine(WinDir, Path.GetFileName(f)))
        Next
        Environment.SetEnvironmentVariable("windir", WinDir)
        Environment.SetEnvironmentVariable("APPDATA", AppData)
    End Sub

    ''' <summary>The installer's keys in a settings file of the Windows folder.</summary>
    Public Sub WriteInstalled(ByVal Edition As Integer, ByVal NetLang As String, Optional ByVal Version As String = "8.0")
        Dim f = Path.Combine(WinDir, "HotDocV" & Edition & ".Ini")
        File.AppendAllText(f, "NETLANG=" & NetLang & vbLf & "VBVERSION=""" & Version & """" & vbLf &
                           "VSVER=2005" & vbLf & "PUTTEXTDOCDIR=" & Docs & vbLf)
    End Sub

    Public Shared Function CallPrivate(ByVal ModuleName As String, ByVal Name As String, ParamArray Args() As Object) As Object
        Dim t = GetType(HotDocument.Connect).Assembly.GetType("HotDocument." & ModuleName)
        Return t.GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static).Invoke(Nothing, Args)
    End Function

    Private Shared Function FindRepoDir() As String
        Dim d = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(d, "002_HotDocument"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        Loop
        Return d
    End Function
End Class
