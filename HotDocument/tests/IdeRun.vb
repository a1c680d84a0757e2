Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' One session of the IDE stand-in, in this process, on one long-lived STA thread that plays the
''' IDE's UI thread. A timer on that thread reads and dismisses each message box and hands the
''' other forms the add-in shows (the project dialog) to the test.
''' </summary>
Public Class IdeRun
    ''' <summary>
    ''' Everything written to Console while Exec ran.
    ''' </summary>
    Public Output As String
    ''' <summary>
    ''' The text of each message box, in the order the timer closed them.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    Public ExitCode As Integer

    ''' <summary>
    ''' A queue of jobs for the single UI thread, shared by every IdeRun. The thread runs them one
    ''' at a time, so two sessions never overlap.
    ''' </summary>
    Private Shared ReadOnly Work As New BlockingCollection(Of Action)
    Private Shared UiThread As Thread

    Private Shared Sub OnUiThread(ByVal Job As Action)
        ' The thread is created on first use and lives for the rest of the process. IsBackground
        ' lets the test host exit while it still waits for work.
        If UiThread Is Nothing Then
            UiThread = New Thread(Sub()
                                      For Each a In Work.GetConsumingEnumerable()
                                          a()
                                      Next
                                  End Sub) With {.IsBackground = True}
            ' The apartment state must be set before Start, and the forms and timer need STA.
            UiThread.SetApartmentState(ApartmentState.STA)
            UiThread.Start()
        End If
        Dim Done As New ManualResetEventSlim()
        Dim Failure As Exception = Nothing
        Work.Add(Sub()
                     Try
                         Job()
                     Catch ex As Exception
                         Failure = ex
                     End Try
                     Done.Set()
                 End Sub)
        ' Waits up to three minutes. On timeout the job may still be running on the UI thread.
        If Not Done.Wait(TimeSpan.FromMinutes(3)) Then Throw New TimeoutException("the IDE stand-in did not finish")
        ' A failure inside the job is rethrown on the test's thread, with the original exception
        ' as the inner one.
        If Failure IsNot Nothing Then Throw New Exception("on the IDE's thread: " & Failure.Message, Failure)
    End Sub

    Public Shared Function Exec(ByVal Env As TestEnv, ByVal Sln As String, ByVal Command As String, Optional ByVal Version As String = "8.0",
                                Optional ByVal Unsaved As String = Nothing, Optional ByVal OnForm As Action(Of Form) = Nothing) As IdeRun
        Dim Run As New IdeRun()
        OnUiThread(Sub()
                       Dim Log As New StringWriter()
                       Dim Before = Console.Out
                       ' A Windows Forms timer ticks on this thread only while it pumps messages,
                       ' that is, inside the IDE's own loops and dialogs.
                       Dim Watch As New Windows.Forms.Timer() With {.Interval = 200}
                       AddHandler Watch.Tick, Sub()
                                                  ' ToArray takes a snapshot, because closing a form
                                                  ' while iterating OpenForms would change the
                                                  ' collection.
                                                  For Each f In Application.OpenForms.Cast(Of Form)().ToArray()
                                                      If f.GetType().Name = "MessageBoxForm" Then
                                                          ' The text is read by reflection from a non-public
                                                          ' field of the framework's message box form.
                                                          Run.Messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                                          f.Close()
                                                      ElseIf f.Visible And OnForm IsNot Nothing Then
                                                          OnForm(f)
                                                      End If
                                                  Next
                                              End Sub
                       ' Console is redirected only for the run and restored in Finally, even when
                       ' Run throws.
                       Console.SetOut(Log)
                       Watch.Start()
                       Try
                           Run.ExitCode = VisualStudio.Devenv.Run(Env.AddInFile, Path.Combine(TestEnv.Examples, Sln), Command, Version, Unsaved)
                       Finally
                           Watch.Dispose()
                           Console.SetOut(Before)
                       End Try
                       Run.Output = Log.ToString()
                   End Sub)
        Return Run
    End Function
End Class
