''' <summary>
''' Debugging routines that probe the Visual Studio automation model (EnvDTE) and report what they
''' find, either in message boxes or in a per-project text log. The log works in a fixed order.
''' PutLogInit builds the path in the shared mLogFile field and empties that file. PutLog then
''' reopens the file in append mode for each entry through sOpenAppend. PutLogInit must therefore
''' run before PutLog in a session, or entries go to whatever path mLogFile last held.
''' zPrintProperty and TestPutProp add text to a ByRef string, and TestPut builds its whole report
''' this way before writing it with one PutLog call.
''' </summary>
Module zzDebug
    Sub PromptToSaveExample(ByVal DTE As EnvDTE.DTE)
        Dim ioOperations As EnvDTE.ItemOperations
        ioOperations = DTE.ItemOperations
        ' Opens a fixed file path in the editor's code view.
        ioOperations.OpenFile("C:\Tmp\ocgen.log", EnvDTE.Constants.vsViewKindCode)
    End Sub
    Sub ListProperties(ByVal DTE As EnvDTE.DTE)
        Dim project As EnvDTE.Project
        Dim prop As EnvDTE.Property
        Dim s       As String
        Dim nProperties As EnvDTE.Properties

        For Each project In DTE.Solution.Projects
            nProperties = project.Properties
            s = project.UniqueName & vbCrLf
            For Each prop In nProperties
                ' Properties without a value, or whose value prints as empty, are skipped. One
                ' message box is shown per project.
                If Not prop.Value Is Nothing AndAlso prop.Value.ToString() <> "" Then
                    ' Each reported property becomes one line holding its name, its value and the
                    ' runtime type name of the value, separated by tabs.
                    s = s & prop.Name & vbTab & prop.Value.ToString() & vbTab & prop.Value.GetType().ToString() & vbCrLf
                End If
            Next
            MsgBox(s)
        Next
    End Sub
    'テスト用
    Sub TestAspx(ByVal nProjectItem As EnvDTE.ProjectItem)
        Dim cMax As Integer
        Dim c As Integer
        Dim s As String
        Dim sExt As String
        ' Only items whose pStrFileNameIndex result equals "aspx" go on; every other item leaves
        ' the routine at once.
        sExt = PSTRING.pStrFileNameIndex(nProjectItem.Name)
        If sExt <> "aspx" Then Exit Sub

        Dim oHTML As EnvDTE.HTMLWindow
        oHTML = nProjectItem.Document.ActiveWindow.Object
        Dim oldTab As EnvDTE.vsHTMLTabs
        ' The current tab is saved here and restored as the last step, so the user's view ends on
        ' the tab it started on.
        oldTab = oHTML.CurrentTab

        ' The window is switched to another tab so that CurrentTabObject below can be used as a
        ' TextWindow and read line by line.
        oHTML.CurrentTab = False

        Dim oWindow As EnvDTE.TextWindow
        oWindow = oHTML.CurrentTabObject
        Dim oPoint As EnvDTE.EditPoint
        oPoint = oWindow.ActivePane.StartPoint.CreateEditPoint
        oPoint.StartOfDocument()
        ' The loop count is the line number of the document's end point, so one line is read per
        ' pass. The text starts with vbCr because each line is prefixed with it.
        cMax = oPoint.Parent.EndPoint.Line
        For c = 1 To cMax
            s = s & vbCr & oPoint.GetText(oPoint.LineLength)
            oPoint.LineDown()
        Next
        MsgBox(s)

        oHTML.CurrentTab = oldTab
    End Sub
    Sub TestAspx2(ByVal nProjectItem As EnvDTE.ProjectItem)
        Dim c As Integer
        Dim s As String
        Dim sExt As String
        sExt = PSTRING.pStrFileNameIndex(nProjectItem.Name)
        If sExt <> "aspx" Then Exit Sub
        ' The elements are indexed from 1 and come from the code model of the window's whole
        ' project, not from this item alone.
        For c = 1 To nProjectItem.Document.ActiveWindow.Project.CodeModel.CodeElements.Count
            MsgBox(nProjectItem.Document.ActiveWindow.Project.CodeModel.CodeElements.Item(c).Name)
        Next
        zPrintProperty(nProjectItem.Properties, s)
    End Sub
    Sub CommandWinExample(ByVal DTE As EnvDTE.DTE)
        Dim commandWin As EnvDTE.CommandWindow
        Dim win As EnvDTE.Window

        ' The command window is found by its kind constant, and its Object is then used as a
        ' CommandWindow.
        win = DTE.Windows.Item(EnvDTE.Constants.vsWindowKindCommandWindow)

        commandWin = win.Object

        'Send input to the command window.
        commandWin.SendInput("nav http://www.microsoft.com", False)

        'Place output in the command window.
        commandWin.OutputString("This URL takes you to the main Microsoft website.")

        'Clear the command window.
        MsgBox("Clearing the Command window...")
        ' MsgBox blocks, so the window is cleared only after the user closes the message above.
        commandWin.Clear()
    End Sub
    Sub TestPutGlobals(ByVal ggs As EnvDTE.Globals)
        Dim i As Integer
        PutLogInit("TEST")
        ' With On Error Resume Next, an index that fails skips its PutLog call and the loop moves
        ' on. The fixed range 0 to 29 therefore logs at most 30 globals.
        On Error Resume Next
        For i = 0 To 29
            PutLog(i, ggs.VariableNames(i) & " : " & ggs.VariableValue(ggs.VariableNames(i)))
        Next
    End Sub
    Sub SelectedItemsExample(ByVal DTE As EnvDTE.DTE)
        Dim prjs    As EnvDTE.SelectedItem
        Dim prj     As EnvDTE.SelectedItem
        Dim prjString As String
        Dim prjColl As EnvDTE.SelectedItems

        prjColl = DTE.SelectedItems

        ' The count is shown only when several items are selected. The listing below runs in
        ' either case.
        If prjColl.MultiSelect = True Then
            MsgBox("You have " & CStr(prjColl.Count) & " items selected in Solution Explorer.")
        End If

        ' The collection is 1-based. Iterating the first item's Collection walks every selected
        ' item.
        prj = prjColl.Item(1)

        For Each prjs In prj.Collection
            prjString = prjString & prjs.Name
            ' Each entry gets either its project name or the first file name of its project item.
            ' An item with neither gets only its name and no line break, so the next name runs
            ' onto the same line.
            If Not prjs.Project Is Nothing Then
                prjString = prjString & " Project-" & prjs.Project.Name & vbCrLf
            ElseIf Not prjs.ProjectItem Is Nothing Then
                prjString = prjString & prjs.ProjectItem.FileNames(1) & vbCrLf
            End If
        Next

        MsgBox("You selected: " & prjString)
    End Sub
    Sub ConfigurationManagerExample(ByVal DTE As EnvDTE.DTE)
        Dim ggs     As EnvDTE.Globals
        ggs = DTE.Globals
        Dim i       As Integer
        PutLogInit("TEST")
        On Error Resume Next
        For i = 0 To 29
            ' Same as TestPutGlobals, but the Globals come from the DTE passed in and the
            ' separator differs.
            PutLog(i, ggs.VariableNames(i) & " ■ " & ggs.VariableValue(ggs.VariableNames(i)))
        Next
    End Sub
    Sub DebugPrintClass(ByVal nCodeClass As EnvDTE.CodeClass)
        Dim i As Integer
        Dim nElement As EnvDTE.CodeElement
        Dim nWord As Object
        Dim s As String
        Dim ss As String
        ' Errors do not stop the routine. A collection that fails to enumerate skips the statement
        ' that failed, and the routine goes on to the next step.
        On Error Resume Next
        For Each nElement In nCodeClass.ImplementedInterfaces
            ss = nCodeClass.FullName & " : " & nElement.Name
            s = "要素1"
            ' Unlike the later loops, the class and element text go in the first bracket here and
            ' the label in the second.
            PutLog(ss, s)
        Next
        For Each nElement In nCodeClass.Bases
            ss = nCodeClass.FullName & " : " & nElement.Name
            s = "要素2"
            PutLog(s, ss)
        Next
        ' Children is read by 1-based index instead of For Each.
        For i = 1 To nCodeClass.Children.Count
            ss = nCodeClass.FullName & " : " & nCodeClass.Children.Item(i).Name
            s = "要素3"
            PutLog(s, ss)
        Next
        For Each nElement In nCodeClass.DerivedTypes
            ss = nCodeClass.FullName & " : " & nElement.Name
            s = "要素4"
            PutLog(s, ss)
        Next
        For Each nWord In nCodeClass.ExtenderNames
            ss = nCodeClass.FullName & " : " & nWord
            s = "要素5"
            PutLog(s, ss)
        Next
        For Each nElement In nCodeClass.Attributes
            ss = nCodeClass.FullName & " : " & nElement.Name
            s = "要素6-1"
            PutLog(s, ss)
        Next
    End Sub
    Sub DebugPrint(ByVal nCodeElement As EnvDTE.CodeElement)
        Dim s As String
        Dim ss As String
        ' Only elements whose kind is none of the nine listed kinds are logged. For example, a
        ' class element produces nothing, while any other kind is logged.
        If (
           (nCodeElement.Kind <> EnvDTE.vsCMElement.vsCMElementStruct) And _
           (nCodeElement.Kind <> EnvDTE.vsCMElement.vsCMElementEnum) And _
           (nCodeElement.Kind <> EnvDTE.vsCMElement.vsCMElementDelegate) And
           (nCodeElement.Kind <> EnvDTE.vsCMElement.vsCMElementClass) And
           (nCodeElement.Kind <> EnvDTE.vsCMElement.vsCMElementVariable) And
           (nCodeElement.Kind <> EnvDTE.vsCMElement.vsCMElementProperty) And
           (nCodeElement.Kind <> EnvDTE.vsCMElement.vsCMElementFunction) And
           (nCodeElement.Kind <> EnvDTE.vsCMElement.vsCMElementNamespace) And
           (nCodeElement.Kind <> EnvDTE.vsCMElement.vsCMElementInterface)) Then
            ' Kind.ToString gives the enum member's name, followed by the element's full name.
            ss = nCodeElement.Kind.ToString & " : " & nCodeElement.FullName
            s = "要素"
            PutLog(ss, s)
        End If
    End Sub
    Private Sub TestPutProp(ByVal applicationObject As EnvDTE.DTE, ByVal Prop1 As String, ByVal Prop2 As String, ByRef s As String)
        Dim i   As Integer
        Dim envPro As EnvDTE.Properties
        ' Properties(category, page) returns the properties of one options page. Each one is added
        ' as a line indented by one space under a header line.
        envPro = applicationObject.Properties(Prop1, Prop2)
        s = s & "[" & Prop1 & "] [" & Prop2 & "] " & vbCrLf
        For i = 1 To envPro.Count
            ' TestPutProp has no error handler of its own. An error here returns to the On Error
            ' Resume Next in TestPut, which moves on to the next page and drops the rest of this
            ' page.
            s = s & " " & envPro.Item(i).Name & ":" & envPro.Item(i).Value.ToString & vbCrLf
        Next
    End Sub
    Sub TestPut(ByVal applicationObject As EnvDTE.DTE, ByVal nProject As EnvDTE.Project, ByVal VnfFileName As String)
        Dim s       As String
        Dim i       As Integer
        Dim nVSProject As VSLangProj.VSProject
        Dim nImports  As VSLangProj.Imports
        Dim nWebReferencesFolder As EnvDTE.ProjectItem
        Dim nProjectItem As EnvDTE.ProjectItem
        Dim nChildProjectItem As EnvDTE.ProjectItem
        Dim nConfig As EnvDTE.Configuration
        s = vbCrLf
        ' The log is named after the project. For a project that IsWebProject2005 accepts, the
        ' name is first passed through pStrURLtoBaseName. IIf evaluates both arguments either way.
        PutLogInit(IIf(IsWebProject2005(nProject), pStrURLtoBaseName(nProject.Name), nProject.Name))
        On Error Resume Next
        ' The report is split into sections 0 to 6, each opened by a marker line. It is built in
        ' memory and written as a single log entry at the end.
        s = s & "# 0 ################################################################" + vbCrLf
        zPrintProperty(nProject.Properties, s)

        s = s & "# 1 ################################################################" + vbCrLf
        zPrintProperty(applicationObject.Solution.Properties, s)

        s = s & "# 2 ################################################################" + vbCrLf
        For Each nConfig In nProject.ConfigurationManager
            ' DefineConstants is listed first for each configuration, and then all of that
            ' configuration's properties follow.
            s = s + "DefineConstants : " + nConfig.Properties.Item("DefineConstants").Value + vbCrLf
            zPrintProperty(nConfig.Properties, s)
        Next

        s = s & "# 3 ################################################################" + vbCrLf

        For i = 1 To nProject.ConfigurationManager.ActiveConfiguration.OutputGroups.Count
            s = s & nProject.ConfigurationManager.ActiveConfiguration.OutputGroups.Item(i).CanonicalName & vbCrLf
            s = s & nProject.ConfigurationManager.ActiveConfiguration.OutputGroups.Item(i).Description & vbCrLf
            s = s & nProject.ConfigurationManager.ActiveConfiguration.OutputGroups.Item(i).DisplayName & vbCrLf
            ' Only the first file name and the first URL of each output group of the active
            ' configuration are recorded.
            s = s & nProject.ConfigurationManager.ActiveConfiguration.OutputGroups.Item(i).FileNames(0) & vbCrLf
            s = s & nProject.ConfigurationManager.ActiveConfiguration.OutputGroups.Item(i).FileURLs(0) & vbCrLf
        Next

        s = s & "# 4 ################################################################" + vbCrLf
        TestPutProp(applicationObject, "Environment", "General", s)
        TestPutProp(applicationObject, "Environment", "Documents", s)
        TestPutProp(applicationObject, "Environment", "Help", s)
        TestPutProp(applicationObject, "Environment", "Keyboard", s)
        TestPutProp(applicationObject, "Environment", "ProjectsAndSolution", s)
        TestPutProp(applicationObject, "Environment", "TaskList", s)
        TestPutProp(applicationObject, "Environment", "WebBrowser", s)

        TestPutProp(applicationObject, "TextEditor", "General", s)
        TestPutProp(applicationObject, "TextEditor", "PlainText", s)

        TestPutProp(applicationObject, "FontsAndColors", "TextEditor", s)

        s = s & "# 5 ################################################################" + vbCrLf
        ' The automation object of the project is used as a VSLangProj VSProject to read its
        ' imports and its web references folder.
        nVSProject = nProject.Object
        nImports = nVSProject.Imports

        For i = 1 To nImports.Count
            s = s & nImports.Item(i).ToString & vbCrLf
        Next

        s = s & "# 6 ################################################################" + vbCrLf
        nWebReferencesFolder = nVSProject.WebReferencesFolder

        s = s & "[" & nWebReferencesFolder.Name & ":" & nWebReferencesFolder.FileCount & "]" & vbCrLf
        For Each nProjectItem In nWebReferencesFolder.ProjectItems
            s = s & nProjectItem.Name & vbCrLf
            ' For each web reference, the child items and their properties are listed one level
            ' indented.
            For Each nChildProjectItem In nProjectItem.ProjectItems
                s = s & " " & nChildProjectItem.Name & vbCrLf
                zPrintProperty(nChildProjectItem.Properties, s)
            Next
            s = s & vbCrLf
        Next

        ' The whole report goes into the first bracket of one line, and the second bracket is
        ' empty.
        PutLog(s, "")
    End Sub
    Public Sub PutLogInit(ByVal ProjName As String)
        ' The path is the directory from the PUTTEXTDOCDIR setting, a backslash, the project name
        ' and "_LOG.TXT". For example, project "App1" gives "<dir>\App1_LOG.TXT".
        mLogFile = HdLib.iGetHdIniFile("PUTTEXTDOCDIR") & "\" & ProjName & "_LOG.TXT"
        Dim f As Integer
        f = FreeFile()
        ' Opening the file for Output and closing it at once leaves an empty file, which clears
        ' any log left from an earlier run.
        FileOpen(f, mLogFile, OpenMode.Output)
        FileClose(f)
    End Sub
    Public Sub PutLog(ByRef str1 As String, ByRef str2 As String)
        Dim FileNum As Short
        Dim rv As Short
        FileNum = FreeFile()
        ' Each call takes a free file number, opens the log in append mode and closes it after one
        ' line. Every entry is therefore on disk as soon as the call returns.
        rv = sOpenAppend(mLogFile, FileNum)
        If rv Then
            MsgBox("オープンエラー:" & mLogFile)
            Exit Sub
        End If
        ' Each entry is written as " [str1][str2]".
        PrintLine(FileNum, " [" + str1 + "][" + str2 + "]")
        FileClose(FileNum)
    End Sub
    ''' <summary>
    ''' Returns ERR_CODE on any open error and NORMAL_CODE on success. PutLog treats any nonzero
    ''' result as failure.
    ''' </summary>
    Public Function sOpenAppend(ByVal FileName As String, ByRef FileNum As Short) As Short
        On Error Resume Next
        FileOpen(FileNum, FileName, OpenMode.Append)
        ' Any nonzero error number from the open counts as failure.
        If Err.Number Then
            sOpenAppend = ERR_CODE
            Exit Function
        End If
        sOpenAppend = NORMAL_CODE
    End Function
    Public Sub zPrintProperty(ByVal nProperties As EnvDTE.Properties, ByRef s As String)
        Dim prop As EnvDTE.Property
        Dim s2 As String
        On Error Resume Next
        For Each prop In nProperties
            ' A missing value is written as the word Nothing, so it can be told apart from an
            ' empty value, which shows as "[]".
            If prop.Value Is Nothing Then
                s2 = "Nothing"
            Else
                s2 = prop.Value.ToString
            End If
            ' Lines end with HdLib.C_CRLF and are added to the caller's string, so repeated calls
            ' build one long report.
            s = s & prop.Name & " : [" & s2 & "]" & HdLib.C_CRLF
        Next
    End Sub

    Private Const mLogStat As Integer = 1
    ''' <summary>
    ''' mLogFile is set only by PutLogInit and read by PutLog.
    ''' </summary>
    Private mLogFile As String
End Module
