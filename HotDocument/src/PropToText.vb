' Writes the settings of a Visual Studio solution, its project and the IDE to text files for the
' rest of the program to read. aPutVbpInfo opens the target file, loads localized labels through
' HdLib and fills the code-to-text table mValueArr. It then writes label/tab/value lines and
' tab-separated records in sections divided by "[[●○" marker lines. SetNonLineData decides whether
' an entry appears at all, SetPropertyData runs a whole EnvDTE.Properties collection through it,
' and SetIndexToValue swaps coded values for label text. PutWebData writes web reference details
' to WebRefer.txt and collects generated file paths for the caller. Option Strict Off permits the
' late-bound nProject.Object calls and the implicit conversion of property values to strings and
' indexes.
Option Strict Off
Option Explicit On 
Module PropToText
    '
    ' VBP情報をテキスト･ファイルに書き込む
    ' ---------------------------------------------------------------------------
    '連番 1(1)    : "Output"
    '     2(2)    : "WebAccessMethod"
    '     3(3)    : "DefaultClientScript"
    '     4(4)    : "DefaultTargetSchema"
    '     5(5)    : "DefaultHTMLPageLayout"
    '     6(18)   : "OptionStrict"
    '     7(19)   : "OptionExplicit"
    '     8(20)   : "OptionCompare"
    '     9(86)   : "ProjectType"
    '    10(104)  : "PreferredLanguage"
    '    11(105)  : "OnStartup"
    '    12(106)  : "ViewSourceIn"
    '    13(116)  : "IndentStyle"
    '    14(123)  : "UrlBehavior"
    '
    Private Const FX_PFX As String = "PFX_"
    'Proj.Console.Output                        アプリケーション, ファイル
    '          .WebAccess.WebAccessMethod        "FrontPage", "File System"
    '          .Debugging.DefaultClientScript    "Microsoft JScript", "VBScript"
    '          .Debugging.DefaultTargetSchema    "HTML 3.2", "Internet Explorer 3.02/HTML 3.02", "Internet Explorer 4.0 DHTML", "Internet Explorer 5"
    '          .Web.DefaultHTMLPageLayout        "フローレイアウト", "グリッドレイアウト"
    '          .Build.OptionStrict               False True
    '          .Build.OptionExplicit             False True
    '          .Build.OptionCompare              Binary Text
    '          .General.ProjectType              Windows Application ActiveX Control ActiveX EXE ActiveX Document DLL Control DLL
    '          .General.PreferredLanguage        1:Visual Basic 6.0 2:Visual Basic .NET
    '          .General.OnStartup                あるオブジェクト Form1 Sub Main
    '          .General.ViewSourceIn             Web ブラウザ または Script Editor, Project Folder
    '          .TextEditor.VBSpecific.IndentStyle  Automatic None Manual
    '          .WebBrowser.UrlBehavior           Use Server Settings, Specify Behaviour
    Private mValueArr(128) As String
    '
    '   VBP情報テキスト作成 (VnfFileName に出力)
    '   (情報の品質は Version ごとに異なる。)
    ' ---------------------------------------------------------------------------
    Public Function aPutVbpInfo(ByVal applicationObject As EnvDTE.DTE, ByVal nProject As EnvDTE.Project, ByVal VnfFileName As String) As Boolean
        '
        Dim rDisp(3) As String
        Dim mOpenFnum As Integer, i As Integer
        Dim oConfig As EnvDTE.Configuration
        Dim oOutputGroup As EnvDTE.OutputGroup
        Dim oRef As VSLangProj.Reference
        Dim mVSProject As VSLangProj.VSProject
        Dim rOnOff() As String, rOptionCompare() As String, rRefType() As String
        '
        ReDim rRefType(2), rOnOff(2), rOptionCompare(2)
        ' FreeFile gives the next unused VB file number, which every Print and PrintLine below
        ' writes through until FileClose.
        mOpenFnum = FreeFile()
        '
        If sOpenOutput(VnfFileName, mOpenFnum) Then
            ' sOpenOutput reports failure by returning True, so the user sees the error with
            ' Err.Number and nothing is written.
            Call HdLib.ePutExBoxOK(E_TMPFILEOPEN, VnfFileName, Err.Number)
            Return False
        End If
        '
        rDisp(1) = HdLib.iGetLgIniFile("DisplayModel(1)")
        rDisp(2) = HdLib.iGetLgIniFile("DisplayModel(2)")
        rDisp(3) = HdLib.iGetLgIniFile("DisplayModel(3)")
        rRefType(1) = HdLib.iGetLgIniFile("ReferenceType(1)")
        rRefType(2) = HdLib.iGetLgIniFile("ReferenceType(2)")
        ' The on/off and compare labels sit at indexes 0 and 1 because the project's
        ' OptionExplicit, OptionStrict and OptionCompare values are used directly as indexes into
        ' these arrays.
        rOnOff(0) = HdLib.iGetLgIniFile("FX_OnOff(0)")
        rOnOff(1) = HdLib.iGetLgIniFile("FX_OnOff(1)")
        rOptionCompare(0) = HdLib.iGetLgIniFile("FX_OptionCompare(0)")
        rOptionCompare(1) = HdLib.iGetLgIniFile("FX_OptionCompare(1)")
        ' The table must be filled before any SetIndexToValue call, including those made later
        ' from PutWebData.
        Call SetmValueArr()
        ' From here on, a property that the IDE, solution or project does not expose raises an
        ' error. The failing statement is skipped, so only that entry is missing and the file is
        ' still closed and True returned.
        On Error Resume Next
        '
        Dim s As String
        '
        s = ""
        ' Each call adds one "label<Tab>value<CrLf>" line, or nothing when the value is empty or
        ' the label key has no text.
        s = s & SetNonLineData("FX_Name", applicationObject.Solution.FullName)
        s = s & SetNonLineData("FX_ProjName", applicationObject.Solution.Properties.Item("Name").Value)
        s = s & SetNonLineData("FX_StartupProject", applicationObject.Solution.Properties.Item("StartupProject").Value)
        ' Counts pass into the String parameter through implicit conversion, so a count of 3 is
        ' written as "3".
        s = s & SetNonLineData("FX_ProjectsCount", applicationObject.Solution.Projects.Count)
        s = s & SetNonLineData("FX_AddInsCount", applicationObject.AddIns.Count)
        s = s & SetNonLineData("FX_ProjectItemsCount", nProject.ProjectItems.Count)
        s = s & SetNonLineData("FX_URL", nProject.Properties.Item("URL").Value)
        s = s & SetNonLineData("FX_VBFileName", nProject.Properties.Item("FileName").Value)
        s = s & SetNonLineData("FX_OutputPath", nProject.ConfigurationManager.ActiveConfiguration.Properties.Item("OutputPath").Value)
        s = s & SetNonLineData("FX_OutputFileName", nProject.Properties.Item("OutputFileName").Value)
        s = s & SetNonLineData("FX_DefaultNamespace", nProject.Properties.Item("DefaultNamespace").Value)
        s = s & SetNonLineData("FX_ReferencesCount", nProject.Object.References.Count)
        s = s & SetNonLineData("FX_DefineConstants", nProject.ConfigurationManager.ActiveConfiguration.Properties.Item("DefineConstants").Value)
        s = s & SetNonLineData("FX_VBName", applicationObject.Name)
        s = s & SetNonLineData("FX_Version", applicationObject.Version)
        s = s & SetNonLineData("FX_IDEFullPath", applicationObject.FullName)
        s = s & SetNonLineData("FX_RegistryRoot", applicationObject.RegistryRoot)
        s = s & SetNonLineData("FX_Edition", applicationObject.Edition)
        ' An MDI IDE gets the rDisp(2) text; any other display mode gets rDisp(3).
        s = s & SetNonLineData("FX_DisplayModel", IIf(applicationObject.DisplayMode = EnvDTE.vsDisplay.vsDisplayMDI, rDisp(2), rDisp(3)))
        s = s & SetNonLineData("FX_HomePage", applicationObject.Properties("Environment", "WebBrowser").Item("HomePage").Value)
        s = s & SetNonLineData("FX_SearchPage", applicationObject.Properties("Environment", "WebBrowser").Item("SearchPage").Value)
        s = s & SetNonLineData("FX_ViewSourceExternalProgram", applicationObject.Properties("Environment", "WebBrowser").Item("ViewSourceExternalProgram").Value)
        s = s & SetNonLineData("FX_TabSize", gTabSize)
        s = s & SetNonLineData("FX_IndentSize", gIndentSize)
        ' The property value is converted to Integer for the index: value 1 selects the rOnOff(1)
        ' text. An index outside the array raises an error, and Resume Next then drops this line.
        s = s & SetNonLineData("FX_OptionExplicit", rOnOff(nProject.Properties.Item("OptionExplicit").Value))
        s = s & SetNonLineData("FX_OptionStrict", rOnOff(nProject.Properties.Item("OptionStrict").Value))
        s = s & SetNonLineData("FX_OptionCompare", rOptionCompare(nProject.Properties.Item("OptionCompare").Value))
        ' Print adds no line break of its own, because every entry already ends in vbCrLf.
        Call Print(mOpenFnum, s)
        '
        s = ""
        Call PrintLine(mOpenFnum, "[[●○")
        ' AddIns is indexed from 1. Each add-in becomes one line of name, Connected flag and
        ' description.
        For i = 1 To applicationObject.AddIns.Count
            s = s & applicationObject.AddIns.Item(i).Name & vbTab
            s = s & applicationObject.AddIns.Item(i).Connected.ToString() & vbTab
            ' The trimmed description goes through pStrgSub with C_CRLF and "･･", so a multi-line
            ' description does not break the one-line tab record.
            s = s & pStrgSub(Trim(applicationObject.AddIns.Item(i).Description), C_CRLF, "･･")
            Call PrintLine(mOpenFnum, s)
            s = ""
        Next
        Call PrintLine(mOpenFnum, "[[●○")
        '
        For Each oRef In nProject.Object.References
            s = s & oRef.Name & vbTab
            ' Assembly references get the rRefType(1) text and every other reference type gets
            ' rRefType(2).
            s = s & IIf((oRef.Type = VSLangProj.prjReferenceType.prjReferenceTypeAssembly), rRefType(1), rRefType(2)) & vbTab
            s = s & oRef.Version & vbTab
            s = s & oRef.Path & vbTab
            s = s & pStrgSub(Trim(oRef.Description), C_CRLF, "･･")
            Call PrintLine(mOpenFnum, s)
            s = ""
        Next
        Call PrintLine(mOpenFnum, "[[●○")
        '
        mVSProject = nProject.Object
        ' Each project-level Imports entry is written on its own line.
        For i = 1 To mVSProject.Imports.Count
            s = s & mVSProject.Imports.Item(i).ToString()
            Call PrintLine(mOpenFnum, s)
            s = ""
        Next
        Call PrintLine(mOpenFnum, "[[●○")
        '
        For Each oOutputGroup In nProject.ConfigurationManager.ActiveConfiguration.OutputGroups
            ' A group record starts with C_VIN, then the display name and description, followed by
            ' one extra line per output file with its name and URL. As a result, one PrintLine can
            ' write several lines.
            s = s & C_VIN & oOutputGroup.DisplayName & vbTab
            s = s & oOutputGroup.Description & vbTab
            For i = 0 To oOutputGroup.FileCount - 1
                s = s & vbCrLf & oOutputGroup.FileNames(i).ToString() & vbTab
                s = s & oOutputGroup.FileURLs(i).ToString()
            Next
            Call PrintLine(mOpenFnum, s)
            s = ""
        Next
        Call PrintLine(mOpenFnum, "[[●○")
        '
        Call SetPropertyData(nProject.Properties, s)
        ' The project properties are collected whole into s and printed with one Print.
        Call Print(mOpenFnum, s)
        s = ""
        Call PrintLine(mOpenFnum, "[[●○")
        ' The solution properties form their own section after the next marker.
        Call SetPropertyData(applicationObject.Solution.Properties, s)
        Call Print(mOpenFnum, s)
        s = ""
        Call PrintLine(mOpenFnum, "[[●○")
        For Each oConfig In nProject.ConfigurationManager
            ' Each configuration opens with a C_VIN-prefixed configuration-name line, followed by
            ' its properties. All configurations go into one section.
            s = s & C_VIN & SetNonLineData("PFX_Configuration", oConfig.ConfigurationName)
            Call SetPropertyData(oConfig.Properties, s)                   'EnvDTE.Properties<EnvDTE.Property>
        Next
        Call Print(mOpenFnum, s)
        s = ""
        Call PrintLine(mOpenFnum, "[[●○")
        '
        Call SetPropertyDataArgs(applicationObject, "Environment", "General", s)
        Call SetPropertyDataArgs(applicationObject, "Environment", "WebBrowser", s)
        Call SetPropertyDataArgs(applicationObject, "Environment", "TaskList", s)
        Call SetPropertyDataArgs(applicationObject, "Environment", "Documents", s)
        Call SetPropertyDataArgs(applicationObject, "FontsAndColors", "TextEditor", s)
        Call SetPropertyDataArgs(applicationObject, "Environment", "ProjectsAndSolution", s)
        Call SetPropertyDataArgs(applicationObject, "Environment", "Help", s)
        Call SetPropertyDataArgs(applicationObject, "TextEditor", "General", s)
        Call SetPropertyDataArgs(applicationObject, "TextEditor", "PlainText", s)
        ' Each SetPropertyDataArgs call first adds a C_VIN heading for its page, then all of that
        ' page's properties. The nine pages are printed together as the last section.
        Call Print(mOpenFnum, s)
        s = ""
        '
        If mCheckExecStat(X_ADDINPUTTEST) <> 0 Then Call TestPut(applicationObject, nProject, VnfFileName)
        ' TestPut, when enabled, runs while this file is still open under mOpenFnum.
        FileClose(mOpenFnum)
        '
        Return True
        '
    End Function
    '
    '
    ' SolutionProperty は、印刷すると中断する場合があるのでタブに分離して出力する
    ' ---------------------------------------------------------------------------
    Private Function SetNonLineData(ByVal Title As String, ByVal LineData As String) As String
        '
        Dim tStr As String
        '
        If LineData = "" Then                'プロジェクト PB をオープンしていない場合登録オブジェクトなし
            ' An empty value suppresses the whole line, so blank properties leave no label behind.
            SetNonLineData = ""
        Else
            ' The label comes from the language ini under Title. A key with no text also
            ' suppresses the line, so the ini controls which entries are exported.
            tStr = HdLib.iGetLgIniFileNerr(Title)
            If tStr = "" Then
                SetNonLineData = ""
            Else
                ' With Title "FX_TabSize", a label text L and gTabSize 4, the result is L, a tab,
                ' "4" and CrLf.
                SetNonLineData = tStr + vbTab + LineData + vbCrLf
            End If
        End If
        '
    End Function
    '
    Private Sub SetPropertyData(ByVal nProperties As EnvDTE.Properties, ByRef s As String)
        '
        On Error Resume Next
        Dim oProp As EnvDTE.Property
        Dim vr As String
        '
        For Each oProp In nProperties
            ' Properties whose value is Nothing are skipped, because ToString cannot be called on
            ' them.
            If oProp.Value Is Nothing Then GoTo Continue_For
            vr = oProp.Value.ToString()
            ' The key is the property name with the "PFX_" prefix, which is the same form as the
            ' mValueArr entries, so coded values can be turned into text.
            vr = SetIndexToValue(FX_PFX & oProp.Name, vr)
            ' The same prefixed name serves as the label key, so only properties that have a label
            ' in the ini are exported.
            s = s & SetNonLineData(FX_PFX & oProp.Name, vr)
