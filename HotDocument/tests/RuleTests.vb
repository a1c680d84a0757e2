Imports HotDocument

''' <summary>
''' The rules that the export's markers and comment lines rest on.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub DocCommentsBecomeCommentLines()
        Dim env As New TestEnv()
        ' The ini path, the globals and the function comment setup run in this order before the
        ' private Comment functions are called.
        iSetmIniPath("8.0")
        SetGlobalData(Nothing, 53)
        SetFuncCommentInit()
        Dim Full = "<summary>" & vbCrLf & "First line." & vbCrLf & "Second line." & vbCrLf & "</summary>" & vbCrLf &
                   "<param name=""a"">The a</param>" & vbCrLf & "<param name=""b""></param>" & vbCrLf & "<returns>Sum</returns>"

        ' A later line of a text lines up under the first; a param without text is still listed.
        Assert.Equal("'%%  summary : First line." & vbCrLf & "'%%            Second line." & vbCrLf &
                     "'%%  param : a - The a" & vbCrLf & "'%%  b - " & vbCrLf & "'%%  returns : Sum" & vbCrLf,
                     TestEnv.CallPrivate("Comment", "SetCommentFunc", Full))
        ' A one-line summary gives a single comment line ending in CRLF.
        Assert.Equal("'%%  summary : Adds." & vbCrLf, TestEnv.CallPrivate("Comment", "SetCommentFunc", "<summary>Adds.</summary>"))
        ' The one-line form keeps the summary's first line only.
        Assert.Equal("First line.", TestEnv.CallPrivate("Comment", "SetCommentSummary", Full, True))
        ' An unclosed summary gives no lines at all.
        Assert.Equal("", TestEnv.CallPrivate("Comment", "SetCommentFunc", "<summary>not closed"))
    End Sub

    <Fact>
    Public Sub SetDigitKeepsOnlyPlainNumbers()
        ' A pair of plain numbers is kept; an expression or an empty input gives an empty string.
        Assert.Equal("(640, 480)", TestEnv.CallPrivate("SourceToText", "SetDigit", "(640, 480)"))
        Assert.Equal("", TestEnv.CallPrivate("SourceToText", "SetDigit", "(Me.Width, 20)"))
        Assert.Equal("", TestEnv.CallPrivate("SourceToText", "SetDigit", ""))
    End Sub

    <Fact>
    Public Sub StringHelpersThatTheMarkersUse()
        Dim Arr(2) As String
        ' pSplit fills from index 1 and returns the count, 2 here. With Arr sized 3, the last slot
        ' keeps the rest, separator included: b,c.
        Assert.Equal(2, pSplit("a,b,c", ",", Arr))
        Assert.Equal({Nothing, "a", "b,c"}, Arr)

        ' pStrIbCpy keeps what comes before the last \, and pStrIbrCpy keeps what comes after it,
        ' or the whole string when there is no \.
        Assert.Equal("C:\a", pStrIbCpy("C:\a\b.txt", "\"))
        Assert.Equal("b.txt", pStrIbrCpy("C:\a\b.txt", "\"))
        Assert.Equal("none", pStrIbrCpy("none", "\"))
        ' Stripping CRLF from the right leaves nothing of two CRLFs.
        Assert.Equal("", pStrLrCpy(vbCrLf & vbCrLf, vbCrLf))

        ' Tabs become spaces up to the next multiple of 4: "ab" ends at column 2, so the tab
        ' becomes two spaces.
        Assert.Equal("ab  c", pExpand("ab" & vbTab & "c", 4))
        Assert.Equal("    x   y", pExpand(vbTab & "x" & vbTab & "y", 4))
    End Sub

End Class
