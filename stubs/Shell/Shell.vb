' Stand-in for one member of Visual Basic's run-time, Interaction.Shell, compiled into the
' installer project only. Mono's Shell takes a command that starts with a backslash path
' ("\cacls.exe ...", "<folder>Menu\SetAddinMenu.exe ...") as a file name and fails with
' FileNotFoundException. This turns backslashes into "/", starts a program that is missing from its
' folder by its name on PATH, and hands on to the run-time's own Shell with the same style and wait.
Option Strict Off
Option Explicit On

Module ShellStub

    Public Function Shell(ByVal PathName As String, Optional ByVal Style As AppWinStyle = AppWinStyle.MinimizedFocus, Optional ByVal Wait As Boolean = False, Optional ByVal Timeout As Integer = -1) As Integer
        Dim nExe As Integer
        Dim Program As String
        Dim Found As String

        PathName = Replace(PathName, "\", "/")
        nExe = InStr(1, PathName, ".exe", CompareMethod.Text)
        If nExe <> 0 Then
            Program = Left(PathName, nExe + 3)
            If Not System.IO.File.Exists(Program) Then
                For Each Dir As String In Split(Environ("PATH"), ":")
                    Found = System.IO.Path.Combine(Dir, System.IO.Path.GetFileName(Program))
                    If Dir <> "" AndAlso System.IO.File.Exists(Found) Then
                        PathName = Found & Mid(PathName, nExe + 4)
                        Exit For
                    End If
                Next
            End If
        End If
        Return Interaction.Shell(PathName, Style, Wait, Timeout)
    End Function

End Module
