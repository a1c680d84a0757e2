' Collects the source files of chosen solution projects into listing files in a temporary
' directory and hands their paths to another program through settings keys. aPutVbpDataInit checks
' the IDE version, then calls aSelectVbp, aCheckSaved and aPutVbpData in that order. aSelectVbp
' fills mtProject and mSelectVBC through SetnProjectMain, and can also write a group file.
' aPutVbpData walks each selected project's items, which SetSourceFiles gathers into
' mtSourceFiles, and writes one Form= or Module= line per item. All of these share the
' module-level arrays and counters, and they depend on gLangVB, gTmpDirName and the caption lists
' that SetGlobalData sets.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Windows.Forms
Imports EnvDTE
Imports Microsoft.VisualStudio.CommandBars
Imports System.Runtime.InteropServices

Module Module1

#Region "API"
    ''' <summary>
    ''' Win32 import with handles passed as Integer; the SWP_ constants below are the flag bits that
    ''' are combined with Or for wFlags.
    ''' </summary>
    Declare Function SetWindowPos Lib "user32" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    Public Const HWND_TOPMOST As Short = -1
    Public Const SWP_NOACTIVATE As Short = &H10
    Public Const SWP_SHOWWINDOW As Short = &H40
    Public Const SWP_NOMOVE As Short = &H2
    Public Const SWP_NOSIZE As Short = &H1

    ''' <summary>
    ''' ANSI import. SetGlobalData passes it a 256-character buffer of null characters, ignores the
    ''' return value and cuts the text at the first null.
    ''' </summary>
    Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
