' Stand-in for Windows' installutil.exe, the host of the installer's custom action. Mono's
' installutil.exe hands no command line parameters to the installers, and Mono's InstallContext keeps
' the leading "/" of each key and lowercases its value, so /Args and /Lang would not arrive. This
' host does what the Windows tool does: "/Key=Value" becomes the context parameter Key (the value as
' given), and each RunInstaller class of the assembly is installed, then committed.
'   mono InstallUtil.exe /Args=<install folder>/ /Lang=VB8 InsAddFunc.dll
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Reflection

Module InstallUtil

    Function Main(ByVal Args() As String) As Integer
        Dim Context As New InstallContext()
        Dim AssemblyPath As String = Nothing

        For Each Arg As String In Args
            If Arg.StartsWith("/") And Arg.Contains("=") Then
                Context.Parameters(Arg.Substring(1, Arg.IndexOf("=") - 1)) = Arg.Substring(Arg.IndexOf("=") + 1)
            Else
                AssemblyPath = Arg
            End If
        Next
        If AssemblyPath Is Nothing Then
            Console.Error.WriteLine("usage: InstallUtil.exe [/Key=Value ...] ASSEMBLY")
            Return 2
        End If

        For Each InstallerType As Type In Assembly.LoadFrom(AssemblyPath).GetTypes()
            Dim Run = CType(Attribute.GetCustomAttribute(InstallerType, GetType(RunInstallerAttribute)), RunInstallerAttribute)
            If Run Is Nothing OrElse Not Run.RunInstaller Then Continue For
            Dim Inst = CType(Activator.CreateInstance(InstallerType), Installer)
            Dim State As New Hashtable()
            Inst.Context = Context
            Console.WriteLine("Installing " & InstallerType.FullName)
            Inst.Install(State)
            Inst.Commit(State)
        Next
        Return 0
    End Function

End Module