Continue_For:
        Next
        '
    End Sub
    '
    Private Sub SetPropertyDataArgs(ByVal applicationObject As EnvDTE.DTE, ByVal Prop1 As String, ByVal Prop2 As String, ByRef s As String)
        Dim nProperties As EnvDTE.Properties
        nProperties = applicationObject.Properties(Prop1, Prop2)
        ' A single space is passed as the value so the page heading is not dropped as empty. The
        ' key has the form "PFX_" & Prop1 & "_" & Prop2, e.g. "PFX_Environment_General".
        s = s & C_VIN & SetNonLineData(FX_PFX & Prop1 & "_" & Prop2, " ")
        Call SetPropertyData(nProperties, s)
    End Sub
    '
    Private Function SetIndexToValue(ByVal nPropertyName As String, ByVal Value As String) As String
        Dim i As Integer
        ' All slots up to 128 are scanned, but SetmValueArr fills only 1 to 14, and slot 0 is
        ' never used.
        For i = 1 To UBound(mValueArr)
            If Not pStrArg1LCmp(nPropertyName, mValueArr(i)) Then
                ' When pStrArg1LCmp returns False for the name and a table entry, the text comes
                ' from the ini under the entry plus the raw value. For example, "PFX_OptionStrict"
                ' with value "1" reads key "PFX_OptionStrict1".
                SetIndexToValue = HdLib.iGetLgIniFileNerr(mValueArr(i) & Value)
                Exit Function
            End If
        Next
        ' Names not matched in the table keep their raw value.
        SetIndexToValue = Value
    End Function
    '
    Private Sub SetmValueArr()
        Dim i As Integer = 1
        ' The filling order follows the numbered list at the top of the module, and each entry is
        ' the prefixed property name looked up by SetIndexToValue.
        mValueArr(i) = "PFX_OutputType" : i = i + 1                            '連番 1(1)    : "Output"
        mValueArr(i) = "PFX_WebAccessMethod" : i = i + 1                       '      2(2)    : "WebAccessMethod"
        mValueArr(i) = "PFX_DefaultClientScript" : i = i + 1                   '      3(3)    : "DefaultClientScript"
        mValueArr(i) = "PFX_DefaultTargetSchema" : i = i + 1                   '      4(4)    : "DefaultTargetSchema"
        mValueArr(i) = "PFX_DefaultHTMLPageLayout" : i = i + 1                 '      5(5)    : "DefaultHTMLPageLayout"
        mValueArr(i) = "PFX_OptionStrict" : i = i + 1                          '      6(18)   : "OptionStrict"
        mValueArr(i) = "PFX_OptionExplicit" : i = i + 1                        '      7(19)   : "OptionExplicit"
        mValueArr(i) = "PFX_OptionCompare" : i = i + 1                         '      8(20)   : "OptionCompare"
        mValueArr(i) = "PFX_ProjectType" : i = i + 1                           '      9(86)   : "ProjectType"
        mValueArr(i) = "PFX_PreferredLanguage" : i = i + 1                     '     10(104)  : "PreferredLanguage"
        mValueArr(i) = "PFX_OnStartUp" : i = i + 1                             '     11(105)  : "OnStartup"
        mValueArr(i) = "PFX_ViewSourceIn" : i = i + 1                          '     12(106)  : "ViewSourceIn"
        mValueArr(i) = "PFX_IndentStyle" : i = i + 1                           '     13(116)  : "IndentStyle"
        mValueArr(i) = "PFX_UrlBehavior" : i = i + 1                           '     14(123)  : "UrlBehavior"
    End Sub
    '
    '  Web参照情報を WebRefer.txt に書き込む
    '  入力：WebClassFName
    ' ---------------------------------------------------------------------------
    Public Function PutWebData(ByVal nProject As EnvDTE.Project, ByVal WebClassFName() As String)
        Dim nProjectItem As EnvDTE.ProjectItem, nSubItem As EnvDTE.ProjectItem, nSubItem2 As EnvDTE.ProjectItem
        Dim mWebReferFnum As Short, s As String
        Dim m As Integer
        '
        Dim mVSProject As VSLangProj.VSProject
        '
        ' 親項目アイテム : App_WebReferences プロパティ Web -> WebReference, FullPath
        '
        If IsWebProject2005(nProject) Then
            ' This error setting stays in effect for the rest of the function, so in the
            ' web-project case a missing "App_WebReferences" item, or any later failure, is
            ' skipped. In the other case, errors reach the caller.
            On Error Resume Next
            nProjectItem = nProject.ProjectItems.Item("App_WebReferences")
        Else
            mVSProject = nProject.Object
            ' The other kind of project exposes its web references folder through the late-bound
            ' VSProject object.
            nProjectItem = mVSProject.WebReferencesFolder
        End If
        '
        If nProjectItem Is Nothing Then Exit Function
        '
        mWebReferFnum = FreeFile()
        '
        '
        If sOpenOutput(mPrjTmpDirName & "WebRefer.txt", mWebReferFnum) Then Exit Function
        '
        '親項目アイテムの補集
        '
        Dim c As String, fname As String
        '
        For Each nSubItem2 In nProjectItem.ProjectItems
            If IsWebProject2005(nProject) Then
                ' A web project reference line lists folder-style properties. Each value comes
                ' from GetProp, so a property the item lacks appears as an empty field between
                ' tabs.
                s = C_VIN _
                  & GetProp(nSubItem2.Properties, "FileName") & vbTab _
                  & GetProp(nSubItem2.Properties, "MergeInProgress") & vbTab _
                  & GetProp(nSubItem2.Properties, "CodeLanguage") & vbTab _
                  & GetProp(nSubItem2.Properties, "RelativeURL") & vbTab _
                  & GetProp(nSubItem2.Properties, "URL") & vbTab _
                  & GetProp(nSubItem2.Properties, "FolderType") & vbTab _
                  & GetProp(nSubItem2.Properties, "FullPath")
            Else
