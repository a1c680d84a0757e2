Imports Microsoft.Win32

Public Class ConnectTests

    <Fact>
    Public Sub ConnectingAddsTheCommandOfEachInstalledEditionAndCopiesTheIniSetOnce()
        Dim env As New TestEnv()
        ' The C# edition is not installed: its language file is absent from the Windows folder.
        File.Delete(Path.Combine(env.WinDir, "HotDocJ54.Ini"))

        Dim Run = IdeRun.Exec(env, "VBSample/VBSample.sln", "HOTDOC54")

        Assert.Contains("command HotDocument.Connect.HOTDOC53 added", Run.Output)
        Assert.Contains("command HotDocument.Connect.HOTDOC53 put on the Tools menu", Run.Output)
        Assert.DoesNotContain("HOTDOC54 added", Run.Output)
        Assert.Contains("no command HOTDOC54", Run.Output)
        For Each f In {"HotDocV53.Ini", "HotDocJ53.Ini", "HotDocM53.Ini", "HotDocX53.Ini"}
            Assert.True(File.Exists(Path.Combine(env.IniDir, f)), f)
        Next
        ' The first copy points PUTTEXTDOCDIR at My Documents; a later start keeps the copy.
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), env.Setting(53, "PUTTEXTDOCDIR"))
        File.AppendAllText(Path.Combine(env.IniDir, "HotDocV53.Ini"), "EDITED=1" & vbLf)
        IdeRun.Exec(env, "VBSample/VBSample.sln", "HOTDOC54")
        Assert.Equal("1", env.Setting(53, "EDITED"))
    End Sub

    <Fact>
    Public Sub DisconnectingResetsThePreloadValueSoTheNextStartSetsTheCommandsUpAgain()
        Dim env As New TestEnv()
        env.CopiedBefore()
        Dim Run = IdeRun.Exec(env, "VBSample/VBSample.sln", "NONE")

        ' The IDE set the value to 0 after the UI setup; the add-in's disconnection set it back to 1.
        Assert.Contains("OnConnection (UI setup)", Run.Output)
        Dim Preload = Registry.CurrentUser.OpenSubKey("Software\Microsoft\VisualStudio\8.0\PreloadAddinStateManaged")
        Assert.Equal(1, Preload.GetValue("HotDocument.Connect;" & env.AddInFile))
        Assert.Contains("OnConnection (UI setup)", IdeRun.Exec(env, "VBSample/VBSample.sln", "NONE").Output)
    End Sub

End Class
