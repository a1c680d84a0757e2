Imports HotDocument

Public Class LibTests

    <Fact>
    Public Sub SettingsRoundTripThroughTheIniFunctions()
        Dim env As New TestEnv()
        iSetmIniPath("8.0")
        ' iCopyIniFile copied the set into the app data folder and left LPSZFILENAME on the C# file.
        Assert.True(File.Exists(Path.Combine(env.AppData, "HotDocument", "Ini02", "HotDocV53.Ini")))
        ' Points the ini functions at the VB settings file for the rest of the test.
        LPSZFILENAME = "HotDocV53.Ini"

        iWriteHdIniFile("TESTKEY", "abc")
        Assert.Equal("abc", iGetHdIniFile("TESTKEY"))
        iWriteHdIniFile("TESTKEY", "def")
        Assert.Equal("def", iGetHdIniFile("TESTKEY"))
        ' A value written with quotes reads back without them.
        iWriteHdIniFile("VBVERSION", """8.0""")
        Assert.Equal("8.0", iGetHdIniFile("VBVERSION"))
        ' A missing key reads as an empty string, not Nothing.
        Assert.Equal("", iGetHdIniFile("NO_SUCH_KEY"))
        ' ADDINEXITTIME is one of the shipped settings and is not touched by the test.
        Assert.Equal("30", iGetHdIniFile("ADDINEXITTIME"))

        Dim Japanese As String = "日本語の値"
        iWriteHdIniFile("JAPANESE", Japanese)
        Assert.Equal("日本語の値", iGetHdIniFile("JAPANESE"))
        ' The variable passed to the write is left unchanged.
        Assert.Equal("日本語の値", Japanese)

        ' The same file under another case.
        LPSZFILENAME = "HOTDOCV53.INI"
        Assert.Equal("def", iGetHdIniFile("TESTKEY"))
    End Sub

    <Fact>
    Public Sub SetPreproRewritesOnlyABareTrueOrFalseCondition()
        ' Sets the shared comment sign to VB's before SetPrepro runs. Parentheses around a bare
        ' condition are dropped, while a True that sits only in a comment or on a non-#If line is
        ' left alone.
        C_COMMENT = "'"
        Assert.Equal("    #If True = True Then ' on", TestEnv.CallPrivate("SourceToText", "SetPrepro", "    #If (True) Then ' on"))
        Assert.Equal("#If False = True Then", TestEnv.CallPrivate("SourceToText", "SetPrepro", "#If False Then"))
        Assert.Equal("  #If DEBUG Then ' True", TestEnv.CallPrivate("SourceToText", "SetPrepro", "  #If DEBUG Then ' True"))
        Assert.Equal("#Const True = 1", TestEnv.CallPrivate("SourceToText", "SetPrepro", "#Const True = 1"))
        Assert.Equal(vbTab & "x = True ' #If True Then", TestEnv.CallPrivate("SourceToText", "SetPrepro", vbTab & "x = True ' #If True Then"))
    End Sub

    <Fact>
    Public Sub WaitForTheGeneratorEndsWhenTheKeyMovesOffFourOrTheTimeRunsOut()
        Dim env As New TestEnv()
        iSetmIniPath("8.0")
        SetGlobalData(Nothing, 53)

        gAddInExitTime = 30
        iWriteHdIniFile(ADDINEXECSTAT, "4")
        ' Acts as the generator: after one second it writes 0, which should end the wait well
        ' before the 30-second limit.
        Dim generator As New Threading.Thread(Sub()
                                                  Threading.Thread.Sleep(1000)
                                                  iWriteHdIniFile(ADDINEXECSTAT, "0")
                                              End Sub)
        Dim watch = Stopwatch.StartNew()
        generator.Start()
        aWaitAddIn2HotDoc(1, 1, 1)
        generator.Join()
        ' Taking about a second shows that the wait polled the key instead of returning at once.
        Assert.InRange(watch.Elapsed.TotalSeconds, 0.9, 10)

        ' With nothing writing the key, the wait gives up after gAddInExitTime, here 2 seconds,
        ' and leaves the key at 4.
        gAddInExitTime = 2
        iWriteHdIniFile(ADDINEXECSTAT, "4")
        watch.Restart()
        aWaitAddIn2HotDoc(1, 1, 1)
        Assert.InRange(watch.Elapsed.TotalSeconds, 1, 4)
        Assert.Equal("4", iGetHdIniFile(ADDINEXECSTAT))
    End Sub

End Class
