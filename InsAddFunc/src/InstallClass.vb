Option Explicit On 

Imports System
Imports System.IO
Imports System.Text
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Runtime.InteropServices


<RunInstaller(True)> Partial Public Class InstallClass
    Inherits System.Configuration.Install.Installer

    Public Const NORMAL_CODE As Short = 0
    Public Const ERR_CODE As Short = -1

    Public ATTR_NORMAL As FileAttribute = FileAttribute.Normal
    Public ATTR_VOLUME As FileAttribute = FileAttribute.Volume
    Public ATTR_DIRECTORY As FileAttribute = FileAttribute.Directory

    Private LPSZFILENAME As String

    ''' <summary>
    ''' Every INI entry written through iWriteHdIniFile goes into this one section of the file
    ''' chosen in Install.
    ''' </summary>
    Private Const LPSZSECTION As String = "HOTDOC"
    ''' <summary>
    ''' The trailing space separates the executable path from the arguments that SetAddInFile
    ''' appends.
    ''' </summary>
    Private Const SET_ADDIN_MENU As String = "Menu\SetAddinMenu.exe "
    Private Const FN_DIR As String = "\"

    ''' <summary>
    ''' Filled at the start of Install; every later path that uses it depends on that happening
    ''' first.
    ''' </summary>
    Private mWinSys32Dir As String

    ''' <summary>
    ''' The ANSI export is bound. When the file name has no directory, as with the names set in
    ''' Install, Windows places the file in the Windows directory.
    ''' </summary>
    Public Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" ( _
        ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpString As String, _
        ByVal lpFileName As String) _
        As Integer

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " Component Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region


    ''' <summary>
    ''' Reads the Args and Lang parameters, picks the INI file for the language, then writes its
    ''' settings. Each language has its own INI, so LPSZFILENAME must be set before the first
    ''' iWriteHdIniFile call.
    ''' </summary>
    Public Overrides Sub Install(ByVal savedState As System.Collections.IDictionary)
        MyBase.Install(savedState)

        ' Later code joins this directly to names such as "Etc\HotDocument.AddIn", so the value
        ' must end with a backslash.
        Dim mOnVSDir As String = Context.Parameters("Args")
        Dim i As Integer
        Dim mLanguage As String

        mLanguage = Context.Parameters("Lang")
        mWinSys32Dir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.System)

        If mLanguage = "VB" Then
            LPSZFILENAME = "HOTDOCV48.INI"

            ' Only the "VB" language clears these entries, writing an empty value for FUNCITEM(4)
            ' through FUNCITEM(15), which is 12 entries.
            For i = 4 To 15
                iWriteHdIniFile("FUNCITEM(" & i & ")", "")
            Next i
        ElseIf mLanguage = "CS" Then
            LPSZFILENAME = "HOTDOCV49.INI"
        ElseIf mLanguage = "VB8" Then
            LPSZFILENAME = "HOTDOCV53.INI"
        ElseIf mLanguage = "CS8" Then
            LPSZFILENAME = "HOTDOCV54.INI"
        ElseIf mLanguage = "VB9" Then
            LPSZFILENAME = "HOTDOCV59.INI"
        ElseIf mLanguage = "CS9" Then
            LPSZFILENAME = "HOTDOCV60.INI"
        ElseIf mLanguage = "VB10" Then
            LPSZFILENAME = "HOTDOCV64.INI"
        ElseIf mLanguage = "CS10" Then
            LPSZFILENAME = "HOTDOCV65.INI"
        End If

        ' NETLANG marks the language family: 0 for the VB variants and 1 for the CS variants. Each
        ' family resets its own add-in execution-status key.
        If mLanguage = "VB" Or _
            mLanguage = "VB8" Or _
            mLanguage = "VB9" Or _
            mLanguage = "VB10" Then

            iWriteHdIniFile("NETLANG", "0")
            iWriteHdIniFile("ADDINEXECSTAT", "0")

        ElseIf mLanguage = "CS" Or _
               mLanguage = "CS8" Or _
               mLanguage = "CS9" Or _
               mLanguage = "CS10" Then

            iWriteHdIniFile("NETLANG", "1")
            iWriteHdIniFile("ADDINEXECSTAT_CS", "0")


        End If


        Dim mVersion As String
        Dim mVsHive As String


        ' Both values are filled by reference. For "CS8" the result is mVersion "8.0" and mVsHive
        ' "2005".
        SetVsVer(mLanguage, mVersion, mVsHive)

        ' The plain "VB" and "CS" languages skip the .AddIn file rewrite and the menu registration
        ' step.
        If Not (mLanguage = "VB") And Not (mLanguage = "CS") Then
            SetAddInFile(mOnVSDir, mVersion, mVsHive, mLanguage)
        End If

        ' The version is stored wrapped in double quotes. For "VB" this gives "7.00<tab>7.10" with
        ' the quotes included.
        iWriteHdIniFile("VBVERSION", """" + mVersion + """")
        iWriteHdIniFile("VSVER", mVsHive)

        ' Each of these checks can switch output types off in the INI when the tool or library it
        ' tests for fails the check.
        HdReplaceIniFileChm()
        HdReplaceIniFileMsxml()

        HdFileAtt(mOnVSDir)

        iWriteHdIniFile("HOTDOCINSDIR", mOnVSDir)

        iWriteHdIniFile("PUTTEXTDOCDIR", System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments))
        iWriteHdIniFile("VBTYPE", "5")
        iWriteHdIniFile("VBMINORVER", "7")
    End Sub

    Private Sub SetVsVer(ByVal Lang As String, ByRef VBVERSION As String, ByRef VSVER As String)
        If Lang = "VB" Or Lang = "CS" Then
            ' The two versions are kept in one string, separated by a tab.
            VBVERSION = "7.00" & vbTab & "7.10"
            VSVER = "2003"
        ElseIf Lang = "VB8" Or Lang = "CS8" Then
            VBVERSION = "8.0"
            VSVER = "2005"
        ElseIf Lang = "VB9" Or Lang = "CS9" Then
            VBVERSION = "9.0"
            VSVER = "2008"
        ElseIf Lang = "VB10" Or Lang = "CS10" Then
            VBVERSION = "10.0"
            VSVER = "2010"
        End If
    End Sub

    Private Sub HdReplaceIniFileMsxml()
        Dim PathName As String

        PathName = mWinSys32Dir & "\" & "msxml3.dll"

        ' When the check of msxml3.dll in the system folder does not return ATTR_NORMAL, HTML, CHM
        ' and main XML generation are all disabled.
        If sFileAccess(PathName) <> ATTR_NORMAL Then
            iWriteHdIniFile("MAKE_HTML", "False")
            iWriteHdIniFile("MAKE_CHM", "False")
            iWriteHdIniFile("MAKE_MAINXML", "False")
        End If
    End Sub

    Private Sub HdReplaceIniFileChm()
        Dim PathName As String

        PathName = Environ("ProgramFiles") & "\" & "HTML Help Workshop\hhc.exe"


        ' If the help compiler passes the check, its full path is recorded. Otherwise only CHM
        ' output is disabled.
        If sFileAccess(PathName) = ATTR_NORMAL Then
            iWriteHdIniFile("HHC_EXE", PathName)
        Else
            iWriteHdIniFile("MAKE_CHM", "False")
        End If
    End Sub

    ''' <summary>
    ''' Gives Everyone read access to the installed controls and libraries, the Japanese help files,
    ''' and a fixed set of runtime files in the system folder.
    ''' </summary>
    Private Sub HdFileAtt(ByVal InsDir As String)

        HdExecCacls(InsDir & "*.OCX")
        HdExecCacls(InsDir & "*.dll")
        HdExecCacls(InsDir & "Lang\Japanese\*.chm")
        HdExecCacls(mWinSys32Dir & "\" & "MSCMCJP.DLL")
        HdExecCacls(mWinSys32Dir & "\" & "VB6STKIT.DLL")
        HdExecCacls(mWinSys32Dir & "\" & "VB6JP.DLL")
        HdExecCacls(mWinSys32Dir & "\" & "OLEPRO32.DLL")
        HdExecCacls(mWinSys32Dir & "\" & "OLEAUT32.DLL")
        HdExecCacls(mWinSys32Dir & "\" & "MSVBVM60.DLL")
        HdExecCacls(mWinSys32Dir & "\" & "COMCAT.DLL")
        HdExecCacls(mWinSys32Dir & "\" & "ASYCFILT.DLL")
        HdExecCacls(mWinSys32Dir & "\" & "STDOLE2.TLB")
        HdExecCacls(mWinSys32Dir & "\" & "MSCC2JP.DLL")
        HdExecCacls(mWinSys32Dir & "\" & "mscomctl.ocx")
        HdExecCacls(mWinSys32Dir & "\" & "MSCOMCT2.OCX")

    End Sub

    Function HdExecCacls(ByVal TargetFile As String)
        Dim cacls As String
        ' For "C:\X\a.dll" this builds: cacls.exe "C:\X\a.dll" /C /E /G Everyone:R. Here /E edits
        ' the existing ACL rather than replacing it, and /C continues past errors.
        cacls = mWinSys32Dir & "\" & "cacls.exe " & """" + TargetFile + """" + " /C /E /G Everyone:R"
        ' Passing True waits for each cacls run to finish, so the calls run one after another.
        Shell(cacls, AppWinStyle.MinimizedNoFocus, True)
    End Function

    Private Sub SetAddInFile(ByVal InsDir As String, ByVal VBVERSION As String, ByVal VSVER As String, ByVal Lang As String)


        Dim addinstr As String
        Dim addinfile As String
        Dim mfsout As StreamWriter

        ' The .AddIn template is rewritten in place. Once its placeholders are replaced, a second
        ' install finds none left to replace.
        addinfile = InsDir + "Etc\HotDocument.AddIn"

        ' The file is read and written as UTF-16, so its encoding stays the same across the
        ' rewrite.
        Dim mfsin As New StreamReader(addinfile, System.Text.Encoding.GetEncoding("UTF-16"))

        addinstr = mfsin.ReadToEnd()

        mfsin.Close()

        addinstr = addinstr.Replace("$$VSVERSION$$", VBVERSION)
        addinstr = addinstr.Replace("$$DLLFILENAME$$", InsDir + "HotDocument.dll")

        mfsout = New StreamWriter(addinfile, False, System.Text.Encoding.GetEncoding("UTF-16"))
        mfsout.Write(addinstr)

        mfsout.Flush()
        mfsout.Close()

        ' This runs after the .AddIn file is saved and waits for it to finish. For install dir
        ' "C:\X\" and "VB9" it runs C:\X\Menu\SetAddinMenu.exe Silent 2008 VB9.
        Shell(InsDir + SET_ADDIN_MENU + "Silent " + VSVER + " " + Lang, AppWinStyle.MinimizedNoFocus, True)

    End Sub

    Private Sub iWriteHdIniFile(ByVal Entry As String, ByVal Value As String)

        WritePrivateProfileString(LPSZSECTION, Entry, Value, LPSZFILENAME)

    End Sub


    ''' <summary>
    ''' Overrides the base behaviour with an empty body, so nothing written during Install is
    ''' reverted here.
    ''' </summary>
    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
    End Sub


End Class
