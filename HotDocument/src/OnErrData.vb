' Wraps EnvDTE calls in On Error Resume Next so failures never propagate: each function returns
' the value or a success flag, and shows an error box only when mCheckExecStat(X_A_ONERRMSG) is
' nonzero.
Option Strict Off
Option Explicit On

Module OnErrData

    Public Function eProjectFullName(ByVal nProject As EnvDTE.Project) As String

        On Error Resume Next
        ' If FullName fails, the assignment is skipped and the result stays Nothing.
        eProjectFullName = nProject.FullName

        If Not mCheckExecStat(X_A_ONERRMSG) = 0 And _
          Not Err.Number = 0 Then
            ePutExBoxOK(E_ONERROR_SETDATA, Err.Number, Err.Description)
        End If

    End Function


    Public Function eProjectItemActivate(ByVal nProjectItem As EnvDTE.ProjectItem) As Boolean

        On Error Resume Next
        nProjectItem.Open(EnvDTE.Constants.vsViewKindPrimary).Activate()
        eProjectItemActivate = Err.Number = 0

        If Not mCheckExecStat(X_A_ONERRMSG) = 0 And _
          Not Err.Number = 0 Then
            ePutExBoxOK(E_ONERROR_SETDATA, nProjectItem.Name, Err.Description)
        End If

    End Function

    Public Function eExecuteViewCode(ByVal applicationObject As EnvDTE.DTE, _
      ByVal nProjectItem As EnvDTE.ProjectItem) As Boolean


        On Error Resume Next
        applicationObject.ExecuteCommand("View.ViewCode")
        eExecuteViewCode = Err.Number = 0

        If Not mCheckExecStat(X_A_ONERRMSG) = 0 And _
          Not Err.Number = 0 Then
            ePutExBoxOK(E_ONERROR_SETDATA, nProjectItem.Name, Err.Description)
        End If
        SystemCall.sDoEvents()

    End Function


End Module
