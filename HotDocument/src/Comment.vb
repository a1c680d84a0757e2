' Builds the marker strings for a source listing. For one line number, it looks through the parsed
' symbol tables of a SOURCEINFO and returns a "[[●○…]]" start or end marker for the first symbol
' that begins or ends there. Fields inside the marker are separated by ○. The symbol's doc comment
' goes back through the ByRef XmlComment as plain text. The comment is wrapped in a <doc> root,
' parsed with XmlDocument, and read one tag at a time by SetTagData. SetFuncCommentInit must run
' before any procedure comment is converted, because SetCommentFunc walks the module-level TagData
' list it fills and prefixes lines with msCom.
Imports System.Xml
Imports System.IO

Friend Module Comment

#Region "●構造宣言"

    ''' <summary>
    ''' タグ情報格納構造体
    ''' </summary>
    Structure TAGINFO
        ''' <summary>
        ''' タグ名
        ''' </summary>
        Dim TagName As String
        ''' <summary>
        ''' タグ数
        ''' </summary>
        Dim TagCount As Integer
        ''' <summary>
        ''' 属性値
        ''' </summary>
        ''' <remarks>0：不明、数値：タグ順の属性値</remarks>
        Dim AttValue() As String
        ''' <summary>
        ''' 属性名
        ''' </summary>
        Dim AttName As String
        ''' <summary>
        ''' タグの内容
        ''' </summary>
        ''' <remarks>0：不明、数値：タグ順の内容</remarks>
        Dim InnerText() As String
        ''' <summary>
        ''' タグの内容(xml)
        ''' </summary>
        ''' <remarks>0：不明、数値：タグ順の内容</remarks>
        Dim InnerXml() As String

        ''' <summary>
        '''　初期設定
        ''' </summary>
        Public Sub Initialize()
            ' ReDim without Preserve gives fresh arrays of Nothing, indexed 0 to 128. SetTagData
            ' stores the n-th matching element at index n, so index 0 stays unused.
            ReDim AttValue(128), InnerText(128), InnerXml(128)
        End Sub
    End Structure

    ''' <summary>
    ''' 格納配列数
    ''' </summary>
    Private nTag As Integer
    ''' <summary>
    ''' ドキュメントコメントの最大数
    ''' </summary>
    Private Const MAXPRCMT As Integer = 32
    ''' <summary>
    ''' タグ情報の格納配列
    ''' </summary>
    Private TagData(MAXPRCMT) As TAGINFO
    ''' <summary>
    ''' FUNCITEM_ENTRY is the key SetFuncCommentInit reads its tag list under. XKEY_PARAM lets param
    ''' entries print "name - " even when their text is empty.
    ''' </summary>
    Const FUNCITEM_ENTRY As String = "FUNCITEM"
    Const XKEY_SUMMARY As String = "summary"
    Const XKEY_PARAM As String = "param"
    ''' <summary>
    ''' コメント用変換文字列
    ''' </summary>
    ''' <remarks>XMLコメントをコメントに変換する場合に使用</remarks>
    Public msCom As String = HdLib.C_COMMENT + "%%  "
#End Region

