' Wraps file-system, process and timing calls from the Visual Basic runtime so that callers get
' status codes instead of exceptions. Most functions turn a runtime error into ERR_CODE (-1) and
' success into NORMAL_CODE (0). sFileAccess sorts a path into ATTR_NORMAL or ATTR_DIRECTORY, and
' sFileCopy uses it to require a plain source file before copying. ssleep waits on the shared
' gSleepTime field while pumping the message queue through sDoEvents.
Option Strict Off
Option Explicit On

Imports System.IO

Module SystemCall

    Public ATTR_NORMAL As FileAttribute = FileAttribute.Normal
    Public ATTR_VOLUME As FileAttribute = FileAttribute.Volume
    Public ATTR_DIRECTORY As FileAttribute = FileAttribute.Directory
    Public gSleepTime As Integer
    Public Const NORMAL_CODE As Short = 0
    Public Const ERR_CODE As Short = -1


    Public Sub sDoEvents()
        Application.DoEvents()
    End Sub

    Public Function sFileAccess(ByVal PathName As String) As Short
        Dim FileAttr As Short
        On Error Resume Next

        FileAttr = GetAttr(PathName)
        If Err.Number <> 0 Then
            sFileAccess = ERR_CODE
            Exit Function
        End If

        ' Volumes count as directories here. For example, a path with only the ReadOnly bit gives
        ' ATTR_NORMAL (0), while one with Directory (16) gives ATTR_DIRECTORY.
        If (FileAttr And ATTR_VOLUME) = 0 And (FileAttr And ATTR_DIRECTORY) = 0 Then
            sFileAccess = ATTR_NORMAL
        Else
            sFileAccess = ATTR_DIRECTORY
        End If

    End Function


    Public Function sMkDir(ByVal PathName As String) As Short
        On Error Resume Next

        MkDir(PathName)

        If Err.Number <> 0 Then
            sMkDir = ERR_CODE
            Exit Function
        Else
            sMkDir = NORMAL_CODE
        End If

    End Function

    Public Function sOpenOutput(ByVal FileName As String, ByRef FileNum As Short) As Short
        On Error Resume Next
        FileOpen(FileNum, FileName, OpenMode.Output)
        If Err.Number <> 0 Then
            sOpenOutput = ERR_CODE
            Exit Function
        Else
            sOpenOutput = NORMAL_CODE
        End If

    End Function


    Public Function sShell(ByVal CommandStr As String) As Short
        On Error Resume Next

        Shell(CommandStr, AppWinStyle.NormalFocus)
        If Err.Number <> 0 Then
            sShell = ERR_CODE
            Exit Function
        Else
            sShell = NORMAL_CODE
        End If

    End Function

    Public Sub ssleep(ByRef SleepTime As Short)

        gSleepTime = 1
        ' The loop never changes gSleepTime, so it ends only once the value reaches SleepTime
        ' during events run by sDoEvents. A SleepTime of 1 or less skips the loop.
        Do While (gSleepTime < SleepTime)
            Call sDoEvents()
        Loop
        sDoEvents()
        gSleepTime = 0

    End Sub


    Public Function sGetEnv(ByVal Env As String) As String
        sGetEnv = Environ(Env)

    End Function


    Public Function sFileCopy(ByVal SrcFileName As String, ByVal DestFileName As String) As Boolean
        On Error Resume Next
        ' Missing paths, directories and volumes are rejected before copying.
        If sFileAccess(SrcFileName) <> ATTR_NORMAL Then
            sFileCopy = False
            Exit Function
        End If

        FileCopy(SrcFileName, DestFileName)

        If Err.Number <> 0 Then
            sFileCopy = False
            Exit Function
        End If

        sFileCopy = True

    End Function


End Module
