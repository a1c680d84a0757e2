Imports System.Windows.Forms

''' <summary>
''' Each job of the add-in through Connect's Exec, as the IDE stand-in runs it on an example
''' solution; the tests read what the export wrote.
''' </summary>
Public Class ExportTests

    ''' <summary>EXECSTAT with the given positions set to 1 (21 skips the project dialog).</summary>
    Private Shared Function ExecStat(ParamArray Positions() As Integer) As String
        ' Thirty '0' characters, one for each EXECSTAT position. Positions count from 1, so
        ' ExecStat(21) sets index 20 and gives twenty zeros, a 1, then nine zeros. A position
        ' below 1 or above 30 throws IndexOutOfRangeException.
        Dim s = New String("0"c, 30).ToCharArray()
        For Each p In Positions
            s(p - 1) = "1"c
        Next
        Return New String(s)
    End Function

    ''' <summary>
    ''' CopiedBefore runs first so that SetSetting finds the app data copy and writes EXECSTAT there
    ''' as well as in the Windows folder. SetSetting skips any copy that does not exist yet.
    ''' </summary>
    Private Shared Function NewEnv(ByVal Edition As Integer, ParamArray Positions() As Integer) As TestEnv
        Dim env As New TestEnv()
        env.CopiedBefore()
        env.SetSetting(Edition, "EXECSTAT", ExecStat(Positions))
        Return env
    End Function

    ''' <summary>
    ''' The expected path of an example file, in the form the export writes it: Examples joined with
    ''' the parts, then every / turned into \. For example, Source("VBSample", "WinApp", "Form1.vb")
    ''' ends in \VBSample\WinApp\Form1.vb.
    ''' </summary>
    Private Shared Function Source(ByVal ParamArray Parts() As String) As String
        Return Path.Combine({TestEnv.Examples}.Concat(Parts).ToArray()).Replace("/", "\")
    End Function

    <Fact>
    Public Sub VisualBasicExportWritesTheProjectsSourcesAndHandOverKeys()
        Dim env = NewEnv(53, 21)
        Dim Progress As String = Nothing
        ' OnForm runs on the IDE thread at each timer tick for every visible form, so Progress
        ' ends up holding what the progress window showed at the last tick it was open.
        Dim Run = IdeRun.Exec(env, "VBSample/VBSample.sln", "HOTDOC53", OnForm:=
            Sub(f As Form)
                If TypeOf f Is HotDocument.ExecInfo Then Progress = f.Text & "|" & CType(f, HotDocument.ExecInfo).lblExecInfo.Text
            End Sub)
        ' IdeRun records the text of each message box it closes, so an empty list means none was
        ' raised.
        Assert.Empty(Run.Messages)
        ' The progress window, with its texts from the language file.
        Assert.Equal("HotDocument|ﾄﾞｷｭﾒﾝﾄ情報を出力しています。しばらくお待ち下さい。", Progress)

        ' The group file lists each project's .VBP relative to the temp folder, one line each, and
        ' Assert.Equal also checks this exact order.
        Assert.Equal({"Project=ClassLib\ClassLib.VBP", "Project=WebSite1\WebSite1.VBP", "Project=WinApp\WinApp.VBP"},
                     File.ReadAllLines(Path.Combine(env.Tmp, "VBSample.VBG")))
        ' Each Form= or Module= entry pairs the exported file name with the source's full path
        ' after a |, and the line ends with CRLF.
        Dim Vbp = env.Out("WinApp", "WinApp.VBP")
        Assert.Contains("Form=Form1,Form1.vb.FRM|" & Source("VBSample", "WinApp", "Form1.vb") & vbCrLf, Vbp)
        Assert.Contains("Module=Module1,Module1.vb.BAS|" & Source("VBSample", "WinApp", "Module1.vb") & vbCrLf, Vbp)

        ' The form's source, one output line a source line, markers where procedures start and end,
        ' the doc comment turned into comment lines before the procedure.
        Dim Frm = File.ReadAllLines(Path.Combine(env.Tmp, "WinApp", "Form1,Form1.vb.FRM"))
        Assert.Equal("Attribute VB_Name = ""Form1""", Frm(0))
        ' The begin marker is prefixed to the procedure's declaration line. Its ○-separated fields
        ' carry the access, the name, the full name and the kind.
        Dim Start = Array.FindIndex(Frm, Function(l) l.StartsWith("[[●○Procedure○Private○btnHello_Click○○WinApp.Form1.btnHello_Click○vsCMFunctionSub○3○11○]]"))
        Assert.EndsWith("    Private Sub btnHello_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHello.Click", Frm(Start))
        ' The three doc comment lines sit right before the marked line, and the parameter e, with
        ' no text, still gets its "e - " line.
        Assert.Equal({"'%%  summary : Greets the user.", "'%%  param : sender - The button", "'%%  e - "}, Frm.Skip(Start - 3).Take(3))
        ' Start + 2 skips the handler's single body line; the end marker is prefixed to End Sub
        ' itself.
        Assert.Equal("[[●○EndProcedure○]]    End Sub", Frm(Start + 2))

        ' The class listing is tab-separated: name, access, file, an empty base class field for
        ' this VB form, then full name and kind.
        Assert.StartsWith("■Form1" & vbTab & "Public" & vbTab & "Form1.vb" & vbTab & vbTab & "WinApp.Form1" & vbTab & "4" & vbTab & "Class",
                          env.Out("WinApp", "Form1,Form1.vb.LNF"))
        Assert.StartsWith("■Module1" & vbTab & "Project" & vbTab & "Module1.vb", env.Out("WinApp", "Module1,Module1.vb.MNF"))
        ' The designer listing gives one CRLF-ended line for each control: its type, two
        ' coordinate pairs, a number and its quoted Text.
        Assert.Contains("■btnHello" & vbTab & "Forms.Button" & vbTab & "(75, 23)" & vbTab & "(12, 40)" & vbTab & "1" & vbTab & """Hello""" & vbCrLf,
                        env.Out("WinApp", "Form1,Form1.Designer.vb.FNF"))
        ' The module's bare #If True is rewritten with = True appended, the rule SetPrepro follows
        ' in LibTests.
        Assert.Contains(vbCrLf & "#If True = True Then" & vbCrLf, env.Out("WinApp", "Module1,Module1.vb.BAS"))

        ' The VB hand-over key points at the group file for this multi-project solution.
        ' VBFILETYPE is 0 here, against 1 in the C# test, and TABSTOP is 4.
        Assert.Equal(env.Tmp & "\VBSample.VBG", env.Setting(53, "ADDIN2HOTDOC"))
        Assert.Equal("0", env.Setting(53, "VBFILETYPE"))
        Assert.Equal("4", env.Setting(53, "TABSTOP"))
    End Sub

    <Fact>
    Public Sub CSharpExportUsesTheCsKeysTheBaseClassAndJoinsAttributes()
        ' Edition 54 is the C# one, with NETLANG=1 as TestEnv writes it.
        Dim env = NewEnv(54, 21)
        Dim Run = IdeRun.Exec(env, "CSSample/CSSample.sln", "HOTDOC54")
        Assert.Empty(Run.Messages)

        ' One project: the .VBP itself is handed over, under the C# key.
        Assert.Equal(env.Tmp & "\CsApp\CsApp.VBP", env.Setting(54, "ADDIN2HOTDOC_CS"))
        ' The VB key stays unset, so Setting returns Nothing for it.
        Assert.Null(env.Setting(54, "ADDIN2HOTDOC"))
        Assert.Equal("1", env.Setting(54, "VBFILETYPE"))
        Assert.Contains("Form=Form1,Form1.cs.FRM|", env.Out("CsApp", "CsApp.VBP"))
        ' C# listings fill the base class field that the VB form's listing leaves empty.
        Assert.StartsWith("■Counter" & vbTab & "Public" & vbTab & "Class1.cs" & vbTab & "Object" & vbTab & "CsApp.Counter",
                          env.Out("CsApp", "Counter,Class1.cs.LNF"))
        ' A class without an access modifier keeps its base class too.
        Assert.StartsWith("■TenCounter" & vbTab & "Project" & vbTab & "TenCounter.cs" & vbTab & "Counter" & vbTab, env.Out("CsApp", "TenCounter,TenCounter.cs.LNF"))
        Dim Bas = File.ReadAllLines(Path.Combine(env.Tmp, "CsApp", "Counter,Class1.cs.BAS"))
        Assert.Equal("Attribute VB_Name = ""Counter""", Bas(0))
        ' The attribute above the method is joined onto the marked declaration line, so one
        ' exported line holds the marker, the attribute and the signature.
        Assert.Contains("[[●○Procedure○Public○Add○○CsApp.Counter.Add○vsCMFunctionFunction○6○35○]]        [Obsolete(""Use Add2"")]        public int Add(int n)", Bas)
        ' C# comment lines start with // where VB ones start with '.
        Assert.Contains("//%%  returns : The new count", Bas)
        Assert.Contains("■btnHello" & vbTab & "Forms.Button" & vbTab & "(75, 23)" & vbTab & "(12, 40)" & vbTab & "1" & vbTab & """Hello""",
                        env.Out("CsApp", "Form1,Form1.Designer.cs.FNF"))
    End Sub

    <Fact>
    Public Sub XmlExportWritesTheProjectsReferencesClassesAndFunctions()
        Dim env = NewEnv(53, 21)
        ' MAKEXML=1 adds an XML dump of each project, written to the documents folder as
        ' <name>_DTE.xml.
        env.SetSetting(53, "MAKEXML", "1")
        IdeRun.Exec(env, "VBSample/VBSample.sln", "HOTDOC53")

        Dim Xml As New XmlDocument()
        Xml.Load(Path.Combine(env.Docs, "WinApp_DTE.xml"))
        ' The root element's Name is the project file's full path, with backslashes.
        Assert.Equal(Source("VBSample", "WinApp", "WinApp.vbproj"), Xml.DocumentElement.GetAttribute("Name"))
        Assert.NotNull(Xml.SelectSingleNode("/DTE/References/Reference[@Name='System.Windows.Forms']"))
        Dim Form = Xml.SelectSingleNode("//ProjectItem[@Name='" & Source("VBSample", "WinApp", "Form1.vb") & "']")
        ' StartLine 11 is the line of the Private Sub btnHello_Click declaration in Form1.vb.
        Assert.Equal("11", Form.SelectSingleNode("CodeElement/CodeFunctions/CodeFunction[@Name='btnHello_Click']/StartLine").InnerText)
        ' The XPath takes the parameters of every function in the item, so this also proves no
        ' other function of Form1.vb carries parameters in the dump.
        Assert.Equal({"sender", "e"}, Form.SelectNodes("CodeElement/CodeFunctions/CodeFunction/FunctionParameters/FunctionParameter").Cast(Of XmlElement).Select(Function(x) x.GetAttribute("Name")))
        Assert.Equal("WinApp.Form1", Form.SelectSingleNode("CodeElement/CodeClasses/CodeClass[@Name='Form1']/FullName").InnerText)
        ' The web site's export is named by its folder, as its .VBP is.
        Assert.True(File.Exists(Path.Combine(env.Docs, "WebSite1_DTE.xml")))
        ' No file with an empty project name is written for the web site.
        Assert.False(File.Exists(Path.Combine(env.Docs, "_DTE.xml")))
    End Sub

    <Fact>
    Public Sub DesignerCaptureWaitsForTheGeneratorAndNamesThePicture()
        Dim env = NewEnv(53, 21)
        ' ADDINLAYOUTSTAT=1 turns on the designer captures, which wait for the separate generator
        ' through the ini state key.
        env.SetSetting(53, "ADDINLAYOUTSTAT", "1")
        ' Starts HotDoc.exe under mono on the VB ini with 60 as its last argument. Reading its
        ' first output line makes sure it is already watching before the export begins.
        Dim Generator = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HotDoc.exe") & """ """ & Path.Combine(env.IniDir, "HotDocV53.Ini") & """ 60") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.StartsWith("HotDoc: watching", Generator.StandardOutput.ReadLine())
        Dim Run = IdeRun.Exec(env, "VBSample/VBSample.sln", "HOTDOC53")
        ' Gives the generator up to 10 seconds to exit. The return value is ignored; the asserts
        ' below decide the outcome.
        Generator.WaitForExit(10000)

        Dim Bmp = env.Tmp & "\WinApp\Form1,Form1.vb.BMP"
        ' The BNF lists the picture's full path as one CRLF-ended line.
        Assert.Contains(Bmp & vbCrLf, env.Out("WinApp", "WinApp_Doc.BNF"))
        ' The lists hold \ paths, and the host this runs on needs / for File.Exists.
        Assert.True(File.Exists(Bmp.Replace("\", "/")))
        ' 0 means the generator moved the state key off 4. The next test shows the key stays at 4
        ' when no generator runs.
        Assert.Equal("0", env.Setting(53, "ADDINEXECSTAT"))
        ' The IDE's output shows the tool window being closed for the capture and activated again
        ' afterwards.
        Assert.Contains("closed ""ツールボックス""", Run.Output)
        Assert.Contains("activated ""ツールボックス""", Run.Output)
    End Sub

    <Fact>
    Public Sub DesignerCaptureWithoutTheGeneratorEndsOnceTheExitTimeHasPassed()
        Dim env = NewEnv(54, 21)
        env.SetSetting(54, "ADDINLAYOUTSTAT", "1")
        ' ADDINEXITTIME=2 bounds the wait for a generator that never comes.
        env.SetSetting(54, "ADDINEXITTIME", "2")
        Dim Watch = Stopwatch.StartNew()
        IdeRun.Exec(env, "CSSample/CSSample.sln", "HOTDOC54")

        ' At least the 2-second exit time, with room left for a slow machine.
        Assert.InRange(Watch.Elapsed.TotalSeconds, 2, 30)
        Assert.Equal("4", env.Setting(54, "ADDINEXECSTAT_CS"))
        ' Even without a generator, the picture is listed and the project is still handed over.
        Assert.Contains(env.Tmp & "\CsApp\Form1,Form1.cs.BMP", env.Out("CsApp", "CsApp_Doc.BNF"))
        Assert.Equal(env.Tmp & "\CsApp\CsApp.VBP", env.Setting(54, "ADDIN2HOTDOC_CS"))
    End Sub

    <Fact>
    Public Sub WebReferencesAreListedAndTheirGeneratedFileGetsTheWebListing()
        Dim env = NewEnv(53, 21)
        IdeRun.Exec(env, "VBSample/VBSample.sln", "HOTDOC53")

        Dim WebRefer = File.ReadAllLines(Path.Combine(env.Tmp, "WinApp", "WebRefer.txt"))
        ' The first line of WebRefer.txt is the reference's ■ line: name, an empty field, then the
        ' service URL. The lines after it are its files, such as the map with its generator and
        ' the generated Reference.vb.
        Assert.StartsWith("■localhost" & vbTab & vbTab & "http://localhost:1522/WebSite1/Service.asmx" & vbTab, WebRefer(0))
        Assert.StartsWith("Reference.map" & vbTab & "MSDiscoCodeGenerator" & vbTab & vbTab & "Reference.vb" & vbTab, WebRefer(1))
        ' The generated proxy class gets a .WNF listing instead of the .LNF that other classes
        ' get.
        Assert.StartsWith("■Service" & vbTab & "Public" & vbTab & "Reference.vb", env.Out("WinApp", "Service,Reference.vb.WNF"))
        Assert.False(File.Exists(Path.Combine(env.Tmp, "WinApp", "Service,Reference.vb.LNF")))
        ' The web site is found by its development server port, its code-behind file as a form.
        Assert.Contains("Form=_Default,Default.aspx.vb.FRM|", env.Out("WebSite1", "WebSite1.VBP"))
    End Sub

    <Fact>
    Public Sub TraceLogIsWrittenToTheDocumentsFolder()
        ' Position 22 is set alongside 21, which skips the project dialog; the run must still
        ' raise no message box.
        Dim env = NewEnv(53, 21, 22)
        Assert.Empty(IdeRun.Exec(env, "VBSample/VBSample.sln", "HOTDOC53").Messages)

        Dim Log = File.ReadAllText(Path.Combine(env.Docs, "WinApp_LOG.TXT"))
        ' The log holds the project's DefineConstants, then a bracketed line for each file and
        ' code element it walks.
        Assert.Contains("# 2 ####", Log)
        Assert.Contains("DefineConstants : TESTMODE=True", Log)
        Assert.Contains(" [●][FileName : [Form1.vb]", Log)
        Assert.Contains(" [要素3][WinApp.Form1 : btnHello_Click]", Log)
        Assert.Contains(" [要素2][WinApp.Form1 : System.Windows.Forms.Form]", Log)
        ' The web site's log is named by its folder.
        Assert.Contains(" [●][FileName : [Default.aspx.vb]", File.ReadAllText(Path.Combine(env.Docs, "WebSite1_LOG.TXT")))
    End Sub

    <Fact>
    Public Sub ProjectDialogExportsOnlyTheChosenProjectAndCancelExportsNothing()
        ' Without position 21 the project dialog appears, and OnForm drives it.
        Dim env = NewEnv(53)
        Dim StayedOpen As Boolean
        Dim Visits = 0
        IdeRun.Exec(env, "VBSample/VBSample.sln", "HOTDOC53", OnForm:=
            Sub(f As Form)
                ' The timer calls OnForm at each tick while the dialog is visible, so Visits
                ' counts ticks and only the first two act.
                If Not TypeOf f Is HotDocument.SelProj Then Exit Sub
                Dim Dialog = CType(f, HotDocument.SelProj)
                Visits += 1
                If Visits = 1 Then
                    ' None, then OK with nothing chosen: the dialog stays open.
                    Dialog.cmdNothing.PerformClick()
                    Dialog.cmdOK.PerformClick()
                    StayedOpen = Dialog.Visible
                ElseIf Visits = 2 Then
                    ' FindString matches the first item that starts with "WinApp(".
                    Dialog.lstProject.SetSelected(Dialog.lstProject.FindString("WinApp("), True)
                    Dialog.cmdOK.PerformClick()
                End If
            End Sub)
        Assert.True(StayedOpen)
        ' Only the chosen project reaches the group file, and no folder is made for the others.
        Assert.Equal({"Project=WinApp\WinApp.VBP"}, File.ReadAllLines(Path.Combine(env.Tmp, "VBSample.VBG")))
        Assert.False(Directory.Exists(Path.Combine(env.Tmp, "ClassLib")))

        env = NewEnv(53)
        IdeRun.Exec(env, "VBSample/VBSample.sln", "HOTDOC53", OnForm:=
            Sub(f As Form)
                ' Cancel ends the run at the dialog.
                If TypeOf f Is HotDocument.SelProj Then CType(f, HotDocument.SelProj).cmdCancel.PerformClick()
            End Sub)
        ' The temp folder stays empty and nothing is handed over.
        Assert.Empty(Directory.GetFileSystemEntries(env.Tmp))
        Assert.Null(env.Setting(53, "ADDIN2HOTDOC"))
    End Sub

    <Fact>
    Public Sub CheckedMistakesShowTheirMessageAndHandNothingOver()
        Dim env = NewEnv(53, 21)
        ' The value is quoted the way the installer writes it. 7.10 does not match the running
        ' 8.0, so the export stops with a message.
        env.SetSetting(53, "VBVERSION", """7.10""")
        Assert.Equal({"この Visual Studio のバージョン(8.0)には対応していません。"}, IdeRun.Exec(env, "VBSample/VBSample.sln", "HOTDOC53").Messages)
        Assert.Null(env.Setting(53, "ADDIN2HOTDOC"))

        env = NewEnv(53, 21)
        ' Unsaved marks Module1.vb as not saved in the IDE, and the message names both the project
        ' and the file.
        Dim Run = IdeRun.Exec(env, "VBSample/VBSample.sln", "HOTDOC53", Unsaved:=Path.Combine(TestEnv.Examples, "VBSample", "WinApp", "Module1.vb"))
        Assert.Equal({"保存されていないファイルがあります。" & vbCrLf & "プロジェクト:WinApp" & vbCrLf & "ファイル:Module1.vb" & vbCrLf & "保存してから実行して下さい。"}, Run.Messages)
        Assert.Null(env.Setting(53, "ADDIN2HOTDOC"))

        env = NewEnv(53, 21)
        ' A solution file with only its header line has no projects.
        Dim Empty = Path.Combine(env.Root, "Empty.sln")
        File.WriteAllText(Empty, "Microsoft Visual Studio Solution File, Format Version 9.00" & vbLf)
        Assert.Equal({"ソリューションにプロジェクトがありません。"}, IdeRun.Exec(env, Empty, "HOTDOC53").Messages)
        Assert.Null(env.Setting(53, "ADDIN2HOTDOC"))
    End Sub

End Class
