Option Strict Off
Option Explicit On

Imports Extensibility
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars

''' <summary>
''' The add-in's start. The IDE creates this class from the .AddIn file, and each installed edition
''' (Visual Basic, C#) gets a command on the Tools menu whose Exec runs that edition's export.
''' </summary>
Public Class Connect
    Implements IDTExtensibility2
    Implements IDTCommandTarget

    Private applicationObject As DTE
    Private addInInstance As AddIn

    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As ext_ConnectMode, ByVal addInInst As Object, ByRef custom As Array) Implements IDTExtensibility2.OnConnection
        applicationObject = CType(application, DTE)
        addInInstance = CType(addInInst, AddIn)
        gAppExeName = EXECNAME
        iSetmIniPath(applicationObject.Version)

        ' The IDE asks for the commands once, during its UI setup.
        If connectMode = ext_ConnectMode.ext_cm_UISetup Then
            AddEdCommand(mProgTypes.VisualBasicEd)
            AddEdCommand(mProgTypes.VisualCsEd)
        End If
    End Sub

    ''' <summary>
    ''' An edition whose language file is absent from the Windows folder gets no command.
    ''' </summary>
    Private Sub AddEdCommand(ByVal ProgType As Integer)
        Dim nCommands As Commands2
        Dim nCommand As Command
        Dim toolsPopup As CommandBarPopup

        If Not IsInsPrg(ProgType) Then Exit Sub

        nCommands = CType(applicationObject.Commands, Commands2)
        toolsPopup = CType(CType(applicationObject.CommandBars, CommandBars).Item("MenuBar").Controls.Item("Tools"), CommandBarPopup)
        nCommand = nCommands.AddNamedCommand2(addInInstance, EXECNAME & ProgType, "HotDocument" & IIf(ProgType = mProgTypes.VisualCsEd, " (C#)", " (VB)"), _
          "HotDocument", True, 59, Nothing, vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled)
        nCommand.AddControl(toolsPopup.CommandBar, 1)
    End Sub

    ''' <summary>
    ''' "HotDocument.Connect.HOTDOC53" gives 53; a command that is not this add-in's gives 0.
    ''' </summary>
    Private Function CommandProgType(ByVal CmdName As String) As Integer
        If pStrArg1LCmp(addInInstance.ProgID & "." & EXECNAME, CmdName) Then Return 0
        Return Val(pStrIbrCpy(CmdName, EXECNAME))
    End Function

    Public Sub QueryStatus(ByVal CmdName As String, ByVal NeededText As vsCommandStatusTextWanted, ByRef StatusOption As vsCommandStatus, ByRef CommandText As Object) Implements IDTCommandTarget.QueryStatus
        If NeededText = vsCommandStatusTextWanted.vsCommandStatusTextWantedNone And CommandProgType(CmdName) <> 0 Then
            StatusOption = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
        End If
    End Sub

    Public Sub Exec(ByVal CmdName As String, ByVal ExecuteOption As vsCommandExecOption, ByRef VariantIn As Object, ByRef VariantOut As Object, ByRef Handled As Boolean) Implements IDTCommandTarget.Exec
        Dim ProgType As Integer

        Handled = False
        ProgType = CommandProgType(CmdName)
        If ExecuteOption = vsCommandExecOption.vsCommandExecOptionDoDefault And ProgType <> 0 Then
            SetGlobalData(applicationObject, ProgType)
            SetExecData(applicationObject)
            aPutVbpDataInit(applicationObject)
            Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Resets the preload registry value so that the next start of the IDE sets the commands up again.
    ''' </summary>
    Public Sub OnDisconnection(ByVal RemoveMode As ext_DisconnectMode, ByRef custom As Array) Implements IDTExtensibility2.OnDisconnection
        If miVSVersion >= 8 Then
            SetRegVisualStudio80Add()
        Else
            SetRegPreloadAddinState()
        End If
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As Array) Implements IDTExtensibility2.OnAddInsUpdate
    End Sub

    Public Sub OnStartupComplete(ByRef custom As Array) Implements IDTExtensibility2.OnStartupComplete
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As Array) Implements IDTExtensibility2.OnBeginShutdown
    End Sub

End Class