#Region "■テキスト行の装飾(関数名、イベント名、メンバー名等名前部分の装飾を行う)"

    ''' <summary>
    ''' 名前装飾データ取得メイン
    ''' </summary>
    ''' <param name="Line">行位置</param>
    ''' <param name="SourceData">データソース</param>
    ''' <param name="XmlComment">コメント変換出力値</param>
    ''' <param name="AttEndLine">終了装飾部分出力値</param>
    ''' <returns>各名前装飾文字列</returns>
    ''' <remarks>一覧表示の時使用</remarks>
    Public Function SetAttData(ByVal Line As Integer, ByVal SourceData As SourceToText.SOURCEINFO, _
            ByRef XmlComment As String, ByRef AttEndLine As String, Optional ByVal SingleLine As Boolean = True) As String
        Dim Att As String

        ' The tables are tried in a fixed order and the first non-empty marker wins. Only
        ' procedures get SN_PROC as kind, the full tag conversion and a possible end marker.
        ' Delegates and events pass "" as kind, so their Data value moves into the first field.
        Att = SetAttDataFunc(Line, SourceData.FuncData, SN_PROC, XmlComment, AttEndLine)
        If Att <> "" Then Return Att
        Att = SetAttDataFunc(Line, SourceData.DelegateData, "", XmlComment, "")
        If Att <> "" Then Return Att
        Att = SetAttDataFunc(Line, SourceData.EventData, "", XmlComment, "")
        If Att <> "" Then Return Att
        Att = SetAttDataStruct(Line, SourceData.StructData, XmlComment)
        If Att <> "" Then Return Att
        Att = SetAttDataStruct(Line, SourceData.InterfaceData, XmlComment)
        If Att <> "" Then Return Att
        Att = SetAttDataCnstVarb(Line, SourceData.CnstVarbData, XmlComment)
        If Att <> "" Then Return Att
        Att = SetAttDataEnum(Line, SourceData.EnumData, XmlComment)
        If Att <> "" Then Return Att
        Att = SetAttDataNamespace(Line, SourceData.NamespaceData, XmlComment)
        If Att <> "" Then Return Att
        Att = SetAttDataClass(Line, SourceData.ClassData, XmlComment, SingleLine)
        If Att <> "" Then Return Att
        Att = SetAttDataEventCs(Line, SourceData.EventCsData, XmlComment)
        If Att <> "" Then Return Att
        Return ""
    End Function

    ''' <summary>
    ''' 名前装飾データ取得・関数
    ''' </summary>
    ''' <param name="Line">行位置</param>
    ''' <param name="FuncData">関数名情報</param>
    ''' <param name="kind">種類</param>
    ''' <param name="XmlComment">コメント変換出力値</param>
    ''' <param name="AttEndLine">終了装飾部分出力値</param>
    ''' <returns>各名前装飾文字列</returns>
    ''' <remarks>一覧表示の時使用</remarks>
    Private Function SetAttDataFunc(ByVal Line As Integer, ByRef FuncData() As SourceToText.FUNCINFO, _
            ByVal kind As String, ByRef XmlComment As String, ByRef AttEndLine As String) As String
        Dim i As Integer
        Dim sRet As String

        ' Entries are used from index 1. The scan stops at the first entry with StartLine 0, but
        ' only after that entry's start and end checks have run.
        For i = 1 To SRCDATAMAX
            If FuncData(i).StartLine = Line Then
                ' Procedures convert every configured tag through SetCommentFunc. Delegates and
                ' events keep only the summary's first line.
                If kind = SN_PROC Then
                    XmlComment = SetCommentFunc(FuncData(i).DocComment)
                Else
                    XmlComment = SetCommentSummary(FuncData(i).DocComment)
                End If
                ' In a non-VB run, a procedure that starts and ends on the same line also needs
                ' its closing marker, so that marker goes back separately through AttEndLine.
                If Not gLangVB And FuncData(i).EndLine = Line And kind = SN_PROC Then
                    AttEndLine = "[[●○End" & kind & "○]]"
                End If
                ' Fields are kind-or-Data, access, name, an empty field, full name, Data-or-kind,
                ' line count and start line. For example, StartLine 10 and EndLine 24 give a count
                ' of 24 - 10 + 1 = 15 and a last field of 10.
                sRet = "[[●○" + _
                        IIf(kind = "", FuncData(i).Data, kind) + "○" + _
                        FuncData(i).Access + "○" + _
                        FuncData(i).Name + "○" + _
                        "○" + _
                        FuncData(i).FullName + "○" + _
                        IIf(kind <> "", FuncData(i).Data, kind) + "○" + _
                        CStr(FuncData(i).EndLine - FuncData(i).StartLine + 1) + "○" + CStr(FuncData(i).StartLine) + "○" + "]]"
                Exit For
            End If
            If FuncData(i).EndLine = Line Then
                sRet = "[[●○End" + _
                        IIf(kind = "", FuncData(i).Data, kind) + "○" + "]]"
                Exit For
            End If
            If FuncData(i).StartLine = 0 Then Exit For
        Next i

        ' When nothing matches, sRet is never assigned and stays Nothing. VB string comparison
        ' treats Nothing as equal to "", so SetAttData moves on to the next table.
        Return sRet
    End Function

    ''' <summary>
    ''' 名前装飾データ取得・構造体系
    ''' </summary>
    ''' <param name="Line">行位置</param>
    ''' <param name="StructData">構造体情報</param>
    ''' <param name="XmlComment">コメント変換出力値</param>
    ''' <returns>各名前装飾文字列</returns>
    ''' <remarks>一覧表示の時使用</remarks>
    Private Function SetAttDataStruct(ByVal Line As Integer, ByRef StructData() As SourceToText.STRUCTINFO, _
                ByRef XmlComment As String) As String
        ' Structures and interfaces share this routine. The comment is the summary's first line
        ' followed by the whole raw comment in {{●…}}.
        Dim i, j As Integer

        For i = 1 To SRCDATAMAX
            If StructData(i).StartLine = Line Then
                XmlComment = SetCommentSummary(StructData(i).DocComment) & SetAllXMLComment(StructData(i).DocComment)
                Return "[[●○" & _
                        StructData(i).Data & "○" & _
                        StructData(i).Access & "○" & _
                        StructData(i).Name & "○○" & _
                        StructData(i).FullName & "○]]"
            End If
            If StructData(i).EndLine = Line Then
                Return "[[●○End" & _
                        StructData(i).Data & "○]]"
            End If
            ' Members are checked inside each structure, producing "MemSub" with the member's name
            ' at its first line and "MemSEnd" at its last.
            For j = 1 To StructData(i).MemberCount
                If StructData(i).MemberData(j).StartLine = Line Then
                    Return "[[●○MemSub○○" & _
                            StructData(i).MemberData(j).Name & "○]]"
                End If
                If StructData(i).MemberData(j).EndLine = Line Then
                    Return "[[●○MemSEnd○]]"
                End If
            Next j
            If StructData(i).StartLine = 0 Then Exit For
        Next i

        Return ""
    End Function

    ''' <summary>
    ''' 名前装飾データ取得・定数変数系
    ''' </summary>
    ''' <param name="Line">行位置</param>
    ''' <param name="CnstVarbData">定数変数情報</param>
    ''' <param name="XmlComment">コメント変換出力値</param>
    ''' <returns>各名前装飾文字列</returns>
    ''' <remarks>一覧表示の時使用</remarks>
    Private Function SetAttDataCnstVarb(ByVal Line As Integer, ByRef CnstVarbData() As SourceToText.CNSTVARBINFO, _
                ByRef XmlComment As String) As String
        ' Several constants or variables can share one start line, as in a Dim that lists three
        ' names.
        Dim i, nCount, nStart As Integer

        For i = 1 To SRCDATAMAX
            If CnstVarbData(i).StartLine = Line Then
                ' nStart remembers the first matching entry. Its Data, access, name and full name
                ' are used, and nCount goes into the fourth field; "Dim a, b, c" yields 3.
                nCount = nCount + 1
                If nCount = 1 Then nStart = i
            End If
            If CnstVarbData(i).StartLine = 0 Then Exit For
        Next i
        ' A non-zero count converts to True. No end marker is produced for this kind.
        If nCount Then
            XmlComment = SetCommentSummary(CnstVarbData(nStart).DocComment) & SetAllXMLComment(CnstVarbData(nStart).DocComment)
            Return "[[●○" & _
                    CnstVarbData(nStart).Data & "○" & _
                    CnstVarbData(nStart).Access & "○" & _
                    CnstVarbData(nStart).Name & "○" & _
                    CStr(nCount) & "○" & _
                    CnstVarbData(nStart).FullName & "○]]"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' 名前装飾データ取得・列挙体系
    ''' </summary>
    ''' <param name="Line">行位置</param>
    ''' <param name="EnumData">列挙体情報</param>
    ''' <param name="XmlComment">コメント変換出力値</param>
    ''' <returns>各名前装飾文字列</returns>
    ''' <remarks>一覧表示の時使用</remarks>
    Private Function SetAttDataEnum(ByVal Line As Integer, ByRef EnumData() As SourceToText.STRUCTINFO, _
            ByRef XmlComment As String) As String
        ' Mirrors SetAttDataStruct without the member checks.
        Dim i As Integer

        For i = 1 To SRCDATAMAX
            If EnumData(i).StartLine = Line Then
                XmlComment = SetCommentSummary(EnumData(i).DocComment) & SetAllXMLComment(EnumData(i).DocComment)
                Return "[[●○" & _
                        EnumData(i).Data & "○" & _
                        EnumData(i).Access & "○" & _
                        EnumData(i).Name & "○○" & _
                        EnumData(i).FullName & "○]]"
            End If
            If EnumData(i).EndLine = Line Then
                Return "[[●○End" & _
                        EnumData(i).Data & "○]]"
            End If
            If EnumData(i).StartLine = 0 Then Exit For
        Next i

        Return ""
    End Function

    ''' <summary>
    ''' 名前装飾データ取得・名前空間
    ''' </summary>
    ''' <param name="Line">行位置</param>
    ''' <param name="NamespaceData">名前空間情報</param>
    ''' <param name="XmlComment">コメント変換出力値</param>
    ''' <returns>各名前装飾文字列</returns>
    ''' <remarks>一覧表示の時使用</remarks>
    Private Function SetAttDataNamespace(ByVal Line As Integer, ByRef NamespaceData() As SourceToText.NAMESPACEINFO, _
                    ByRef XmlComment As String) As String
        ' A namespace marker leaves the access field empty, carries the member count in the fourth
        ' field and sets no comment text.
        Dim i As Integer

        For i = 1 To SRCDATAMAX
            If NamespaceData(i).StartLine = Line Then
                Return "[[●○" & _
                        NamespaceData(i).Data & "○○" & _
                        NamespaceData(i).Name & "○" & _
                        NamespaceData(i).MemberCount & "○" & _
                        NamespaceData(i).FullName & "○]]"
            End If
            If NamespaceData(i).EndLine = Line Then
                Return "[[●○End" & _
                        NamespaceData(i).Data & "○]]"
            End If
            If NamespaceData(i).StartLine = 0 Then Exit For
        Next i

        Return ""
    End Function


    ''' <summary>
    ''' 名前装飾データ取得・クラス
    ''' </summary>
    ''' <param name="Line">行位置</param>
    ''' <param name="ClassData">クラス情報</param>
    ''' <param name="XmlComment">コメント変換出力値</param>
    ''' <returns>各名前装飾文字列</returns>
    ''' <remarks>一覧表示の時使用</remarks>
    Private Function SetAttDataClass(ByVal Line As Integer, ByRef ClassData() As SourceToText.CLASSINFO, _
                    ByRef XmlComment As String, ByVal SingleLine As Boolean) As String
        ' The class name is followed by its member count.
        Dim i As Integer

        For i = 1 To SRCDATAMAX
            If ClassData(i).StartLine = Line Then
                ' IIf evaluates both branches, so both conversions run. SingleLine picks the
                ' summary's first line, otherwise the full raw comment in {{●…}}.
                XmlComment = IIf(SingleLine, SetCommentSummary(ClassData(i).DocComment, SingleLine), SetAllXMLComment(ClassData(i).DocComment))
                Return "[[●○" & _
                        ClassData(i).Data & "○" & _
                        ClassData(i).Access & "○" & _
                        ClassData(i).Name & "○" & _
                        ClassData(i).MemberCount & "○" & _
                        ClassData(i).FullName & "○]]"
            End If
            If ClassData(i).EndLine = Line Then
                Return "[[●○End" & _
                        ClassData(i).Data & "○]]"
            End If
            If ClassData(i).StartLine = 0 Then Exit For
        Next i

        Return ""
    End Function

    ''' <summary>
    ''' 名前装飾データ取得・イベントCS
    ''' </summary>
    ''' <param name="Line">行位置</param>
    ''' <param name="EventCsData">イベント情報(CS版)</param>
    ''' <param name="XmlComment">コメント変換出力値</param>
    ''' <returns>各名前装飾文字列</returns>
    ''' <remarks>一覧表示の時使用</remarks>
    Private Function SetAttDataEventCs(ByVal Line As Integer, ByRef EventCsData() As SourceToText.EVENTCSINFO, _
            ByRef XmlComment As String) As String
        ' This scan has no StartLine-0 stop, so it looks at all SRCDATAMAX entries. The second
        ' field holds Type instead of Access, and no comment text is set.
        Dim i As Integer

        For i = 1 To SRCDATAMAX
            If EventCsData(i).StartLine = Line Then
                Return "[[●○" & _
                        EventCsData(i).Data & "○" & _
                        EventCsData(i).Type & "○" & _
                        EventCsData(i).Name & "○○" & _
                        EventCsData(i).FullName & "○]]"
            End If
            If EventCsData(i).EndLine = Line Then
                Return "[[●○End" & _
                        EventCsData(i).Data & "○]]"
            End If
        Next i

        Return ""
    End Function
#End Region

#Region "■ドキュメントコメント変換"

    ''' <summary>
    ''' Functionコメント初期処理
    ''' </summary>
    ''' <remarks>メイン処理始処理で実行</remarks>
    Public Sub SetFuncCommentInit()
        ' Loads the configured tag list into TagData from index 1 and stops at the first empty
        ' entry. TagData(0) stays unused.
        Dim iLast, i As Integer
        Dim sData(MAXPRCMT) As String

        ' The comment marker follows the edition of this run (SetGlobalData sets C_COMMENT).
        msCom = HdLib.C_COMMENT + "%%  "
        Call HdLib.SetDocFixDataArr(sData, FUNCITEM_ENTRY, HdLib.IniFileTypes.VIniFileType)
        iLast = UBound(sData)
        For i = 1 To iLast
            If sData(i) = "" Then Exit For
            ' Each entry is split on a space into a tag name and an attribute name. The attribute
            ' name tells SetTagData which attribute to read, for example the name of a param.
            TagData(i).TagName = pStrICpy(sData(i), " ")
            TagData(i).AttName = pStrKbrCpy(sData(i), " ")
        Next i
    End Sub

    ''' <summary>
    ''' Functionコメント(Ｃ＃)文字列(任意)変換メイン
    ''' </summary>
    ''' <param name="DocComment">ドキュメントコメント</param>
    ''' <returns>コメント文字列</returns>
    ''' <remarks>一覧で１行も使用</remarks>
    Private Function SetAllXMLComment(ByVal DocComment As String) As String

        ' An empty or blank comment gives "". The XML is not parsed here, so tags and text are
        ' kept as written.
        DocComment = Trim(DocComment)
        If DocComment = "" Then Return ""
        DocComment = SetTagDocComment(DocComment)
        ' CRLF is replaced before bare LF so that each Windows line break becomes one placeholder
        ' rather than a CR plus a placeholder.
        DocComment = pStrgSub(DocComment, vbCrLf, "CRLFCODE")
        DocComment = pStrgSub(DocComment, vbLf, "CRLFCODE")
        DocComment = Trim(pExpandCrLf(DocComment, "CRLFCODE", gTabSize))
        Return "{{●" & DocComment & "}}"
    End Function

    ''' <summary>
    ''' Functionコメント(任意)文字列変換Summary部分のみ
    ''' </summary>
    ''' <param name="DocComment">ドキュメントコメント</param>
    ''' <returns>コメント文字列</returns>
    ''' <remarks>一覧で１行も使用</remarks>
    Private Function SetCommentSummary(ByVal DocComment As String, Optional ByVal SingleLine As Boolean = True) As String
        ' Only Tag(1) is used, matching the 1-based storage in SetTagData.
        Dim xDoc As XmlDocument = New XmlDocument()
        Dim Tag(1) As TAGINFO

        If DocComment = "" Then Return ""

        DocComment = SetTagDocComment(DocComment)
        ' Clearing XmlResolver stops Load from fetching any external DTD or entity.
        xDoc.XmlResolver = Nothing
        ' A comment that is not well-formed XML makes Load raise an error, and the function then
        ' returns "". Resume Next stays active for the rest of the procedure, so later runtime
        ' errors are passed over as well.
        On Error Resume Next
        xDoc.Load(New StringReader(DocComment))
        If Err.Number Then Return ""

        Tag(1).TagName = XKEY_SUMMARY
        Tag(1).Initialize()
        ' SetTagData returns only the first summary element's text. In single-line mode that text
        ' is cut at its first line break; otherwise SpaceLine True is passed through.
        If SingleLine Then
            Return pStrICpy(SetTagData(Tag(1), xDoc.DocumentElement), vbCrLf)
        End If
        Return SetTagData(Tag(1), xDoc.DocumentElement, True)
    End Function

    ''' <summary>
    ''' Functionコメント(Ｃ＃)文字列変換メイン
    ''' </summary>
    ''' <param name="DocComment">ドキュメントコメント</param>
    ''' <returns>コメント文字列</returns>
    ''' <remarks>一覧で１行も使用</remarks>
    Private Function SetCommentFunc(ByVal DocComment As String) As String
        Dim xDoc As XmlDocument = New XmlDocument()
        Dim i, j As Integer
        Dim sms As String
        Dim sDoc As String
        Dim sTitle As String

        If DocComment = "" Then Return ""

        DocComment = SetTagDocComment(DocComment)
        xDoc.XmlResolver = Nothing
        On Error Resume Next
        xDoc.Load(New StringReader(DocComment))
        If Err.Number Then Return ""

        ' TagData is shared module state, so each tag is re-initialized before filling. Otherwise
        ' text from a previously converted comment could remain at indexes the current comment
        ' does not reach.
        For i = 1 To UBound(TagData)
            If TagData(i).TagName = "" Then Exit For
            TagData(i).Initialize()
            SetTagData(TagData(i), xDoc.DocumentElement)
            For j = 1 To TagData(i).TagCount
                ' And/Or here evaluate both sides. For <param name="x">count</param> the output is
                ' "x - count", and for <param name="y"/> it is "y - ".
                If TagData(i).AttValue(j) <> "" And (TagData(i).InnerText(j) <> "" Or TagData(i).TagName = XKEY_PARAM) Then
                    '属性とコメントがあるまたは<param>タグ(ただしコメントのみ)
                    sms = TagData(i).AttValue(j) & " - " & TagData(i).InnerText(j)
                Else
                    ' Without an attribute value, or for a non-param tag with an attribute but no
                    ' text, the two parts are simply joined. For example, <returns>n</returns>
                    ' gives "n".
                    sms = Trim(TagData(i).AttValue(j)) & TagData(i).InnerText(j)
                End If
                If sms <> "" Then
                    sTitle = TagData(i).TagName & " : "
                    ' The tag title appears only on the first occurrence. Continuation lines
                    ' inside one entry get msCom plus spaces equal to the title's byte length, so
                    ' "param : " indents them by 8.
                    sDoc = sDoc + msCom + _
                            IIf(j = 1, sTitle, "") + _
                            pStrEgSub(sms, vbCrLf, vbCrLf & msCom & Space(pStrConvLenB(sTitle))) + vbCrLf
                End If
            Next j
        Next i
        ' sDoc starts as Nothing, and + concatenation treats that as empty. A comment that
        ' produces no entries therefore returns Nothing.
        Return sDoc
    End Function

    ''' <summary>
    ''' Function用タグ設定
    ''' </summary>
    ''' <param name="DocComment">ドキュメントコメント</param>
    ''' <returns>整形文字列</returns>
    Private Function SetTagDocComment(ByVal DocComment As String) As String
        ' XmlDocument.Load needs a single root element, and doc comments are usually sibling tags
        ' such as summary and param. They are wrapped unless "<doc>" already appears anywhere in
        ' the text.
        If pIndex(DocComment, "<doc>") = 0 Then
            Return "<doc>" & DocComment & "</doc>"
        End If
        Return DocComment
    End Function

    ''' <summary>
    ''' タグコメント文字列設定
    ''' </summary>
    ''' <param name="TagData">対象のタグ名と設定データ</param>
    ''' <param name="rootElement">ルートデーター</param>
    ''' <param name="SpaceLine">改行を残すかのフラグ</param>
    ''' <returns>改行整形文字列</returns>
    ''' <remarks>コメントの文字列化</remarks>
    Private Function SetTagData(ByRef TagData As TAGINFO, ByVal rootElement As XmlElement, _
                            Optional ByVal SpaceLine As Boolean = False) As String
        Dim elementList As XmlNodeList
        Dim element As XmlElement
        Dim i, j, k As Integer
        Dim sCdVal As String
        Dim CdLine() As String

        ' GetElementsByTagName matches at any depth in document order. XmlNodeList is zero-based,
        ' so element i comes from Item(i - 1) and is stored at index i.
        elementList = rootElement.GetElementsByTagName(TagData.TagName)
        ReDim CdLine(2048)
        TagData.TagCount = elementList.Count
        For i = 1 To TagData.TagCount
            element = CType(elementList.Item(i - 1), XmlElement)
            ' The attribute is read only for tags configured with an attribute name. The summary
            ' tag built in SetCommentSummary has none.
            If TagData.AttName <> "" Then
                TagData.AttValue(i) = (Trim(element.GetAttribute(TagData.AttName)))
            End If
            sCdVal = RTrim(element.InnerText)
            ' When the positions found for LF and CRLF differ, CRLF is first reduced to LF and
            ' then every LF becomes CRLF, so mixed line endings end up as CRLF. When both searches
            ' return the same value, for example both finding nothing, the text is left alone.
            If pIndex(sCdVal, vbLf) <> pIndex(sCdVal, vbCrLf) Then
                sCdVal = pStrgSub(sCdVal, vbCrLf, vbLf)
                sCdVal = pStrEgSub(sCdVal, vbLf, vbCrLf)
            End If
            ' SpaceLine selects pStrLrCpy, used for the multi-line class comment, instead of
            ' pStrTin on the CRLF-separated text.
            If SpaceLine Then
                sCdVal = pStrLrCpy(sCdVal, vbCrLf)
            Else
                sCdVal = pStrTin(sCdVal, vbCrLf)
            End If
            ' When the first line is blank, LTrim strips leading spaces from the whole text.
            If Trim(pStrICpy(sCdVal, vbCrLf)) = "" Then
                sCdVal = LTrim(sCdVal)
            End If
            If Not pStrArg1LCmp(vbCrLf, sCdVal) Then
                sCdVal = pStrIrCpy(sCdVal, vbCrLf)
                ' A single space is put in front unless the tab check passes.
                sCdVal = IIf(Not pStrArg1LCmp(vbTab, sCdVal), " ", "") + sCdVal
            End If
            If Not pStrArg1LTCmp(vbCrLf, sCdVal) Then
                sCdVal = pStrIbCpy(sCdVal, vbCrLf)
            End If
            ' pSplit fills CdLine from index 1 and returns the line count j. Each line goes
            ' through pExpand with 4 before the lines are rejoined with CRLF.
            j = pSplit(sCdVal, vbCrLf, CdLine)
            For k = 1 To j
                CdLine(k) = pExpand(CdLine(k), 4)
            Next k
            TagData.InnerText(i) = pStrCArrToString(CdLine, j, vbCrLf)
        Next i
        ' Only the first occurrence is returned. If no element matched, InnerText(1) is still
        ' Nothing from Initialize.
        Return TagData.InnerText(1)
    End Function
#End Region

End Module