#End Region

    ''' <summary>
    ''' Line prefixes for the listings: Project= lines go into the group file, and Form= or Module=
    ''' lines go into each project's .VBP listing.
    ''' </summary>
    Private Const S_FORM_EQ As String = "Form="
    Private Const S_MODULE_EQ As String = "Module="
    Private Const S_PROJECT_EQ As String = "Project="

    Public Structure ProgTypes
        Dim VisualBasicEd As Integer
        Dim VisualCsEd As Integer
    End Structure

    ''' <summary>
    ''' Root output directory, which must end in a backslash, because every output path is built
    ''' from it by plain concatenation.
    ''' </summary>
    Public gTmpDirName As String
    ''' <summary>
    ''' Subdirectory of gTmpDirName for the project being written; aPutVbpData resets it for each
    ''' selected project, and the bitmap paths use it.
    ''' </summary>
    Public mPrjTmpDirName As String
    ''' <summary>
    ''' The arrays below are declared up to these bounds and use indices 1 to the matching count, so
    ''' index 0 stays empty.
    ''' </summary>
    Private Const MAX_VBCOUNT As Short = 2048
    Private Const MAX_VBPCOUNT As Short = 1024
    Private Const MAX_SLNCOUNT As Short = 1024

    ''' <summary>
    ''' Selected project names, used by aCheckSaved and aPutVbpData as a lookup list by name rather
    ''' than by index, because SortProjName reorders this array but not mtProject. A blank entry
    ''' means the project was deselected or duplicated.
    ''' </summary>
    Private mSelectVBC(MAX_VBPCOUNT) As String

    ''' <summary>
    ''' Stays empty when the selection returns early with a single project; otherwise it holds the
    ''' group file path, and aPutVbpData publishes that path instead of a single .VBP path.
    ''' </summary>
    Private mGroupFileName As String

    Private mtProjectCount As Integer
    Private mtSourceFilesCount As Integer

    ''' <summary>
    ''' Target projects found by SetnProjectMain and SetmtProject; aPutVbpDataInit releases them at
    ''' the end of each run.
    ''' </summary>
    Private mtProject(MAX_VBPCOUNT) As Project
    ''' <summary>
    ''' Source items gathered by SetSourceFiles for one project at a time; mtSourceFilesCount must
    ''' be reset to 0 before each gathering.
    ''' </summary>
    Private mtSourceFiles(MAX_VBCOUNT) As ProjectItem

    Public gAppExeName As String
    Public Const EXECNAME As String = "HOTDOC"
    Public Const HCEXECNAME As String = "HOTCAT"
    Public Const HPEXECNAME As String = "HOTPLATE"

    Public gTabSize As Integer
    Public gIndentSize As Integer
    ''' <summary>
    ''' Taken from the first space-separated token of VBOPT and used as the ssleep argument between
    ''' steps and between projects.
    ''' </summary>
    Private gVbIniDataSleepTime As Short
    ''' <summary>
    ''' When nonzero, listed tool windows are closed during the export and form designers are
    ''' captured as bitmaps.
    ''' </summary>
    Private gLayOutStat As Short
    Public gAddInExitTime As Short
    ''' <summary>
    ''' A value of 1 makes CheckTargetFile skip .DESIGNER. files.
    ''' </summary>
    Private gFormDesigner As Short
    ''' <summary>
    ''' The IDE display mode saved at the start of a run; it is written to the settings and decides
    ''' whether designer windows are maximized.
    ''' </summary>
    Private mDisplayModel As Integer
    ''' <summary>
    ''' Set by IsTargetDPrj while projects are enumerated, so it holds -1 or 0 for the most recently
    ''' enumerated target project.
    ''' </summary>
    Private mVBDPrj As Integer
    Public gPutXml As Boolean
    Public gDocDir As String
    Public gLangVB As Boolean
    Public gLblProg As String
    Public mProgTypes As ProgTypes

    ''' <summary>
    ''' Runs one whole export and returns False on a version mismatch, a cancelled selection or an
    ''' unsaved file; otherwise it returns the result of aPutVbpData. Projects are released and the
    ''' counter is reset whether or not the export succeeded.
    ''' </summary>
    Public Function aPutVbpDataInit(ByVal applicationObject As DTE) As Boolean
        Dim strVer(12) As String
        Dim tWinCount As Integer
        Dim tWin(128) As Window
        Dim i As Integer
        Dim pVbVerOK As Boolean
        Dim hWin As Window

        ' Val turns a missing or non-numeric setting into 0, which turns off layout capture, the
        ' designer filter and the XML output.
        gLayOutStat = Val(iGetHdIniFile("ADDINLAYOUTSTAT"))
        gFormDesigner = Val(iGetHdIniFile("FORMDESIGNER"))
        gAddInExitTime = Val(iGetHdIniFile("ADDINEXITTIME"))
        ' Only an exact value of 1 enables XML output.
        gPutXml = IIf((Val(iGetHdIniFile("MAKEXML")) = 1), True, False)

        ' pSplit fills from index 1, as the version loop below shows, so index 1 is the first
        ' token of VBOPT.
        If iGetHdIniFile("VBOPT") <> "" Then
            pSplit(iGetHdIniFile("VBOPT"), " ", strVer)
            gVbIniDataSleepTime = Val(strVer(1))
        End If

        With applicationObject
            Dim pStrCount As Integer
            ' VBVERSION holds a tab-separated list of accepted DTE version strings, each compared
            ' as an exact string.
            pStrCount = pSplit(iGetHdIniFile("VBVERSION"), vbTab, strVer)
            For i = 1 To pStrCount
                If .Version = strVer(i) Then
                    pVbVerOK = True
                    Exit For
                End If
            Next

            If pVbVerOK = False Then
                ePutExBoxOK(E_VBVERERR, .Version)
                aPutVbpDataInit = False
                Exit Function
            End If

            ' Selection must come before the saved check, because aCheckSaved only looks at
            ' projects named in mSelectVBC.
            If aSelectVbp(applicationObject) = False Then
                aPutVbpDataInit = False
                Exit Function
            End If

            If aCheckSaved(applicationObject) = False Then
                aPutVbpDataInit = False
                Exit Function
            End If
            Call SetFuncCommentInit()
            mDisplayModel = .DisplayMode
            ' The main window is maximized only when the X_DARK execution state is off.
            If mCheckExecStat(X_DARK) = 0 Then
                .MainWindow.WindowState = EnvDTE.vsWindowState.vsWindowStateMaximize
            End If

            Call aExecInfoShow(True)
            ssleep(6)
            Dim j As Integer
            ' Visible tool windows whose caption matches an entry of gCloseWinCaption are closed
            ' and kept in tWin, which holds up to 128, so they can be activated again after the
            ' export. The scan stops at the first empty caption.
            If gLayOutStat <> 0 Then
                For i = 1 To UBound(gCloseWinCaption)
                    If gCloseWinCaption(i) = "" Then Exit For
                    ' aCheckWindowVisible returns only the first match, so each caption closes at
                    ' most one window.
                    If aCheckWindowVisible(applicationObject.Windows, hWin, gCloseWinCaption(i)) = True Then
                        tWinCount = tWinCount + 1
                        tWin(tWinCount) = hWin
                        Call hWin.Close(vsSaveChanges.vsSaveChangesNo)
                    End If
                Next
            End If
            aPutVbpDataInit = aPutVbpData(applicationObject)

            ' The windows closed above are activated again in the order they were closed.
            For j = 1 To tWinCount
                Call tWin(j).Activate()
            Next
            Call aExecInfoShow(False)


            ' Releases the project references, so the IDE objects are not held between runs.
            For i = 1 To mtProjectCount
                mtProject(i) = Nothing
            Next
            mtProjectCount = 0
            Call aPutVbpDataEnd()

        End With
    End Function

    ''' <summary>
    ''' nWindow is the loop variable passed ByRef, so on True it holds the matching window. A window
    ''' matches when it is visible, its Kind is "Tool" and pStrArg1LCmp returns False for the
    ''' caption.
    ''' </summary>
    Private Function aCheckWindowVisible(ByVal nWindows As EnvDTE.Windows, ByRef nWindow As Window, ByVal Caption As String) As Boolean
        For Each nWindow In nWindows
            If nWindow.Visible And nWindow.Kind = "Tool" And (Not pStrArg1LCmp(Caption, nWindow.Caption)) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Fails with a message on the first target item with unsaved changes in any selected project;
    ''' projects are matched by their base name against mSelectVBC.
    ''' </summary>
    Private Function aCheckSaved(ByVal applicationObject As DTE) As Boolean
        Dim i, j As Integer
        Dim tProject As Project
        Dim tProjectIn As String
        Dim tProjectSave As Boolean
        Dim prjItem As ProjectItem

        With applicationObject

            For i = 1 To mtProjectCount
                tProject = mtProject(i)
                tProjectSave = False
                tProjectIn = pStrURLtoBaseName(tProject.Name)
                For j = 1 To UBound(mSelectVBC)
                    If tProjectIn = mSelectVBC(j) Then
                        tProjectSave = True
                        Exit For
                    End If
                Next

                If tProjectSave = False Then
                Else
                    ' The counter is reset because SetSourceFiles appends after the current count.
                    mtSourceFilesCount = 0

                    Call SetSourceFiles(tProject.ProjectItems)
                    For j = 1 To mtSourceFilesCount
                        prjItem = mtSourceFiles(j)

                        If prjItem.IsDirty Then
                            ePutExBoxOK(E_NOTSAVEDFILES, tProject.Name, prjItem.Name)
                            aCheckSaved = False
                            Exit Function
                        End If
                        prjItem = Nothing
                        mtSourceFiles(j) = Nothing
                    Next
                    Call sDoEvents()
                End If
                tProject = Nothing
            Next
        End With
        aCheckSaved = True
    End Function

    ''' <summary>
    ''' Returns the upper-cased part of the project's full name after the dot, for example "VBPROJ"
    ''' for a .vbproj file. The return type is untyped, so callers receive an Object.
    ''' </summary>
    Private Function nProjectIndex(ByVal ProjectName As Project)
        nProjectIndex = UCase(pStrFileNameIndex(eProjectFullName(ProjectName)))
    End Function

    ''' <summary>
    ''' Rebuilds mtProject from the solution's top-level projects, keeping at most MAX_VBPCOUNT.
    ''' Projects with the ETP ending are expanded through SetmtProject, which appends their target
    ''' subprojects itself.
    ''' </summary>
    Private Sub SetnProjectMain(ByVal applicationObject As DTE)
        Dim j As Integer
        Dim pProject As Project

        mtProjectCount = 0
        For Each pProject In applicationObject.Solution.Projects
            If IsTargetPrj(pProject) And mtProjectCount < MAX_VBPCOUNT Then


                mVBDPrj = IsTargetDPrj(nProjectIndex(pProject))
                mtProjectCount = mtProjectCount + 1
                mtProject(mtProjectCount) = pProject
            ElseIf nProjectIndex(pProject) = "ETP" Then
                ' For an ETP project SetmtProject never assigns its return value and so returns
                ' Nothing, which means this loop exits after a single call.
                For j = 1 To 128
                    If SetmtProject(pProject) Is Nothing Then Exit For
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' A web project counts as a target whatever the language; otherwise the project-file ending
    ''' must match gLangVB, for example VBPROJ or VBDPROJ when gLangVB is True.
    ''' </summary>
    Private Function IsTargetPrj(ByVal ProjectName As Project) As Boolean
        Dim ProjectIndex As String

        If IsWebProject2005(ProjectName) Then
            IsTargetPrj = True
        Else
            ProjectIndex = nProjectIndex(ProjectName)
            If gLangVB Then
                IsTargetPrj = IIf(ProjectIndex = "VBPROJ" Or ProjectIndex = "VBDPROJ", True, False)
            Else
                IsTargetPrj = IIf(ProjectIndex = "CSPROJ" Or ProjectIndex = "CSDPROJ", True, False)
            End If
        End If
    End Function

    ''' <summary>
    ''' CInt(True) is -1, so the result is -1 for VBDPROJ or CSDPROJ and 0 for anything else.
    ''' </summary>
    Private Function IsTargetDPrj(ByVal Index As String) As Integer
        IsTargetDPrj = CInt(Index = "VBDPROJ" Or Index = "CSDPROJ")
    End Function

    ''' <summary>
    ''' Returns any non-ETP project unchanged. For an ETP project it recurses into each item's
    ''' SubProject and appends every target it finds to mtProject, up to MAX_VBPCOUNT.
    ''' </summary>
    Private Function SetmtProject(ByVal nProject As Project) As Project
        Dim pProject As Project
        Dim nProjectItem As ProjectItem

        If nProjectIndex(nProject) <> "ETP" Then
            SetmtProject = nProject
            Exit Function
        End If

        For Each nProjectItem In nProject.ProjectItems
            If Not nProjectItem.SubProject Is Nothing Then
                pProject = SetmtProject(nProjectItem.SubProject)

                If IsTargetPrj(pProject) And mtProjectCount < MAX_VBPCOUNT Then
                    mVBDPrj = IsTargetDPrj(nProjectIndex(pProject))
                    mtProjectCount = mtProjectCount + 1
                    mtProject(mtProjectCount) = pProject
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Builds the project list, sorts it by name and shows the selection dialog. With one project
    ''' it returns True without writing anything; otherwise it clears deselected and duplicate
    ''' entries and writes the group file of Project= lines.
    ''' </summary>
    Private Function aSelectVbp(ByVal applicationObject As DTE) As Boolean
        Dim tSelectVbpName(MAX_VBPCOUNT) As String
        Dim tVbpFullName(0 To MAX_VBPCOUNT) As String
        Dim tTargetFileIndex As String
        Dim i, j As Short
        Dim tVbpCount As Short
        Dim tVbpFileNum As Short

        mGroupFileName = ""
        ReDim mSelectVBC(MAX_VBPCOUNT)
        tVbpCount = applicationObject.Solution.Count

        ' Solution.Count is 0 for an empty solution, and then nothing can be selected.
        If tVbpCount = 0 Then
            ePutExBoxOK(E_NOTTARGETVBP)
            aSelectVbp = False
            Exit Function
        End If

        Call SetnProjectMain(applicationObject)

        For i = 1 To mtProjectCount
            If IsWebProject2005(mtProject(i)) Then
                ' Web projects are keyed by the base name of their URL, and other projects by
                ' their Name; the display path is the file name.
                tVbpFullName(i) = pStrURLtoBaseName(mtProject(i).FullName)
                mSelectVBC(i) = tVbpFullName(i)
            Else
                tVbpFullName(i) = pStrFileName(mtProject(i).FullName)
                mSelectVBC(i) = mtProject(i).Name
            End If
        Next i

        If mtProjectCount = 0 Then
            ePutExBoxOK(E_NOTARGETVBPFILE & gLblProg, Err.Number)
            aSelectVbp = False
            Exit Function
        End If

        tVbpFileNum = mtProjectCount
        ' Both parallel arrays are swapped together, so each name keeps its own path.
        Call SortProjName(tVbpFileNum, tVbpFullName, mSelectVBC)

        For i = 1 To tVbpFileNum
            ' The dialog text looks like "App(App.vbproj)".
            tSelectVbpName(i) = mSelectVBC(i) & "(" & tVbpFullName(i) & ")"
        Next i

        ' The dialog receives the names and blanks the entries the user left out. With a single
        ' project the function returns before the blanking loop, so mGroupFileName stays empty.
        If SelProj.DefInstance.SelectVbpFile(tVbpFileNum, tSelectVbpName) = IDCANCEL Then
            Return False
        ElseIf tVbpFileNum = 1 Then
            Return True
        End If

        For i = 1 To tVbpFileNum
            If tSelectVbpName(i) = "" Then mSelectVBC(i) = ""
        Next

        ' Paths are compared case-insensitively; the first occurrence after sorting is kept and
        ' each later duplicate is blanked.
        For i = 1 To tVbpFileNum
            tTargetFileIndex = UCase(tVbpFullName(i))
            For j = i + 1 To tVbpFileNum
                If tTargetFileIndex = UCase(tVbpFullName(j)) Then
                    mSelectVBC(j) = ""
                End If
            Next
        Next i

        ' The group file is named after the solution's base name with .VBG and placed in
        ' gTmpDirName.
        mGroupFileName = gTmpDirName & pStrFileBaseName(applicationObject.Solution.FullName) & ".VBG"

        Err.Clear()

        Dim TmpFile As Short
        Dim VBOptStr As String

        TmpFile = FreeFile()
        If sOpenOutput(mGroupFileName, TmpFile) <> 0 Then
            ePutExBoxOK(E_TMPFILEOPEN, mGroupFileName, CStr(Err.Number))
            aSelectVbp = False
            Exit Function
        End If
        For i = 1 To tVbpFileNum
            If mSelectVBC(i) <> "" Then
                tTargetFileIndex = UCase(pStrFileNameIndex(tVbpFullName(i)))

                ' On IDE version 10 or later, a project file with an ending other than the four
                ' known ones keeps its ending. For example "site.xyz" becomes "site.xyz.VBP",
                ' while "App.vbproj" becomes "App.VBP".
                If miVSVersion >= 10 And Not tTargetFileIndex = "VBPROJ" And Not tTargetFileIndex = "VBDPROJ" And Not tTargetFileIndex = "CSPROJ" And Not tTargetFileIndex = "CSDPROJ" Then
                    VBOptStr = tVbpFullName(i)
                Else
                    VBOptStr = pStrFileNameNonIndex(tVbpFullName(i))
                End If
                ' These relative lines point to the per-project subdirectory named after the same
                ' project name, which aPutVbpData creates under gTmpDirName.
                PrintLine(TmpFile, S_PROJECT_EQ & mSelectVBC(i) & "\" & VBOptStr & ".VBP")
            End If
        Next i
        FileClose(TmpFile)
        Call sDoEvents()
        aSelectVbp = True
    End Function

    ''' <summary>
    ''' For each selected project it creates a subdirectory and opens the .VBP listing and the
    ''' _Doc.BNF bitmap list. It then writes the project info and web data, converts each source
    ''' item, optionally captures form designers, and finally publishes the listing path in the
    ''' settings. It returns False when a file cannot be opened or an item cannot be converted.
    ''' </summary>
    Private Function aPutVbpData(ByVal applicationObject As DTE) As Boolean
        Dim tNetProjTmpFullName As String
        Dim tVbpTmpFullName As String
        Dim WebClassFNameCnt As Integer
        Dim TmpFile As Short
        Dim tBNFFileNum As Short
        Dim WebClassFName(MAX_VBCOUNT) As String
        Dim tNetProjTmpStr As String

        Dim LogBuf As String
        Dim j, k As Short
        Dim tProjectFName As String
        Dim ProjectIn As Boolean
        Dim WinForm As Boolean
        Dim winFormWork As Boolean
        Dim FormType As Boolean
        Dim FilePathName As String
        Dim ProjectSave As Boolean
        Dim objTaskWin As Window
        Dim win As EnvDTE.Window
        Dim prjItem As ProjectItem
        Dim ClassName As String

        For j = 1 To mtProjectCount
            With mtProject(j)

                ProjectSave = False
                ' The project key must be built the same way as the keys in mSelectVBC, or the
                ' project is skipped.
                tProjectFName = IIf(IsWebProject2005(mtProject(j)), pStrURLtoBaseName(mtProject(j).Name), mtProject(j).Name)
                For k = 1 To UBound(mSelectVBC)
                    If tProjectFName = mSelectVBC(k) Then
                        ProjectSave = True
                        Exit For
                    End If
                Next

                If ProjectSave = False Then Continue For

                mPrjTmpDirName = gTmpDirName & tProjectFName & "\"
                Call sMkDir(mPrjTmpDirName)
                Err.Clear()
                Dim ProjectName As String
                ProjectName = IIf(IsWebProject2005(mtProject(j)), pStrURLtoBaseName(mtProject(j).FileName), pStrFileBaseName(mtProject(j).FileName))
                tVbpTmpFullName = mPrjTmpDirName & ProjectName & ".VBP"
                TmpFile = FreeFile()
                If sOpenOutput(tVbpTmpFullName, TmpFile) <> 0 Then
                    ePutExBoxOK(E_TMPFILEOPEN, tVbpTmpFullName, CStr(Err.Number))
                    aPutVbpData = False
                    Exit Function
                End If
                tNetProjTmpFullName = mPrjTmpDirName & ProjectName & "_Doc.BNF"
                tBNFFileNum = FreeFile()
                If sOpenOutput(tNetProjTmpFullName, tBNFFileNum) <> 0 Then
                    ePutExBoxOK(E_TMPFILEOPEN, tNetProjTmpFullName, CStr(Err.Number))
                    aPutVbpData = False
                    FileClose(TmpFile)
                    Exit Function
                End If
                ' With WebDocClose set to "True", visible document windows are closed with a save
                ' prompt before a web project is exported.
                If iGetHdIniFile("WebDocClose") = "True" Then
                    If IsWebProject2005(mtProject(j)) Then
                        For Each win In applicationObject.Windows
                            If win.Visible And win.Type = vsWindowType.vsWindowTypeDocument Then
                                win.Close(vsSaveChanges.vsSaveChangesPrompt)
                            End If
                        Next
                    End If
                End If
                tNetProjTmpStr = mPrjTmpDirName & ProjectName & ".VNF"
                ' On failure both files are closed and the function exits with its default return
                ' value of False.
                If PropToText.aPutVbpInfo(applicationObject, mtProject(j), tNetProjTmpStr) = False Then
                    Call FileClose(tBNFFileNum)
                    Call FileClose(TmpFile)
                    Exit Function
                End If

                ' The web class names and their count are passed on to each SourceToTextMain call
                ' below.
                WebClassFNameCnt = PropToText.PutWebData(mtProject(j), WebClassFName)

                If gPutXml = True Then XML.PrintXMLFile(applicationObject, mtProject(j))

                mtSourceFilesCount = 0
                Call SetSourceFiles(mtProject(j).ProjectItems)
                For k = 1 To mtSourceFilesCount
                    ClassName = ""
                    prjItem = mtSourceFiles(k)
                    ' CheckFormType sets WinForm ByRef. winFormWork is never reset inside this
                    ' call, so once one Windows form is seen it stays True for all later items and
                    ' projects.
                    FormType = CheckFormType(prjItem, WinForm)

                    If WinForm = True Then
                        winFormWork = True
                    End If

                    ' Records whether the document was closed before the item was processed, so
                    ' that DOCCLOSE only closes documents opened here and leaves the user's open
                    ' documents alone.
                    ProjectIn = prjItem.Document Is Nothing

                    ' An item that cannot be activated gets no listing line.
                    If eProjectItemActivate(prjItem) = False Then
                        GoTo NextProjItem
                    End If

                    ' When there is no document or no selection, the code view is opened through
                    ' eExecuteViewCode; if that fails, the item is skipped.
                    If prjItem.Document Is Nothing Then
                        If eExecuteViewCode(applicationObject, prjItem) = False Then GoTo NextProjItem
                    End If
                    If prjItem.Document.Selection Is Nothing Then
                        If eExecuteViewCode(applicationObject, prjItem) = False Then GoTo NextProjItem
                    End If

                    ' Items without a code model get no listing line, but a document opened here
                    ' is still closed.
                    If prjItem.Document.ProjectItem.FileCodeModel Is Nothing Then GoTo DOCCLOSE

                    If FormType = False Then
                        Call aExecInfoShow(True)
                    End If

                    If mCheckExecStat(X_ADDINPUTTEST) <> 0 Then
                        LogBuf = ""
                        Call zPrintProperty(prjItem.Properties, LogBuf)
                        Call PutLog("●", LogBuf)
                    End If

                    ' SourceToTextMain fills ClassName ByRef, and both the bitmap name and the
                    ' listing line use it.
                    If SourceToText.SourceToTextMain(prjItem, FormType, ClassName, WebClassFNameCnt, WebClassFName) = False Then

                        Call FileClose(tBNFFileNum)
                        Call FileClose(TmpFile)
                        aPutVbpData = False
                        Exit Function

                    End If

                    ' Designer capture works as a handshake: it opens the designer, writes the
                    ' bitmap path and the mode values to the settings, sets the execution state
                    ' key to 4 and waits for another process to change it.
                    If gLayOutStat <> 0 And FormType = True Then

                        Call aExecInfoShow(False)
                        If ExecViewDesigner(applicationObject, WinForm) = False Then
                            GoTo BMPDOCPUT
                        End If
                        If aCheckWindowVisible(applicationObject.Windows, objTaskWin, gTaskWinCaption) = True Then
                            Call objTaskWin.Close(vsSaveChanges.vsSaveChangesNo)
                            Call sDoEvents()
                        End If
                        If mDisplayModel = vsDisplay.vsDisplayMDI Then
                            applicationObject.ActiveWindow.WindowState = EnvDTE.vsWindowState.vsWindowStateMaximize
                            Call sDoEvents()
                        End If

                        FilePathName = mPrjTmpDirName & ClassName & "," & pStrFileName(prjItem.Name) & ".BMP"
                        Call iWriteHdIniFile("BMPFILENAME", FilePathName)
                        Call iWriteHdIniFile("DISPLAY_MODEL", mDisplayModel)
                        ' The value is 0 or 2 depending on winFormWork, plus 1 when mVBDPrj is
                        ' nonzero. For example, winFormWork True with mVBDPrj -1 gives 1, and
                        ' False with 0 gives 2.
                        Call iWriteHdIniFile("WINFORM", (IIf(winFormWork, 0, 2) + IIf(mVBDPrj, 1, 0)))
                        Call iWriteHdIniFile("VSMINORVER", "2")
                        Call iWriteHdIniFile(ADDINEXECSTAT, 4)
                        Call aWaitAddIn2HotDoc(1, 1, 1)
                        ' The path is listed even when the wait timed out.
                        PrintLine(tBNFFileNum, FilePathName)
                    End If
' A designer that fails to open skips the capture, but the item still gets its listing line.
BMPDOCPUT:
                    ' Writes, for example, "Form=Form1,Form1.vb.FRM|" followed by the document's
                    ' full path.
                    PrintProjLine(TmpFile, FormType, ClassName, prjItem.Name, prjItem.Document.FullName)
DOCCLOSE:
                    If ProjectIn Then
                        Call prjItem.Document.Close(vsSaveChanges.vsSaveChangesNo)
                    End If
NextProjItem:
                    prjItem = Nothing
                    mtSourceFiles(k) = Nothing
                Next k

                Call FileClose(tBNFFileNum)
                Call FileClose(TmpFile)

                If gPutXml = True Then XML.PrintXMLFileEnd(ProjectName & "_DTE.xml")

                ' Pause between projects.
                ssleep(gVbIniDataSleepTime)
            End With
        Next j

        ' With no group file, the last written .VBP path is published with file type 1; otherwise
        ' the group file is published with file type 0.
        If mGroupFileName = "" Then
            Call iWriteHdIniFile(ADDIN2HOTDOC_ENTRY & gLblProg, tVbpTmpFullName)
            Call iWriteHdIniFile(VBFILETYPE_ENTRY, "1")
        Else
            Call iWriteHdIniFile(ADDIN2HOTDOC_ENTRY & gLblProg, mGroupFileName)
            Call iWriteHdIniFile(VBFILETYPE_ENTRY, "0")
        End If
        ' Publishes the tab and indent sizes read by SetTabSize.
        Call iWriteHdIniFile("TABSTOP", gTabSize)
        Call iWriteHdIniFile("INDENTSIZE", gIndentSize)
        aPutVbpData = True
    End Function

    ''' <summary>
    ''' Errors are swallowed, so True means only that neither command raised an error. On IDE
    ''' version 10 or later, non-Windows forms switch to markup and back to the designer unless
    ''' VS2010_Check1 is set, with event pumping between the steps.
    ''' </summary>
    Private Function ExecViewDesigner(ByVal applicationObject As DTE, ByVal WinForm As Boolean) As Boolean
        On Error Resume Next
        applicationObject.ExecuteCommand("View.ViewDesigner")

        Call sDoEvents()
        If miVSVersion >= 10 And WinForm = False And (Trim(iGetHdIniFile("VS2010_Check1")) = "") Then
            applicationObject.ExecuteCommand("View.ViewMarkup")
            Call sDoEvents()
            Call sDoEvents()
            Call sDoEvents()
            applicationObject.ExecuteCommand("View.ViewDesigner")
            Call sDoEvents()
            Call sDoEvents()
            Call sDoEvents()
        End If
        ExecViewDesigner = IIf(Err.Number = 0, True, False)
    End Function

    ''' <summary>
    ''' Returns True when an item is handled as a form. For a web project, WinForm is always False,
    ''' and the item counts as a form when its SubType is ASPXCodeBehind or when an item in its
    ''' collection is named like it without the ending, for example Default.aspx against
    ''' Default.aspx.vb.
    ''' </summary>
    Private Function CheckFormType(ByVal nProjectItems As ProjectItem, ByRef WinForm As Boolean) As Boolean
        Dim proj As Project = nProjectItems.ContainingProject
        Dim projItemsCollect As String
        If IsWebProject2005(proj) Then
            ' A missing SubType property leaves the string empty here, so the check falls through
            ' to the name comparison.
            On Error Resume Next
            If miVSVersion >= 10 And Trim(iGetHdIniFile("VS2010_Check2")) = "" Then
                projItemsCollect = nProjectItems.Properties.Item("SubType").Value.ToString()
                If UCase(projItemsCollect) = UCase("ASPXCodeBehind") Then
                    WinForm = False
                    Return True
                End If
            End If
            For i As Integer = 1 To nProjectItems.Collection.Count
                If pStrFileNameNonIndex(nProjectItems.Name) = (nProjectItems.Collection.Item(i)).Name Then
                    WinForm = False
                    Return True
                End If
            Next
            WinForm = False
            CheckFormType = False
        Else
            ' Outside web projects, a SubType of "Form" marks a Windows form, and "ASPXCodeBehind"
            ' marks a form that is not a Windows form.
            projItemsCollect = nProjectItems.Properties.Item("SubType").Value
            WinForm = projItemsCollect = "Form"
            CheckFormType = ((projItemsCollect = "Form" Or projItemsCollect = "ASPXCodeBehind"))
        End If
    End Function

    ''' <summary>
    ''' Picks the item itself or, when the item fails CheckTargetFile, its first child that passes;
    ''' the result reports whether the chosen item passes.
    ''' </summary>
    Private Function SetNProjectItems(ByVal lProjectItems As ProjectItem, ByRef nProjectItems As ProjectItem) As Boolean
        Dim j As Integer

        nProjectItems = lProjectItems

        If CheckTargetFile(lProjectItems.Name) = False And lProjectItems.ProjectItems.Count <> 0 Then
            For j = 1 To lProjectItems.ProjectItems.Count
                If CheckTargetFile(lProjectItems.ProjectItems.Item(j).Name) Then
                    nProjectItems = lProjectItems.ProjectItems.Item(j)
                    Exit For
                End If
            Next
        End If
        SetNProjectItems = CheckTargetFile(nProjectItems.Name)
    End Function

    ''' <summary>
    ''' Appends target items depth-first. Once the count reaches UBound - 1, which is 2047, the
    ''' remaining items are passed over without being added or recursed into.
    ''' </summary>
    Private Sub SetSourceFiles(ByVal ProjectItems As ProjectItems)
        Dim pProjectItems As ProjectItem

        For Each pProjectItems In ProjectItems
            If mtSourceFilesCount = UBound(mtSourceFiles) - 1 Then
            Else
                If CheckTargetFile(pProjectItems.Name) Then
                    mtSourceFilesCount = mtSourceFilesCount + 1
                    mtSourceFiles(mtSourceFilesCount) = pProjectItems
                End If

                If Not pProjectItems.ProjectItems Is Nothing Then
                    If pProjectItems.ProjectItems.Count Then
                        Call SetSourceFiles(pProjectItems.ProjectItems)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Form items get an .FRM line and all others a .BAS line, each followed by "|" and the full
    ''' path.
    ''' </summary>
    Private Sub PrintProjLine(ByVal ProjFileNum As Integer, ByVal FormType As Boolean, ByVal ClassName As String, ByVal Name As String, ByVal FullPath As String)
        Dim OutputLine As String

        If FormType = True Then
            OutputLine = S_FORM_EQ & ClassName & "," & Name & ".FRM|" & FullPath
        Else
            OutputLine = S_MODULE_EQ & ClassName & "," & Name & ".BAS|" & FullPath
        End If

        PrintLine(ProjFileNum, OutputLine)
    End Sub

    ''' <summary>
    ''' A name without a dot fails. When gFormDesigner is 1, "Form1.Designer.vb" fails through the
    ''' upper-cased .DESIGNER. test; otherwise its ending "VB" passes when gLangVB is True.
    ''' </summary>
    Public Function CheckTargetFile(ByVal FileName As String) As Boolean

        If pIndex(FileName, ".") = 0 Then
            Return False
        End If
        FileName = UCase(FileName)

        If gFormDesigner = 1 And pIndex(FileName, ".DESIGNER.") <> 0 Then
            Return False
        End If

        Dim Index As String
        Index = pStrFileNameIndex(FileName)
        CheckTargetFile = IIf(gLangVB, (Index = "VB"), (Index = "CS"))

    End Function

    ''' <summary>
    ''' LPSZFILENAME is set first, before the iGetHdIniFile reads below. A NETLANG of 0 or missing
    ''' selects VB, and gLblProg then adds the suffix "_CS" to keys only for C#.
    ''' </summary>
    Public Sub SetGlobalData(ByVal applicationObject As DTE, ByVal ProgType As Integer)
        LPSZFILENAME = LPSZLGFILENAME & ProgType & FN_PERIOD & FN_INI
        gLangVB = IIf(Val(iGetHdIniFile("NETLANG")) = 0, True, False)
        gLblProg = IIf(gLangVB, "", "_CS")
        ADDINEXECSTAT = ADDINEXECSTAT_ENTRY & gLblProg
        C_CRLF = vbCrLf
        C_VIN = iGetLgIniFile("C_VIN")
        ' The comment tokens follow the chosen language.
        If gLangVB Then
            C_COMMENT = "'"
            C_COMMENT2 = "''"
        Else
            C_COMMENT = "//"
            C_COMMENT2 = "///"
        End If

        Call pSplit(iGetHdIniFile("TYPE_FORMS"), vbTab, gTypeForms)
        gExecStat = iGetHdIniFile("EXECSTAT")
        Dim TMPDIR_VB As String
        Dim tmpDirPath As String
        TMPDIR_VB = iGetHdIniFile("TMPDIR_VB")

        ' Without TMPDIR_VB, the system temp path is used; GetTempPath returns it with a trailing
        ' backslash. Otherwise a backslash is appended.
        If TMPDIR_VB = "" Then
            tmpDirPath = New String(vbNullChar, 256)
            GetTempPath(256, tmpDirPath)
            gTmpDirName = pStrICpy(tmpDirPath, vbNullChar)
        Else
            gTmpDirName = TMPDIR_VB & "\"
        End If

        Call pSplit(iGetHdIniFile("CLOSEWINCAPTION"), vbTab, gCloseWinCaption)

        gTaskWinCaption = iGetHdIniFile("TASKWINCAPTION")

    End Sub

    ''' <summary>
    ''' Reads the tab sizes, then shows the DisBuf form once and hides it right away.
    ''' </summary>
    Public Sub SetExecData(ByVal applicationObject As DTE)
        Call SetTabSize(applicationObject)
        Call DisBuf.DefInstance.Show()
        DisBuf.DefInstance.Visible = False
    End Sub

    ''' <summary>
    ''' Reads the Basic editor settings even for C#. Errors are ignored, so a failed read leaves the
    ''' value at 0, and 0 becomes 4.
    ''' </summary>
    Private Sub SetTabSize(ByVal applicationObject As DTE)
        On Error Resume Next
        With applicationObject
            gTabSize = CInt(.Properties("TextEditor", "Basic").Item("TabSize").Value)
            gIndentSize = CInt(.Properties("TextEditor", "Basic").Item("IndentSize").Value)
            gTabSize = IIf(gTabSize = 0, 4, gTabSize)
            gIndentSize = IIf(gIndentSize = 0, 4, gIndentSize)
        End With
    End Sub

    Private Sub aPutVbpDataEnd()
    End Sub

    ''' <summary>
    ''' Exchange sort over indices 1 to tProjNum, comparing tProjPName case-insensitively and
    ''' swapping both arrays at the same positions.
    ''' </summary>
    Private Sub SortProjName(ByVal tProjNum As Short, ByRef tProjFName() As String, ByRef tProjPName() As String)
        Dim tr1 As Short
        Dim tr2 As Short
        Dim tWork As String

        For tr1 = 1 To tProjNum - 1
            For tr2 = tr1 + 1 To tProjNum
                If StrComp(tProjPName(tr1), tProjPName(tr2), CompareMethod.Text) > 0 Then
                    tWork = tProjFName(tr1)
                    tProjFName(tr1) = tProjFName(tr2)
                    tProjFName(tr2) = tWork
                    tWork = tProjPName(tr1)
                    tProjPName(tr1) = tProjPName(tr2)
                    tProjPName(tr2) = tWork
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The static flag makes repeated show or hide calls do nothing. In X_DARK mode nothing is
    ''' shown and the call only sleeps.
    ''' </summary>
    Private Sub aExecInfoShow(ByRef ShowStat As Boolean)
        Static aExecInfoShowStat As Boolean

        If mCheckExecStat(X_DARK) Then
            Call ssleep(gVbIniDataSleepTime)
            Exit Sub
        End If

        If ShowStat And (Not aExecInfoShowStat) Then
            Call ExecInfo.DefInstance.Show()
            Call sDoEvents()
            aExecInfoShowStat = True
        ElseIf (Not ShowStat) And aExecInfoShowStat Then
            Call ExecInfo.DefInstance.Close()
            Call sDoEvents()
            Call ssleep(gVbIniDataSleepTime)
            aExecInfoShowStat = False
        End If
    End Sub
    ''' <summary>
    ''' Waits for the generator's side of the designer capture: reads the key named by ADDINEXECSTAT
    ''' until the generator has moved it off 4, with ssleep(SleepTime) between two reads. It gives up
    ''' once gAddInExitTime * ExitTimeUnit seconds have passed, so that a missing generator cannot
    ''' hang the IDE. FirstSleepTime is the ssleep before the first read.
    ''' </summary>
    Public Sub aWaitAddIn2HotDoc(ByVal FirstSleepTime As Short, ByVal SleepTime As Short, ByVal ExitTimeUnit As Short)
        Dim StartTime As Date

        StartTime = Now
        Call ssleep(FirstSleepTime)
        Do While Val(iGetHdIniFile(ADDINEXECSTAT)) = 4
            ' aPutVbpData calls this with (1,1,1), so with gAddInExitTime 30 the state is polled
            ' about once a second for at most about 30 seconds. With gAddInExitTime 0 the loop
            ' ends at the first read that still finds 4.
            If DateDiff(DateInterval.Second, StartTime, Now) >= gAddInExitTime * ExitTimeUnit Then
                Exit Do
            End If
            Call ssleep(SleepTime)
        Loop
    End Sub

    ''' <summary>
    ''' A WebProject2005 setting overrides detection: "True" forces True and any other non-empty
    ''' value forces False. Without it, a non-empty server port property marks a web project;
    ''' because errors are ignored, a missing property leaves the string empty and the result is
    ''' False.
    ''' </summary>
    Public Function IsWebProject2005(ByVal nProject As Project) As Boolean
        Dim WebProjectType As String
        Dim Web2005VsWebServerPort As String
        WebProjectType = Trim(iGetHdIniFile("WebProject2005"))
        If WebProjectType <> "" Then
            IsWebProject2005 = IIf(WebProjectType = "True", True, False)
        Else
            On Error Resume Next
            Web2005VsWebServerPort = nProject.Properties.Item("VsWebServerPort").Value.ToString()
            If miVSVersion >= 10 And Trim(iGetHdIniFile("VS2010_Check3")) = "" Then
                Web2005VsWebServerPort = Web2005VsWebServerPort & _
                                         nProject.Properties.Item("WebApplication.DevelopmentServerPort").Value.ToString()
            End If
            If Web2005VsWebServerPort <> "" Then
                IsWebProject2005 = True
            Else
                IsWebProject2005 = False
            End If
        End If

    End Function


End Module