'Web参照の場合
                ' UrlBehavior goes through the same code-to-text table as the project properties.
                s = C_VIN _
                  & GetProp(nSubItem2.Properties, "FileName") & vbTab _
                  & SetIndexToValue("PFX_UrlBehavior", GetProp(nSubItem2.Properties, "UrlBehavior")) & vbTab _
                  & GetProp(nSubItem2.Properties, "WebReference") & vbTab _
                  & GetProp(nSubItem2.Properties, "LocalPath") & vbTab _
                  & GetProp(nSubItem2.Properties, "URL") & vbTab _
                  & GetProp(nSubItem2.Properties, "DefaultNamespace") & vbTab _
                  & GetProp(nSubItem2.Properties, "FullPath")
            End If
            '
            PrintLine(mWebReferFnum, s)
            '
            For Each nSubItem In nSubItem2.ProjectItems
                '
                c = GetProp(nSubItem.Properties, "FullPath")
                ' CustomToolOutput is the generated file's name, which is combined below with the
                ' folder of FullPath.
                fname = GetProp(nSubItem.Properties, "CustomToolOutput")

                ' A path is recorded only when both properties are present and CheckTargetFile
                ' accepts the name. Because And does not short-circuit, CheckTargetFile is called
                ' even for an empty name.
                If c <> "" And fname <> "" And CheckTargetFile(fname) Then
                    ' Once m reaches UBound, the inner loop ends before this item's line is
                    ' printed. Later references stop at their first qualifying item in the same
                    ' way.
                    If UBound(WebClassFName) = m Then Exit For
                    m = m + 1
                    ' Slots fill from 1 upward, so index 0 is never written and the returned m
                    ' equals the number of paths stored.
                    WebClassFName(m) = pStrDirName(c) & "\" & fname
                End If
                ' Every file under a reference gets one line of nineteen tab-separated properties,
                ' whether or not its path was recorded.
                s = GetProp(nSubItem.Properties, "FileName") & vbTab _
                  & GetProp(nSubItem.Properties, "CustomTool") & vbTab _
                  & GetProp(nSubItem.Properties, "CustomToolNamespace") & vbTab _
                  & fname & vbTab _
                  & c & vbTab _
                  & GetProp(nSubItem.Properties, "Extension") & vbTab _
                  & GetProp(nSubItem.Properties, "Filesize") & vbTab _
                  & GetProp(nSubItem.Properties, "LocalPath") & vbTab _
                  & GetProp(nSubItem.Properties, "URL") & vbTab _
                  & GetProp(nSubItem.Properties, "HTMLTitle") & vbTab _
                  & GetProp(nSubItem.Properties, "Author") & vbTab _
                  & GetProp(nSubItem.Properties, "DateCreated") & vbTab _
                  & GetProp(nSubItem.Properties, "DateModified") & vbTab _
                  & GetProp(nSubItem.Properties, "ModifiedBy") & vbTab _
                  & GetProp(nSubItem.Properties, "SubType") & vbTab _
                  & GetProp(nSubItem.Properties, "IsCustomToolOutput") & vbTab _
                  & GetProp(nSubItem.Properties, "IsDependentFile") & vbTab _
                  & GetProp(nSubItem.Properties, "IsLink") & vbTab _
                  & GetProp(nSubItem.Properties, "IsDesignTimeBuildInput")

                PrintLine(mWebReferFnum, s)
            Next
        Next
        '
        FileClose(mWebReferFnum)
        '
        Return m
    End Function
    '
    '
    Private Function GetProp(ByVal nProperties As EnvDTE.Properties, ByVal PropertyName As String) As String
        ' Errors are suppressed so that a property the item does not have cannot stop the caller's
        ' loop.
        On Error Resume Next
        ' A Nothing value gives "". If Item fails, the error is skipped and the result stays
        ' empty, which string concatenation treats as "".
        If nProperties.Item(PropertyName).Value Is Nothing Then
            GetProp = ""
        Else
            GetProp = nProperties.Item(PropertyName).Value.ToString()
        End If
    End Function
    '
End Module
