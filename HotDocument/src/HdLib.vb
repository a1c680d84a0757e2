' Reads and writes the add-in's INI settings through the Win32 private-profile functions, looks up
' localized messages, captions and fonts in per-language INI files, and shows message boxes built
' from them. iSetmIniPath must run first: it records the Visual Studio version, picks that
' version's pair of program-type numbers, sets the Windows and per-user INI folders and calls
' iCopyIniFile, which sets LPSZFILENAME and may point mIniPath back at the Windows folder. Every
' later read and write builds its path from mIniPath plus LPSZFILENAME or a name derived from it.
' It also marks HotDocument.Connect for preloading in the current user's Visual Studio registry
' keys.
Option Strict Off
Option Explicit On


Imports EnvDTE


Module HdLib

#Region "Lib Variable Declarations"

    ''' <summary>
    ''' ANSI profile functions; every call here passes mIniPath joined with a file name as the path.
    ''' </summary>
    Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32
    Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' Main INI file name, HotDocV plus a program-type number plus .Ini; iCopyIniFile assigns it on
    ''' each pass, so it ends on the C# number, e.g. HotDocV65.Ini for version 10.0.
    ''' </summary>
    Public LPSZFILENAME As String
    Private Const LPSZSECTION As String = "HOTDOC"
    Private Const LPLANGSZSECTION As String = "LANG"
    Public Const LPSZLGFILENAME As String = "HotDocV"
    Private Const LPSZJAPAN As String = "HotDocJ"
    Private Const LPSZMDATA As String = "HotDocM"
    Private Const LPSZXDATA As String = "HotDocX"
    ''' <summary>
    ''' Returned by iGetMdIniFile and iGetLgIniFile for a missing or empty entry; iGetLgLIniFile
    ''' compares against it to choose default caption and font.
    ''' </summary>
    Private Const LANG_ERR_MSG As String = "ERRPR:Lang message file information"


    ''' <summary>
    ''' Folder, with trailing backslash, of the INI files all reads and writes use: the APPDATA
    ''' folder, or the Windows folder after a failed metadata copy.
    ''' </summary>
    Private mIniPath As String
    Private mWinDir As String
    Public mVSVersion As String
    Public miVSVersion As Integer

    Public Const HOTDOCINSDIR_ENTRY As String = "HOTDOCINSDIR"
    Public Const VBFILETYPE_ENTRY As String = "VBFILETYPE"
    Public Const ADDINEXECSTAT_ENTRY As String = "ADDINEXECSTAT"
    Public Const ADDIN2HOTDOC_ENTRY As String = "ADDIN2HOTDOC"

    Public ADDINEXECSTAT As String


    ''' <summary>
    ''' Chooses the file SetDocFixDataArr reads: V is the main file in section HOTDOC, J and M the
    ''' language and metadata files in section LANG.
    ''' </summary>
    Public Enum IniFileTypes
        VIniFileType
        JIniFileType
        MIniFileType
    End Enum

    Public gCloseWinCaption(128) As String

    Public gTypeForms(128) As String

    Private Const FN_ININUM As String = "02"

    Public gExecStat As String
    ''' <summary>
    ''' Character positions in gExecStat read through mCheckExecStat; OnErrData shows error boxes
    ''' only when position 18 holds a nonzero digit.
    ''' </summary>
    Public Const X_A_ONERRMSG As Integer = 18
    Public Const X_DARK As Integer = 20
    Public Const X_SELECTION As Integer = 21
    Public Const X_ADDINPUTTEST As Integer = 22
    Public Const X_ADDINSETSRCERR As Integer = 27

    Public C_CRLF As String
    Public C_VIN As String


#End Region

#Region "Lib Constant Declarations"

    'String & Character literal
    Public Const C_NULL As String = ""
    Public Const C_TAB As Char = ControlChars.Tab
    Public Const C_SPACE As String = " "
    Public Const C_UBAR As String = "_"
    Public Const C_PARL As String = "("
    Public Const C_PARR As String = ")"
    Public Const C_PARLR As String = "()"
    Public Const C_COM As String = ","
    Public Const C_COL As String = ":"
    Public Const C_SCOL As String = ";"
    Public Const C_EQ As String = "="
    Public Const C_PLUS As String = "+"
    Public Const C_VBAR As String = "|"
    Public Const C_MPARL As String = "["
    Public Const C_MPARR As String = "]"
    Public Const C_CPARL As String = "{"
    Public Const C_CPARR As String = "}"
    Public Const C_HYP As String = "-"
    Public Const C_PER As String = "%"
    Public Const C_SHARP As String = "#"
    Public Const C_SLA As String = "/"
    Public Const C_SLA2 As String = "//"
    Public Const C_VBCMT As String = "'"
    Public Const C_VBCMT2 As String = "''"
    Public Const C_SQU As String = "'"
    Public Const C_DSQU As String = """"
    Public Const C_SPACE2 As String = "  "
    Public Const C_SPACE3 As String = "   "
    Public Const C_DSCRPT_RPLC As String = "･･"
    Public Const C_PERIOD As String = "."
    Public Const C_BSLA As String = "\"
    Public Const C_QSTN As String = "?"
    Public C_COMMENT As String
    Public C_COMMENT2 As String


    Public Const FN_BAS As String = "BAS"
    Public Const FN_FRM As String = "FRM"
    Public Const FN_VBP As String = "VBP"
    Public Const FN_VBG As String = "VBG"
    Public Const FN_BMP As String = "BMP"
    Public Const FN_BNF As String = "BNF"
    Public Const FN_VNF As String = "VNF"
    Public Const FN_PNF As String = "PNF"
    Public Const FN_FNF As String = "FNF"
    Public Const FN_LNF As String = "LNF"
    Public Const FN_MNF As String = "MNF"
    Public Const FN_WNF As String = "WNF"
    Public Const FN_TXT As String = "TXT"
    Public Const FN_INI As String = "Ini"
    Public Const FN_XML As String = "xml"
    Public Const FN_VB As String = "VB"
    Public Const FN_CS As String = "CS"

    Public Const FN_VBPROJ As String = "VBPROJ"
    Public Const FN_VBDPROJ As String = "VBDPROJ"
    Public Const FN_CSPROJ As String = "CSPROJ"
    Public Const FN_CSDPROJ As String = "CSDPROJ"

    Public Const FN_ETP As String = "ETP"
    Public Const FN_UDOC As String = "_Doc"
    Public Const FN_UDTE As String = "_DTE"
    Public Const FN_UIMG As String = "_Img"
    Public Const FN_DIRECTORY As String = "\"
    Public Const FN_PERIOD As String = "."
    Public Const FN_EXE As String = "EXE"
    Public Const FN_LOGTXT As String = "LOG.TXT"

    Private Const REG_HOTDOCUMENT_CONNECT As String = "HotDocument.Connect"

    Public gTaskWinCaption As String

    Private Const FX_ARG1 As String = "%1s"
    Private Const FX_ARG2 As String = "%2s"
    Public Const FX_CRLF As String = "CRLF"

    Private Const ERROR_DIALOG As String = "Error Dialog "
    Private Const INFORMATION_DIALOG As String = "Information Dialog "

    Public Const E_SETPROPDATA As String = "E_SETPROPDATA"
    Public Const E_TMPFILEOPEN As String = "E_TMPFILEOPEN"
    Public Const E_PICTUREBOX As String = "E_PICTUREBOX"
    Public Const E_GETWINDOWHD_VB As String = "E_GETWINDOWHD_VB"
    Public Const E_VBVERERR As String = "E_VBVERERR"
    Public Const E_NOTSAVED As String = "E_NOTSAVED"
    Public Const E_NOTSAVEDFILES As String = "E_NOTSAVEDFILES"
    Public Const E_NOTTARGETVBP As String = "E_NOTTARGETVBP"
    Public Const E_NOTSAVEDINIT As String = "E_NOTSAVEDINIT"
    Public Const E_NOVBPFILE As String = "E_NOVBPFILE"
    Public Const E_NOTARGETVBPFILE As String = "E_NOTARGETVBPFILE"

    Public Const E_ONERROR_SETDATA As String = "E_ONERROR_SETDATA"
    Public Const I_FILEOUTPUT As String = "I_FILEOUTPUT"

#End Region

    Public MB_OK As MsgBoxStyle = MsgBoxStyle.OkOnly
    Public MB_OKCANCEL As MsgBoxStyle = MsgBoxStyle.OkCancel
    Public MB_YESNOCANCEL As MsgBoxStyle = MsgBoxStyle.YesNoCancel

    Public MB_ICONQUESTION As MsgBoxStyle = MsgBoxStyle.Question
    Public MB_ICONEXCLAMATION As MsgBoxStyle = MsgBoxStyle.Exclamation
    Public MB_ICONINFORMATION As MsgBoxStyle = MsgBoxStyle.Information

    Public IDOK As MsgBoxResult = MsgBoxResult.Ok
    Public IDCANCEL As MsgBoxResult = MsgBoxResult.Cancel


#Region "Lib Sub Procedure"

    ''' <summary>
    ''' Fetches the template keyed by MsgString from the language file, replaces %1s with arg1, %2s
    ''' with arg2 and the CRLF token with C_CRLF, then shows it with an exclamation icon. A missing
    ''' key shows the LANG_ERR_MSG text after iGetLgIniFile's own prompt.
    ''' </summary>
    Public Sub ePutExBoxOK(ByVal MsgString As String,
       Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "")

        Beep()

        MsgBox(PSTRING.pStrgSub(PSTRING.pStrSub _
          (PSTRING.pStrSub(iGetLgIniFile(MsgString), FX_ARG1, arg1), _
          FX_ARG2, arg2), FX_CRLF, C_CRLF), MB_ICONEXCLAMATION, ERROR_DIALOG)

    End Sub

    ''' <summary>
    ''' Same text building with OK and Cancel buttons; the MsgBoxResult comes back as a Short, 1 for
    ''' OK and 2 for Cancel, for comparison with IDOK or IDCANCEL.
    ''' </summary>
    Public Function ePutExBoxOKCancel(ByVal MsgString As String, _
      ByVal arg1 As String, ByVal arg2 As String) As Short

        Beep()
        ePutExBoxOKCancel = MsgBox(PSTRING.pStrgSub(PSTRING.pStrSub _
              (PSTRING.pStrSub(iGetLgIniFile(MsgString), _
          FX_ARG1, arg1), FX_ARG2, arg2), _
          FX_CRLF, C_CRLF), MB_ICONEXCLAMATION + MB_OKCANCEL, _
          ERROR_DIALOG)

    End Function

    Public Sub ePutIfBoxOK(ByVal MsgString As String, _
       ByVal arg1 As String, ByVal arg2 As String)

        Beep()
        MsgBox(PSTRING.pStrgSub(PSTRING.pStrSub _
              (PSTRING.pStrSub(iGetLgIniFile(MsgString), FX_ARG1, arg1), _
          FX_ARG2, arg2), FX_CRLF, C_CRLF), _
          MB_ICONINFORMATION, INFORMATION_DIALOG)

    End Sub


    Public Function iGetHdIniFile(ByVal Entry As String) As String
        iGetHdIniFile = iReadIniFile(LPSZFILENAME, LPSZSECTION, Entry)
    End Function

    Public Sub iWriteHdIniFile(ByVal Entry As String, ByVal Value As String)
        WritePrivateProfileString(LPSZSECTION, Entry, Value, mIniPath & LPSZFILENAME)
    End Sub

    ''' <summary>
    ''' Must run before any INI access or SetRegVisualStudio80Add, since it sets mIniPath,
    ''' mVSVersion and, through iCopyIniFile, LPSZFILENAME. Val turns 10.0 into miVSVersion 10 and
    ''' 7.10 into 7.
    ''' </summary>
    Public Sub iSetmIniPath(ByVal Version As String)

        mVSVersion = Version
        miVSVersion = Val(mVSVersion)

        ' Exact string matches only: 7.1 or 8.00 match no branch and leave the mProgTypes numbers
        ' as they were, and iCopyIniFile loops over whatever they hold.
        If Version = "7.00" Or Version = "7.10" Then
            mProgTypes.VisualBasicEd = 48
            mProgTypes.VisualCsEd = 49

        ElseIf Version = "8.0" Then
            mProgTypes.VisualBasicEd = 53
            mProgTypes.VisualCsEd = 54
        ElseIf Version = "9.0" Then
            mProgTypes.VisualBasicEd = 59
            mProgTypes.VisualCsEd = 60
        ElseIf Version = "10.0" Then
            mProgTypes.VisualBasicEd = 64
            mProgTypes.VisualCsEd = 65
        ElseIf Version = "11.0" Then
            mProgTypes.VisualBasicEd = 69
            mProgTypes.VisualCsEd = 70
        ElseIf Version = "12.0" Then
            mProgTypes.VisualBasicEd = 74
            mProgTypes.VisualCsEd = 75

        ElseIf Version = "13.0" Then
            mProgTypes.VisualBasicEd = 79
            mProgTypes.VisualCsEd = 80
        End If

        mWinDir = SystemCall.sGetEnv("windir") & "\"

        mIniPath = SystemCall.sGetEnv("APPDATA") & "\HotDocument\Ini02\"

        iCopyIniFile(mWinDir)


    End Sub


    ''' <summary>
    ''' Reads into a 1024-character null-filled buffer; the API returns the copied length, so zero
    ''' means a missing key, section or file or an empty value, and gives an empty string. Otherwise
    ''' the text before the first null is kept; longer values come back cut short.
    ''' </summary>
    Private Function iReadIniFile(ByVal INIFile As String, _
       ByVal Section As String, ByVal Entry As String) As String

        Dim sReadData As String
        Dim iResultLen As Integer
        Dim RtnString As String
        Dim sDefault As String
        Dim lSize As Integer

        sReadData = New String(ControlChars.NullChar, 1024)
        sDefault = ""
        lSize = 1024

        iResultLen = GetPrivateProfileString(Section, Entry, sDefault, _
          sReadData, lSize, mIniPath & INIFile)

        If iResultLen <> 0 Then
            RtnString = PSTRING.pStrICpy(sReadData, vbNullChar)
        Else
            RtnString = ""
        End If

        iReadIniFile = RtnString

    End Function

    ''' <summary>
    ''' Reads the metadata file's LANG section; an absent or empty entry returns LANG_ERR_MSG and
    ''' shows a prompt naming the entry, whichever button is pressed.
    ''' </summary>
    Public Function iGetMdIniFile(ByVal Entry As String) As String

        iGetMdIniFile = iReadIniFile(iSetmIniFileName, LPLANGSZSECTION, Entry)

        If iGetMdIniFile = "" Then
            iGetMdIniFile = LANG_ERR_MSG
            If MsgBox("ERRPR:Lang message file information" & _
               "(" & Entry & ")", MB_ICONEXCLAMATION + MB_OKCANCEL) = IDCANCEL Then

            End If
        End If
    End Function

    Public Function iGetLgIniFile(ByVal Entry As String) As String
        iGetLgIniFile = iReadIniFile(iSetLgIniFileName, LPLANGSZSECTION, Entry)
        If iGetLgIniFile = "" Then
            iGetLgIniFile = LANG_ERR_MSG
            If MsgBox("ERRPR:Lang message file information" & _
               "(" & Entry & ")", MB_ICONEXCLAMATION + MB_OKCANCEL) = IDCANCEL Then

            End If
        End If
    End Function

    ''' <summary>
    ''' Same read without prompt or sentinel: a missing entry returns an empty string.
    ''' </summary>
    Public Function iGetLgIniFileNerr(ByVal Entry As String) As String
        iGetLgIniFileNerr = iReadIniFile(iSetLgIniFileName, LPLANGSZSECTION, Entry)
    End Function

    ''' <summary>
    ''' These three swap the HotDocV prefix of LPSZFILENAME, so HotDocV64.Ini gives HotDocJ64.Ini,
    ''' HotDocM64.Ini and HotDocX64.Ini; they depend on iCopyIniFile having set LPSZFILENAME.
    ''' </summary>
    Public Function iSetLgIniFileName() As String
        iSetLgIniFileName = PSTRING.pStrSub(LPSZFILENAME, LPSZLGFILENAME, LPSZJAPAN)
    End Function

    Public Function iSetmIniFileName() As String
        iSetmIniFileName = PSTRING.pStrSub(LPSZFILENAME, LPSZLGFILENAME, LPSZMDATA)
    End Function

    Public Function iSetxIniFileName() As String
        iSetxIniFileName = PSTRING.pStrSub(LPSZFILENAME, LPSZLGFILENAME, LPSZXDATA)
    End Function

    ''' <summary>
    ''' Expects bracketed pieces such as [Caption][Font][Size]: splits at each ], strips [ from
    ''' pieces 1 to 3. FontSize is converted implicitly, so a non-numeric third piece throws. A
    ''' missing entry gives an empty caption, font System and size 1.
    ''' </summary>
    Public Sub iGetLgLIniFile(ByVal Entry As String, _
       ByRef Caption As String, ByRef FontName As String, ByRef FontSize As Double)

        Dim LData As String
        Dim LDataArr(12) As String
        Dim i As Short

        LData = iGetLgIniFile(Entry)

        If LData = LANG_ERR_MSG Then
            Caption = ""
            FontName = "System"
            FontSize = 1
        Else
            PSTRING.pSplit(LData, C_MPARR, LDataArr)
            For i = 1 To 3
                LDataArr(i) = PSTRING.pStrSub(LDataArr(i), C_MPARL, "")
            Next
            Caption = LDataArr(1)
            FontName = LDataArr(2)
            FontSize = LDataArr(3)
        End If

    End Sub

    ''' <summary>
    ''' Fills DataArr(1) to DataArr(UBound) from entries Key(1), Key(2) and so on; element 0 is
    ''' untouched. The elements are shared with the caller despite ByVal, so with Key COL and an
    ''' array declared (3) the caller gets COL(1), COL(2) and COL(3).
    ''' </summary>
    Public Sub SetDocFixDataArr(ByVal DataArr() As String, _
      ByVal Key As String, Optional ByVal IniFileType As HdLib.IniFileTypes = IniFileTypes.MIniFileType)
        Dim i As Integer

        For i = 1 To UBound(DataArr)
            Dim KeyArr As String = Key & C_PARL & CStr(i) & C_PARR

            If IniFileType = IniFileTypes.MIniFileType Then
                DataArr(i) = iGetMdIniFile(KeyArr)
            ElseIf IniFileType = IniFileTypes.JIniFileType Then
                DataArr(i) = iGetLgIniFile(KeyArr)
            ElseIf IniFileType = IniFileTypes.VIniFileType Then
                DataArr(i) = iGetHdIniFile(KeyArr)
            End If
        Next
    End Sub
    ''' <summary>
    ''' The size-1 fallback keeps the Font constructor, which rejects sizes of zero or less, from
    ''' throwing.
    ''' </summary>
    Public Sub SetFrmLabel(ByRef FormName As System.Windows.Forms.Form, ByRef ControlLabel As String)
        Dim Caption As String
        Dim FontName As String
        Dim FontSize As Double

        HdLib.iGetLgLIniFile(ControlLabel, Caption, FontName, FontSize)

        FormName.Text = Caption
        FormName.Font = New System.Drawing.Font(FontName, FontSize)

    End Sub

    Public Sub SetCtlLabel(ByRef ControlName As System.Windows.Forms.Label, ByRef ControlLabel As String)
        Dim Caption As String
        Dim FontName As String
        Dim FontSize As Double

        HdLib.iGetLgLIniFile(ControlLabel, Caption, FontName, FontSize)

        ControlName.Text = PSTRING.pStrgSub(Caption, FX_CRLF, C_CRLF)
        ControlName.Font = New System.Drawing.Font(FontName, FontSize)

    End Sub
    ''' <summary>
    ''' Sets HotDocument.Connect to 1 under the 7.0 and 7.1 PreloadAddinState keys; element 0 is
    ''' unused. A missing key makes OpenSubKey return Nothing and SetValue throw, which the Catch
    ''' swallows so the other key is still tried.
    ''' </summary>
    Public Sub SetRegPreloadAddinState()


        Dim Key As String
        Dim AddinState As Microsoft.Win32.RegistryKey
        Dim i As Integer
        Dim ErrVal As Exception

        Dim RegMainKey() As String = New String(2) {}
        i = 1
        RegMainKey(i) = "Software\Microsoft\VisualStudio\7.0\PreloadAddinState"
        i = i + 1
        RegMainKey(i) = "Software\Microsoft\VisualStudio\7.1\PreloadAddinState"
        i = i + 1

        For i = 1 To UBound(RegMainKey)
            Try
                Key = RegMainKey(i)
                AddinState = Microsoft.Win32.Registry.CurrentUser.OpenSubKey( _
                  Key, True)
                AddinState.SetValue(REG_HOTDOCUMENT_CONNECT, 1)
                AddinState.Close()
            Catch ErrVal
            End Try
        Next

    End Sub

    ''' <summary>
    ''' CreateSubKey opens or creates the key for mVSVersion. Names are compared up to the first
    ''' semicolon, so HotDocument.Connect followed by ; and more text still matches and is set to
    ''' DWord 1; failures are skipped by On Error Resume Next.
    ''' </summary>
    Public Sub SetRegVisualStudio80Add()

        On Error Resume Next
        Dim VisValueKey As Microsoft.Win32.RegistryKey
        Dim Value As String
        Dim i As Integer

        ' PreloadAddinState の値を書き換える
        VisValueKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey( _
          "Software\Microsoft\VisualStudio\" & mVSVersion & _
          "\PreloadAddinStateManaged")

        For Each Value In VisValueKey.GetValueNames()

            If PSTRING.pStrICpy(Value, C_SCOL) = REG_HOTDOCUMENT_CONNECT Then
                VisValueKey.SetValue(Value, 1, _
                  Microsoft.Win32.RegistryValueKind.DWord)
            End If
        Next

        VisValueKey.Close()

    End Sub

    ''' <summary>
    ''' Takes the one character at position StatName of gExecStat; Val gives 0 for a non-digit or
    ''' missing character, so a 1 at position 18 makes mCheckExecStat(X_A_ONERRMSG) return 1.
    ''' </summary>
    Public Function mCheckExecStat(ByVal StatName As Integer) As Integer
        mCheckExecStat = Val(PSTRING.pStrGetChr(gExecStat, StatName, 1))
    End Function

    Public Function IsProgHotCat() As Boolean
        IsProgHotCat = IIf(gAppExeName = HCEXECNAME, True, False)
    End Function

    Public Function IsProgHotPlate() As Boolean
        IsProgHotPlate = IIf(gAppExeName = HPEXECNAME, True, False)
    End Function

    ''' <summary>
    ''' True when HotDocJ plus ProgType plus .Ini, e.g. HotDocJ64.Ini, exists in mWinDir with normal
    ''' attributes.
    ''' </summary>
    Public Function IsInsPrg(ByVal ProgType As Integer)
        IsInsPrg = IIf( _
          SystemCall.sFileAccess(mWinDir & LPSZJAPAN & ProgType & ".Ini") = SystemCall.ATTR_NORMAL, _
          True, False)
    End Function


    ''' <summary>
    ''' For each number from the Visual Basic to the C# one, skips when the per-user main file
    ''' already exists or the Windows one does not, else creates the folders and copies the main,
    ''' language, XML and metadata files.
    ''' </summary>
    Private Sub iCopyIniFile(ByVal WinDir As String)

        Dim mLgFName As Integer
        Dim LgFirstName As String
        Dim MetaDatFName As String
        Dim XmlDatFName As String
        For mLgFName = mProgTypes.VisualBasicEd To mProgTypes.VisualCsEd

            ' Assigned before the skip checks, so LPSZFILENAME ends on the last number whether or
            ' not anything was copied.
            LPSZFILENAME = LPSZLGFILENAME & mLgFName & FN_PERIOD & FN_INI

            If SystemCall.sFileAccess(mIniPath & LPSZFILENAME) = SystemCall.ATTR_NORMAL Then
                Continue For
            End If

            If SystemCall.sFileAccess(WinDir & LPSZFILENAME) <> SystemCall.ATTR_NORMAL Then
                Continue For
            End If

            SystemCall.sMkDir(PSTRING.pStrDirName(PSTRING.pStrDirName(mIniPath)))
            SystemCall.sMkDir(mIniPath)

            LgFirstName = iSetLgIniFileName()
            MetaDatFName = iSetmIniFileName()
            XmlDatFName = iSetxIniFileName()

            ' HotDocVXXに対して処理
            SystemCall.sFileCopy(WinDir & LPSZFILENAME, mIniPath & LPSZFILENAME)
            'HotDocの言語毎Iniファイル
            SystemCall.sFileCopy(WinDir & LgFirstName, mIniPath & LgFirstName)
            'XXDataの言語毎Iniファイル
            SystemCall.sFileCopy(WinDir & XmlDatFName, mIniPath & XmlDatFName)

            'MetaDataの言語毎Iniファイル
            If Not SystemCall.sFileCopy(WinDir & MetaDatFName, mIniPath & MetaDatFName) Then
                ' A failed metadata copy points mIniPath at the Windows folder, so all later reads
                ' and writes, and the next pass's existence check, use the original files.
                mIniPath = WinDir
            Else
                ' A successful copy records the user's Documents folder as PUTTEXTDOCDIR in the
                ' newly copied main file.
                iWriteHdIniFile("PUTTEXTDOCDIR", System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
            End If

        Next

    End Sub

#End Region

End Module
