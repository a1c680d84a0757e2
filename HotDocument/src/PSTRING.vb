' String, path and array helpers built on the Visual Basic runtime functions InStr, Left, Right,
' Mid and StrComp. Arrays are treated as 1-based: element 0 is never read or written, and a count
' n means elements 1 through n. The separator-cutting helpers come in pairs that differ only in
' what they return when the separator is missing: pStrICpy, pStrIbCpy, pStrIrCpy and pStrIbrCpy
' return the input, while pStrKCpy, pStrKbCpy, pStrKrCpy and pStrKbrCpy return an empty string.
' The path helpers are chains of these cuts on "\", "/" and ".". Tab expansion runs pSplit,
' pExpand and pStrCArrToString in turn, so tab stops restart on each line.
Imports System.Text

Module PSTRING
    Private Const W_KANA = "０１２３４５６７８９アイウエオカキクケコサシスセソタチツテトナニヌネノハヒフヘホマミムメモヤイユエヨラリルレロワイウエヲンャュョー"
    Private Const KANA = "0123456789ｱｲｳｴｵｶｷｸｹｺｻｼｽｾｿﾀﾁﾂﾃﾄﾅﾆﾇﾈﾉﾊﾋﾌﾍﾎﾏﾐﾑﾒﾓﾔｲﾕｴﾖﾗﾘﾙﾚﾛﾜｲｳｴｦﾝｬｭｮｰ"

    Private Const W_DKANA = "ガギグゲゴザジズゼゾダヂヅデドバビブベボパピプペポ"
    Private Const DKANA = "ｶﾞｷﾞｸﾞｹﾞｺﾞｻﾞｼﾞｽﾞｾﾞｿﾞﾀﾞﾁﾞﾂﾞﾃﾞﾄﾞﾊﾞﾋﾞﾌﾞﾍﾞﾎﾞﾊﾟﾋﾟﾌﾟﾍﾟﾎﾟ"

    ''' <summary>
    ''' Lowercase ASCII letters that pStrAlphaUcase walks through, one replacement per letter.
    ''' </summary>
    Private Const ALPHA = "abcdefghijklmnopqrstuvwxyz"

    ''' <summary>
    ''' Bubble-sorts TarStr(1..n) in place using a case-insensitive StrComp, so {"b", "A"} becomes
    ''' {"A", "b"}. Passes repeat until one full pass makes no swap. With n below 2 the inner loop
    ''' is empty and the array is left as is.
    ''' </summary>
    Public Sub pStrCrKeySortVB5(ByRef TarStr() As String, ByRef n As Short)
        Dim Temp As String
        Dim SW As Boolean
        Dim cnt As Short

        SW = True
        While SW
            SW = False
            For cnt = 1 To n - 1
                If StrComp(TarStr(cnt), TarStr(cnt + 1), CompareMethod.Text) > 0 Then
                    Temp = TarStr(cnt)
                    TarStr(cnt) = TarStr(cnt + 1)
                    TarStr(cnt + 1) = Temp
                    SW = True
                End If
            Next cnt
        End While
    End Sub

    ''' <summary>
    ''' Recursive binary search over tList(tLow..tHigh) with an ordinal (Binary) compare. The range
    ''' must be ascending under that same ordinal order, which is not the order pStrCrKeySortVB5
    ''' produces for mixed-case text. An empty range (tLow &gt; tHigh) ends the recursion with
    ''' False.
    ''' </summary>
    Public Function pStrBSearch(ByRef tList() As String, ByVal tStr As String, ByVal tLow As Short, ByVal tHigh As Short) As Boolean
        Dim tMed As Short

        If tLow > tHigh Then
            pStrBSearch = False
            Exit Function
        End If
        ' "/" yields a Double, and CShort rounds half to even: 1..4 gives 2.5, which becomes 2,
        ' and 1..2 gives 1.5, which becomes 2. The midpoint therefore always stays inside
        ' tLow..tHigh.
        tMed = CShort((tLow + tHigh) / 2)
        If StrComp(tList(tMed), tStr, CompareMethod.Binary) = 0 Then
            pStrBSearch = True
        ElseIf StrComp(tList(tMed), tStr, CompareMethod.Binary) > 0 Then
            pStrBSearch = pStrBSearch(tList, tStr, tLow, tMed - 1)
        Else
            pStrBSearch = pStrBSearch(tList, tStr, tMed + 1, tHigh)
        End If

    End Function

    ''' <summary>
    ''' Replaces tabs one at a time, always the first one left, with enough spaces to reach the next
    ''' multiple of Tabstop. Columns are counted from the start of the whole string, so multi-line
    ''' text must go through pExpandCrLf instead.
    ''' </summary>
    Public Function pExpand(ByVal TargetStr As String, Optional ByVal Tabstop As Short = 4) As String
        Dim c As Short

        While pIndex(TargetStr, vbTab) <> 0
            c = InStr(TargetStr, vbTab, CompareMethod.Binary)
            ' For "ab<tab>c" with Tabstop 4, c = 3, so 4 - (2 Mod 4) = 2 spaces and "c" lands at
            ' column 5. A tab at position 1 becomes 4 spaces.
            TargetStr = pStrSub(TargetStr, vbTab, Space(Tabstop - ((c - 1) Mod Tabstop)))
        End While

        pExpand = TargetStr
    End Function

    ''' <summary>
    ''' Expands tabs line by line. If SepStr does not occur, the text is returned unchanged, without
    ''' tab expansion.
    ''' </summary>
    Public Function pExpandCrLf(ByVal TargetStr As String, ByVal SepStr As String, Optional ByVal Tabstop As Short = 4) As String
        Dim BufData() As String
        Dim n As Integer
        Dim cnt As Integer

        n = pIndex(TargetStr, SepStr)
        If n = 0 Then
            pExpandCrLf = TargetStr
            Exit Function
        End If
        ' n separators give n+1 pieces. pSplit stops early when its counter reaches UBound, so
        ' UBound n+3 keeps every piece, the last at index n+1.
        ReDim BufData(n + 3)

        n = pSplit(TargetStr, SepStr, BufData)
        For cnt = 1 To n
            BufData(cnt) = pExpand(BufData(cnt), Tabstop)
        Next cnt
        pExpandCrLf = pStrCArrToString(BufData, n, SepStr)
    End Function

    ''' <summary>
    ''' Returns the longest Len among Arr(1..UBound). This is a count of UTF-16 characters through
    ''' pUniLen, not of encoded bytes (pStrConvLenB gives bytes). An array with no elements past
    ''' index 0 gives 0.
    ''' </summary>
    Public Function pGetArrMaxLenB(ByRef Arr() As String) As Short
        Dim i As Short
        Dim MaxLen As Short

        For i = 1 To UBound(Arr)
            If MaxLen < pUniLen(Arr(i)) Then
                MaxLen = pUniLen(Arr(i))
            End If
        Next i

        pGetArrMaxLenB = MaxLen
    End Function

    ''' <summary>
    ''' Counts occurrences of Index. Each search resumes one character after the previous match
    ''' start, so overlapping matches count: "aaa" with "aa" gives 2.
    ''' </summary>
    Public Function pIndex(ByVal TargetStr As String, ByVal Index As String) As Integer
        Dim Count As Integer
        Dim IndexAt As Integer

        IndexAt = 1
        While 0 <> InStr(IndexAt, TargetStr, Index, CompareMethod.Binary)
            IndexAt = InStr(IndexAt, TargetStr, Index, CompareMethod.Binary) + 1
            Count = Count + 1
        End While

        pIndex = Count
    End Function

    ''' <summary>
    ''' Counts how many times Index repeats back-to-back at the very start, stepping by its length:
    ''' "--x" with "-" gives 2, and "x--" gives 0.
    ''' </summary>
    Public Function pIndexL(ByVal TargetStr As String, ByVal Index As String) As Short
        Dim Count As Short
        Dim i As Short
        For i = 1 To Len(TargetStr) Step Len(Index)
            If Index = pStrGetChr(TargetStr, i, Len(Index)) Then
                Count = Count + 1
            Else
                Exit For
            End If
        Next i
        pIndexL = Count
    End Function

    ''' <summary>
    ''' Tests only the first character for "0".."9". Asc raises an error on an empty string, so str1
    ''' must not be empty.
    ''' </summary>
    Public Function pIsDigit(ByRef str1 As String) As Boolean
        If Asc(str1) >= Asc("0") And Asc(str1) <= Asc("9") Then
            pIsDigit = True
        Else
            pIsDigit = False
        End If
    End Function

    ''' <summary>
    ''' Splits into Arr starting at index 1 and returns the number of pieces. Empty fields are kept:
    ''' "a,,b" gives "a", "", "b". When the counter reaches UBound(Arr), the unsplit rest,
    ''' separators included, goes into that last slot. For example, "a,b,c" with UBound 2 gives "a"
    ''' and "b,c" and returns 2.
    ''' </summary>
    Public Function pSplit(ByVal TargetStr As String, ByVal Sep As String, ByRef Arr() As String) As Short
        Dim cnt As Short

        cnt = 1
        While 0 <> InStr(TargetStr, Sep, CompareMethod.Binary)
            If UBound(Arr) = cnt Then
                Exit While
            End If
            Arr(cnt) = Left(TargetStr, InStr(TargetStr, Sep, CompareMethod.Binary) - 1)
            ' Keeps the text after the first separator: for "a,b,c", position 2 gives a length of
            ' 5 - 2 - 1 + 1 = 3, which is "b,c".
            TargetStr = Right(TargetStr, Len(TargetStr) - InStr(TargetStr, Sep, CompareMethod.Binary) - Len(Sep) + 1)
            cnt = cnt + 1
        End While
        Arr(cnt) = TargetStr

        pSplit = cnt
    End Function

    ''' <summary>
    ''' Stores only the pieces that come before a separator, up to SepCount of them. The text after
    ''' the last separator is never stored: "a,b,c" with SepCount 5 fills "a" and "b" only. SepCount
    ''' is read but not changed.
    ''' </summary>
    Public Sub pSplitCount(ByVal TargetStr As String, ByVal Sep As String, ByRef Arr() As String, ByRef SepCount As Short)
        Dim cnt As Short

        cnt = 1
        While 0 <> InStr(TargetStr, Sep, CompareMethod.Binary)
            Arr(cnt) = Left(TargetStr, InStr(TargetStr, Sep, CompareMethod.Binary) - 1)
            TargetStr = Right(TargetStr, Len(TargetStr) - InStr(TargetStr, Sep, CompareMethod.Binary) - Len(Sep) + 1)
            cnt = cnt + 1
            If SepCount < cnt Then
                Exit Sub
            End If
        End While
    End Sub

    ''' <summary>
    ''' Splits while skipping empty fields, so runs of separators act as one. Once the SepCount-th
    ''' non-empty field is reached, the whole remaining text is stored in that slot. For example, "a
    ''' b c" with " " and SepCount 2 gives "a" and "b c".
    ''' </summary>
    Public Sub pSplitCountNone(ByVal TargetStr As String, ByVal Sep As String, ByRef Arr() As String, ByRef SepCount As Short)
        Dim cnt As Short
        Dim tStr As String

        cnt = 1
        While 0 <> InStr(TargetStr, Sep, CompareMethod.Binary)
            tStr = Left(TargetStr, InStr(TargetStr, Sep, CompareMethod.Binary) - 1)
            If tStr <> "" Then
                If SepCount > cnt Then
                    Arr(cnt) = tStr
                Else
                    Arr(cnt) = TargetStr
                    Exit Sub
                End If
                cnt = cnt + 1
            End If
            TargetStr = Right(TargetStr, Len(TargetStr) - InStr(TargetStr, Sep, CompareMethod.Binary) - Len(Sep) + 1)
        End While
        ' Runs when the text ran out of separators before SepCount was reached. The final
        ' remainder goes in the next slot and can be empty if the text ended with a separator.
        Arr(cnt) = TargetStr

    End Sub


    ''' <summary>
    ''' Returns whichever of CmpStr1 or CmpStr2 equals TargetStr, checking CmpStr1 first, or "" on
    ''' no match. An empty TargetStr always gives "", even when a candidate is also empty.
    ''' </summary>
    Public Function pStr3Cmp(ByVal TargetStr As String, ByVal CmpStr1 As String, ByVal CmpStr2 As String) As String
        Dim Length As Short

        Length = Len(TargetStr)
        If Length = 0 Then
            pStr3Cmp = ""
            Exit Function
        End If

        If TargetStr = CmpStr1 Then
            pStr3Cmp = CmpStr1
            Exit Function
        ElseIf TargetStr = CmpStr2 Then
            pStr3Cmp = CmpStr2
            Exit Function
        End If

        pStr3Cmp = ""
    End Function

    ''' <summary>
    ''' Uppercases only ASCII a-z, one global replacement per letter present. All other characters,
    ''' such as full-width letters, stay as they are, unlike UCase on the whole string.
    ''' </summary>
    Public Function pStrAlphaUcase(ByVal TargetStr As String) As String
        Dim tAddr As String
        Dim cnt As Short

        For cnt = 1 To Len(ALPHA)
            tAddr = pStrGetChr(ALPHA, cnt, 1)
            If InStr(TargetStr, tAddr, CompareMethod.Binary) Then
                TargetStr = pStrgSub(TargetStr, tAddr, UCase(tAddr))
            End If
        Next cnt

        pStrAlphaUcase = TargetStr
    End Function

    ''' <summary>
    ''' The sense is inverted: False means CmpStr2 starts with CmpStr1, and True means it does not.
    ''' An empty CmpStr1 always gives False. IsComment relies on this through Not.
    ''' </summary>
    Public Function pStrArg1LCmp(ByVal CmpStr1 As String, ByVal CmpStr2 As String) As Boolean
        Dim Length As Short

        Length = Len(CmpStr1)
        If Left(CmpStr1, Length) = Left(CmpStr2, Length) Then
            pStrArg1LCmp = False
        Else
            pStrArg1LCmp = True
        End If
    End Function

    ''' <summary>
    ''' Same inverted test for the end of the string: False when CmpStr2 ends with CmpStr1.
    ''' </summary>
    Public Function pStrArg1LTCmp(ByVal CmpStr1 As String, ByVal CmpStr2 As String) As Boolean
        Dim Length As Short

        Length = Len(CmpStr1)
        If Left(CmpStr1, Length) = Right(CmpStr2, Length) Then
            pStrArg1LTCmp = False
        Else
            pStrArg1LTCmp = True
        End If
    End Function

    ''' <summary>
    ''' Sets elements 1..UBound to ""; element 0 is left untouched.
    ''' </summary>
    Public Sub pStrArrCls(ByRef ClsData() As String)
        Dim i As Short

        For i = 1 To UBound(ClsData)
            ClsData(i) = ""
        Next i
    End Sub

    ''' <summary>
    ''' Empties the text between each IndexL and the next IndexR while keeping both delimiters. For
    ''' example, "a(xy)b(z)c" with "(" and ")" gives "a()b()c". It is built around one-character
    ''' delimiters: Left keeps through the first character of IndexL, and the next search starts two
    ''' past it, just beyond the IndexR that now sits next to it.
    ''' </summary>
    Public Function pStrBtNull(ByVal TargetStr As String, ByVal IndexL As String, ByVal IndexR As String) As String
        Dim tPointL As Short
        Dim tPointR As Short

        If InStr(TargetStr, IndexL, CompareMethod.Binary) = 0 Or InStr(TargetStr, IndexR, CompareMethod.Binary) = 0 Then
            pStrBtNull = TargetStr
            Exit Function
        End If

        tPointL = -1
        Do
            tPointL = InStr(tPointL + 2, TargetStr, IndexL, CompareMethod.Binary)
            tPointR = InStr(tPointL + 1, TargetStr, IndexR, CompareMethod.Binary)
            If tPointL = 0 Or tPointR = 0 Then
                pStrBtNull = TargetStr
                Exit Function
            End If

            TargetStr = Left(TargetStr, tPointL) & Right(TargetStr, Len(TargetStr) - tPointR + 1)
        Loop
    End Function

    ''' <summary>
    ''' Removes everything from the first IndexL through the last IndexR, delimiters included:
    ''' "a(x)b(y)c" gives "ac". The text is returned unchanged if either delimiter is missing or the
    ''' first IndexL comes after the first IndexR.
    ''' </summary>
    Public Function pStrWBtNull(ByVal TargetStr As String, ByVal IndexL As String, ByVal IndexR As String) As String
        If 0 = pIndex(TargetStr, IndexL) Or 0 = pIndex(TargetStr, IndexR) Then
            pStrWBtNull = TargetStr
        ElseIf InStr(TargetStr, IndexL, CompareMethod.Binary) > InStr(TargetStr, IndexR, CompareMethod.Binary) Then
            pStrWBtNull = TargetStr
        Else
            pStrWBtNull = pStrICpy(TargetStr, IndexL) & pStrIbrCpy(TargetStr, IndexR)
        End If
    End Function

    ''' <summary>
    ''' Returns the text between the first IndexL and the first IndexR that follows it: "a(x)b"
    ''' gives "x". If IndexR appears only before IndexL, everything after IndexL is returned. If
    ''' either is missing, the input comes back whole.
    ''' </summary>
    Public Function pStrBtStr(ByVal TargetStr As String, ByVal IndexL As String, ByVal IndexR As String) As String
        If InStr(TargetStr, IndexL, CompareMethod.Binary) = 0 Or InStr(TargetStr, IndexR, CompareMethod.Binary) = 0 Then
            pStrBtStr = TargetStr
        Else
            pStrBtStr = pStrICpy(pStrIrCpy(TargetStr, IndexL), IndexR)
        End If
    End Function

    ''' <summary>
    ''' Bubble-sorts DataSort(1..n) in place by the file-name part after the last "\", moving from
    ''' the end toward i. When both first characters give negative Asc codes, those codes decide the
    ''' order; otherwise the names are compared with "&gt;". Asc raises an error on an empty name,
    ''' so no path may end in "\".
    ''' </summary>
    Public Sub pStrCKeySort(ByRef DataSort() As String, ByVal n As Short)
        Dim tBuf As String
        Dim i, j As Short
        Dim k As Integer
        Dim l As Integer

        For i = 1 To n
            For j = n To i + 1 Step -1
                k = Asc(pStrFileName(DataSort(j - 1)))
                l = Asc(pStrFileName(DataSort(j)))
                If k < 0 And l < 0 Then
                    If k > l Then
                        tBuf = DataSort(j)
                        DataSort(j) = DataSort(j - 1)
                        DataSort(j - 1) = tBuf
                    End If
                    Continue For
                End If
                If pStrFileName(DataSort(j - 1)) > pStrFileName(DataSort(j)) Then
                    tBuf = DataSort(j)
                    DataSort(j) = DataSort(j - 1)
                    DataSort(j - 1) = tBuf
                End If
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' The same descending-j bubble sort as pStrCKeySort, but comparing whole strings with "&gt;".
    ''' </summary>
    Public Sub pStrSort(ByRef DataSort() As String, ByVal n As Short)
        Dim tBuf As String
        Dim i, j As Short

        For i = 1 To n
            For j = n To i + 1 Step -1
                If DataSort(j - 1) > DataSort(j) Then
                    tBuf = DataSort(j)
                    DataSort(j) = DataSort(j - 1)
                    DataSort(j - 1) = tBuf
                End If
            Next j
        Next i
    End Sub


    ''' <summary>
    ''' Everything before the last "\": "C:\a\b.txt" gives "C:\a". A path without "\" is returned
    ''' whole.
    ''' </summary>
    Public Function pStrDirName(ByVal PathName As String) As String
        pStrDirName = pStrIbCpy(PathName, "\")
    End Function

    ''' <summary>
    ''' Replaces every sStr with dStr in one left-to-right pass. The finished text is moved into
    ''' RetBuf and never scanned again, so a dStr that contains sStr does not loop, unlike pStrgSub.
    ''' </summary>
    Public Function pStrEgSub(ByVal CutData As String, ByVal sStr As String, ByVal dStr As String) As String
        Dim RetBuf As String

        While 0 <> InStr(CutData, sStr, CompareMethod.Binary)
            RetBuf = RetBuf & Left(CutData, InStr(CutData, sStr, CompareMethod.Binary) - 1) & dStr
            CutData = Right(CutData, Len(CutData) - (InStr(CutData, sStr, CompareMethod.Binary) - 1 + Len(sStr)))
        End While

        pStrEgSub = RetBuf & CutData
    End Function


    ''' <summary>
    ''' Everything after the last "\", or the whole path if there is none.
    ''' </summary>
    Public Function pStrFileName(ByVal PathName As String) As String
        pStrFileName = pStrIbrCpy(PathName, "\")
    End Function

    ''' <summary>
    ''' If the path ends in "/", cuts from the last "/" first, then keeps what follows the new last
    ''' "/". For example, "h/dir/" gives "dir". Only one trailing "/" is removed this way.
    ''' </summary>
    Private Function pStrFileNameS(ByVal PathName As String) As String
        If Not pStrArg1LTCmp("/", PathName) Then
            PathName = pStrIbCpy(PathName, "/")
        End If

        pStrFileNameS = pStrIbrCpy(PathName, "/")
    End Function

    Public Function pStrURLtoBaseName(ByVal PathName As String) As String
        pStrURLtoBaseName = pStrFileNameS(pStrDirBaseName(PathName))
    End Function

    ''' <summary>
    ''' Text after the last "." in the whole string, so a dot in a folder name also counts. A string
    ''' without "." is returned whole.
    ''' </summary>
    Public Function pStrFileNameIndex(ByVal PathName As String) As String
        pStrFileNameIndex = pStrIbrCpy(PathName, ".")
    End Function

    Public Function pStrFileNameNonIndex(ByVal PathName As String) As String
        pStrFileNameNonIndex = pStrIbCpy(PathName, ".")
    End Function

    ''' <summary>
    ''' File name without its last extension: "C:\d\a.tar.gz" gives "a.tar".
    ''' </summary>
    Public Function pStrFileBaseName(ByVal PathName As String) As String
        pStrFileBaseName = pStrFileNameNonIndex(pStrFileName(PathName))
    End Function


    ''' <summary>
    ''' Name of the containing folder: "C:\a\b\c.txt" gives "b".
    ''' </summary>
    Public Function pStrDirBaseName(ByVal PathName As String) As String
        pStrDirBaseName = pStrFileName(pStrDirName(PathName))
    End Function

    ''' <summary>
    ''' Acts like Mid(TargetStr, n, Count) with n 1-based. Right rejects a negative length, so n
    ''' must not exceed Len(TargetStr) + 1.
    ''' </summary>
    Public Function pStrGetChr(ByVal TargetStr As String, ByVal n As Short, ByVal Count As Short) As String
        pStrGetChr = Left(Right(TargetStr, Len(TargetStr) - n + 1), Count)
    End Function

    ''' <summary>
    ''' Replaces every sStr, rescanning from the start each time, so new matches formed across a
    ''' replacement are also replaced: "aaaa" with "aa" to "a" ends as "a". If dStr contains sStr,
    ''' the loop never ends.
    ''' </summary>
    Public Function pStrgSub(ByVal CutData As String, ByVal sStr As String, ByVal dStr As String) As String
        While 0 <> InStr(CutData, sStr, CompareMethod.Binary)
            CutData = Left(CutData, InStr(CutData, sStr, CompareMethod.Binary) - 1) & dStr & Right(CutData, Len(CutData) - (InStr(CutData, sStr, CompareMethod.Binary) - 1 + Len(sStr)))
        End While

        pStrgSub = CutData
    End Function

    ''' <summary>
    ''' Scans backward: i is how many trailing characters are taken, and the first i whose tail
    ''' starts with Sep marks the last occurrence. For "a\b\c", i = 2 gives "a\b".
    ''' </summary>
    Public Function pStrIbCpy(ByVal TargetStr As String, ByVal Sep As String) As String
        Dim i As Integer

        If 0 = InStr(TargetStr, Sep, CompareMethod.Binary) Then
            pStrIbCpy = TargetStr
        Else
            For i = 1 To Len(TargetStr)
                If Sep = Left(Right(TargetStr, i), Len(Sep)) Then
                    pStrIbCpy = Left(TargetStr, Len(TargetStr) - i)
                    Exit For
                End If
            Next i
        End If
    End Function

    ''' <summary>
    ''' Same backward scan as pStrIbCpy, but keeps the i - Len(Sep) characters after the last Sep:
    ''' "a::b" with "::" matches at i = 3 and returns "b".
    ''' </summary>
    Public Function pStrIbrCpy(ByVal TargetStr As String, ByVal Sep As String) As String
        Dim i As Integer

        If 0 = InStr(TargetStr, Sep, CompareMethod.Binary) Then
            pStrIbrCpy = TargetStr
        Else
            For i = 1 To Len(TargetStr)
                If Sep = Left(Right(TargetStr, i), Len(Sep)) Then
                    pStrIbrCpy = Right(TargetStr, i - Len(Sep))
                    Exit For
                End If
            Next i
        End If
    End Function

    ''' <summary>
    ''' Text before the first Sep, or the whole string if Sep is absent.
    ''' </summary>
    Public Function pStrICpy(ByVal TargetStr As String, ByVal Sep As String) As String
        If 0 = InStr(TargetStr, Sep, CompareMethod.Binary) Then
            pStrICpy = TargetStr
        Else
            pStrICpy = Left(TargetStr, InStr(TargetStr, Sep, CompareMethod.Binary) - 1)
        End If
    End Function

    ''' <summary>
    ''' 1-based position of the last occurrence of Index, or 0 if none: "a\b\c" with "\" finds i = 2
    ''' and returns 5 - 2 + 1 = 4.
    ''' </summary>
    Public Function pStrInbStr(ByVal TargetStr As String, ByVal Index As String) As Short
        Dim i As Short
        If 0 = InStr(TargetStr, Index, CompareMethod.Binary) Then
            pStrInbStr = 0
        Else
            For i = 1 To Len(TargetStr)
                If Index = Left(Right(TargetStr, i), Len(Index)) Then
                    pStrInbStr = Len(TargetStr) - i + 1
                    Exit For
                End If
            Next i
        End If
    End Function

    ''' <summary>
    ''' Text after the first Sep, or the whole string if Sep is absent.
    ''' </summary>
    Public Function pStrIrCpy(ByVal TargetStr As String, ByVal Sep As String) As String
        If 0 = InStr(TargetStr, Sep, CompareMethod.Binary) Then
            pStrIrCpy = TargetStr
        Else
            pStrIrCpy = Right(TargetStr, Len(TargetStr) - InStr(TargetStr, Sep, CompareMethod.Binary) - Len(Sep) + 1)
        End If
    End Function

    ''' <summary>
    ''' Same as pStrIbCpy, except that a missing Sep gives "".
    ''' </summary>
    Public Function pStrKbCpy(ByVal TargetStr As String, ByVal Sep As String) As String
        Dim i As Integer

        If 0 = InStr(TargetStr, Sep, CompareMethod.Binary) Then
            pStrKbCpy = ""
        Else
            For i = 1 To Len(TargetStr)
                If Sep = Left(Right(TargetStr, i), Len(Sep)) Then
                    pStrKbCpy = Left(TargetStr, Len(TargetStr) - i)
                    Exit For
                End If
            Next i
        End If
    End Function

    ''' <summary>
    ''' Same as pStrIbrCpy, except that a missing Sep gives "".
    ''' </summary>
    Public Function pStrKbrCpy(ByVal TargetStr As String, ByVal Sep As String) As String
        Dim i As Integer

        If 0 = InStr(TargetStr, Sep, CompareMethod.Binary) Then
            pStrKbrCpy = ""
        Else
            For i = 1 To Len(TargetStr)
                If Sep = Left(Right(TargetStr, i), Len(Sep)) Then
                    pStrKbrCpy = Right(TargetStr, i - Len(Sep))
                    Exit For
                End If
            Next i
        End If
    End Function

    ''' <summary>
    ''' Same as pStrICpy, except that a missing Sep gives "".
    ''' </summary>
    Public Function pStrKCpy(ByVal TargetStr As String, ByVal Sep As String) As String
        If 0 = InStr(TargetStr, Sep, CompareMethod.Binary) Then
            pStrKCpy = ""
        Else
            pStrKCpy = Left(TargetStr, InStr(TargetStr, Sep, CompareMethod.Binary) - 1)
        End If
    End Function

    ''' <summary>
    ''' Same as pStrIrCpy, except that a missing Sep gives "".
    ''' </summary>
    Public Function pStrKrCpy(ByVal TargetStr As String, ByVal Sep As String) As String
        If 0 = InStr(TargetStr, Sep, CompareMethod.Binary) Then
            pStrKrCpy = ""
        Else
            pStrKrCpy = Right(TargetStr, Len(TargetStr) - InStr(TargetStr, Sep, CompareMethod.Binary) - Len(Sep) + 1)
        End If
    End Function

    ''' <summary>
    ''' Compares only the common-length prefix and returns False when the shorter string is a prefix
    ''' of the longer one: "abc" and "ab" give False. If either string is empty, the result is True.
    ''' </summary>
    Public Function pStrlCmp(ByVal CmpStr1 As String, ByVal CmpStr2 As String) As Boolean
        Dim Length As Short

        If Len(CmpStr1) < Len(CmpStr2) Then
            Length = Len(CmpStr1)
        Else
            Length = Len(CmpStr2)
        End If

        If Length = 0 Then
            pStrlCmp = True
        ElseIf Left(CmpStr1, Length) = Left(CmpStr2, Length) Then
            pStrlCmp = False
        Else
            pStrlCmp = True
        End If
    End Function

    ''' <summary>
    ''' False when the first Length characters match. Left rejects a negative Length.
    ''' </summary>
    Public Function pStrnCmp(ByRef CmpStr1 As String, ByRef CmpStr2 As String, ByRef Length As Short) As Boolean
        If Left(CmpStr1, Length) = Left(CmpStr2, Length) Then
            pStrnCmp = False
        Else
            pStrnCmp = True
        End If
    End Function

    Public Function pStrnCpy(ByRef TargetStr As String, ByRef Length As Short) As String
        pStrnCpy = Left(TargetStr, Length)
    End Function

    ''' <summary>
    ''' Drops the first Length characters: "abc" with 2 gives "c". When the string is shorter than
    ''' Length, it is returned whole rather than emptied.
    ''' </summary>
    Public Function pStrnrCpy(ByRef TargetStr As String, ByRef Length As Short) As String
        If Len(TargetStr) < Length Then
            pStrnrCpy = TargetStr
        Else
            pStrnrCpy = Right(TargetStr, Len(TargetStr) - Length)
        End If
    End Function

    ''' <summary>
    ''' Concatenates TargetStr Count times. With Count 0 or less, the loop never assigns, so the
    ''' result is Nothing, not "".
    ''' </summary>
    Public Function pStrSetFill(ByVal TargetStr As String, ByVal Count As Short) As String
        Dim i As Short

        For i = 1 To Count
            pStrSetFill = pStrSetFill & TargetStr
        Next i
    End Function

    ''' <summary>
    ''' Trims, then deletes every remaining ASCII space inside the text. Tabs and full-width spaces
    ''' are kept.
    ''' </summary>
    Public Function pStrSpaCut(ByVal TargetStr As String) As String
        TargetStr = Trim(TargetStr)

        While 0 <> InStr(TargetStr, " ", CompareMethod.Binary)
            TargetStr = Left(TargetStr, InStr(TargetStr, " ", CompareMethod.Binary) - 1) & Right(TargetStr, Len(TargetStr) - InStr(TargetStr, " ", CompareMethod.Binary))
        End While

        pStrSpaCut = TargetStr
    End Function

    ''' <summary>
    ''' Replaces only the first sStr. pExpand depends on this to handle one tab per pass.
    ''' </summary>
    Public Function pStrSub(ByVal TargetStr As String, ByRef sStr As String, ByRef dStr As String) As String

        pStrSub = TargetStr

        If InStr(pStrSub, sStr, CompareMethod.Binary) Then
            pStrSub = Left(pStrSub, InStr(pStrSub, sStr, CompareMethod.Binary) - 1) & dStr & Right(pStrSub, Len(pStrSub) - (InStr(pStrSub, sStr, CompareMethod.Binary) - 1 + Len(sStr)))
        End If
    End Function

    ''' <summary>
    ''' Collapses runs of Index into one ("a,,,b" with "," gives "a,b") by repeatedly replacing the
    ''' doubled form. TargetStr is ByRef, so the caller's variable is changed as well.
    ''' </summary>
    Public Function pStrTin(ByRef TargetStr As String, ByRef Index As String) As String
        Dim tBuf1 As String

        tBuf1 = Index & Index

        While 0 <> InStr(TargetStr, tBuf1, CompareMethod.Binary)
            TargetStr = pStrgSub(TargetStr, tBuf1, Index)
        End While

        pStrTin = TargetStr
    End Function

    ''' <summary>
    ''' Thin wrappers over Left, Len, Mid and Right; lengths and positions count UTF-16 characters.
    ''' </summary>
    Public Function pUniLeft(ByVal str1 As String, ByVal n As Short) As String
        pUniLeft = Left(str1, n)
    End Function

    Public Function pUniLen(ByVal str1 As String) As Integer
        pUniLen = Len(str1)
    End Function

    Public Function pUniMidB(ByVal str1 As String, ByVal Start As Short, ByVal Length As Short) As String
        pUniMidB = Mid(str1, Start, Length)
    End Function

    Public Function pUniRight(ByVal str1 As String, ByVal n As Short) As String
        pUniRight = Right(str1, n)
    End Function

    ''' <summary>
    ''' Number of bytes in Encoding.Default, so the result depends on the platform's default
    ''' encoding, unlike the character counts from pUniLen.
    ''' </summary>
    Public Function pStrConvLenB(ByVal TargetStr As String) As Integer
        pStrConvLenB = Encoding.Default.GetByteCount(TargetStr)
    End Function

    ''' <summary>
    ''' Linear exact-match search of Arr(1..ArrCount); element 0 is not checked.
    ''' </summary>
    Public Function pArrExist(ByVal Arr As String(), ByVal ArrCount As Integer, ByVal SearchStr As String) As Boolean
        Dim cnt As Integer
        Dim ret As Boolean = False

        For cnt = 1 To ArrCount
            If Arr(cnt) = SearchStr Then
                ret = True
                Exit For
            End If
        Next cnt
        pArrExist = ret
    End Function

    ''' <summary>
    ''' Everything before the first comment marker, or the whole line if there is none.
    ''' </summary>
    Public Function pStrCutComment(ByVal buf As String) As String
        pStrCutComment = pStrICpy(buf, C_COMMENT)
    End Function

    ''' <summary>
    ''' True only when buf begins with the marker; leading spaces are not trimmed, so an indented
    ''' marker is not recognised.
    ''' </summary>
    Public Function IsComment(ByVal buf As String) As Boolean
        IsComment = Not pStrArg1LCmp(C_COMMENT, buf)
    End Function

    ''' <summary>
    ''' Case-insensitive equality done by uppercasing both sides; pStriCmp at the end of this module
    ''' does the same.
    ''' </summary>
    Public Function pStrCmpUCase(ByVal CmpStr1 As String, ByVal CmpStr2 As String) As Boolean
        pStrCmpUCase = (UCase(CmpStr1) = UCase(CmpStr2))
    End Function

    ''' <summary>
    ''' Prefixes " - " unless the text is empty or only spaces, in which case it is returned
    ''' unchanged.
    ''' </summary>
    Public Function pStrAddHyp(ByVal TargetStr As String) As String
        If Trim(TargetStr) = "" Then
            pStrAddHyp = TargetStr
        Else
            pStrAddHyp = " - " & TargetStr
        End If
    End Function


    '----------------------------------------------------------------------------
    '   機能        :   指定文字から右を切り取る関数
    '   返り値      :   元の文字列が区切り文字で始まらない場合は元の文字列
    '               :   それ以外の場合は先頭の区切り文字を除いた右の文字列
    '   機能説明    :   指定文字から右を切り取る
    '----------------------------------------------------------------------------
    Public Function pStrLrCpy(ByVal TargetStr As String, ByVal Sep As String) As String
        Dim SepCount As Integer

        ' With a multi-character Sep the whole unit is counted: "ababx" with "ab" gives 2, so 4
        ' characters are cut.
        SepCount = pIndexL(TargetStr, Sep)
        If SepCount = 0 Then
            pStrLrCpy = TargetStr

            Exit Function
        End If

        ' Example: "--x" with Sep "-" gives SepCount=2, so 2 characters are cut and "x" is
        ' returned.
        pStrLrCpy = pStrnrCpy(TargetStr, SepCount * Len(Sep))
    End Function


    ''' <summary>
    ''' Joins Arr(1..Count) with Sep after each element, then pStrIbCpy drops the final Sep: {"a",
    ''' "b"} with "," gives "a,b". With Count 0, BufData stays Nothing and is returned as is.
    ''' </summary>
    Public Function pStrCArrToString(ByVal Arr() As String, ByVal Count As Integer, Optional ByVal Sep As String = vbCrLf) As Object
        Dim cnt As Integer
        Dim BufData As String = Nothing
        For cnt = 1 To Count
            BufData = BufData & Arr(cnt) & Sep
        Next cnt

        pStrCArrToString = pStrIbCpy(BufData, Sep)
    End Function

    Public Function pStriCmp(ByVal s1 As String, ByVal s2 As String) As Boolean
        pStriCmp = UCase(s1) = UCase(s2)
    End Function


End Module
