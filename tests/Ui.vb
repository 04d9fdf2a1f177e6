Imports System.IO
Imports System.Reflection
Imports System.Threading

' The window tests share the message list and one display, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs window tests on one STA thread with a message loop, kept for the whole run (Mono's
''' WindowsFormsSynchronizationContext posts to the thread that first made one), and answers the
''' message boxes they open.
''' </summary>
Public Module Ui
    Public Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK
    Private ReadOnly UiThread As Control = StartUiThread()

    Private Function StartUiThread() As Control
        Dim ready As New ManualResetEventSlim()
        Dim host As Control = Nothing
        Dim worker As New Thread(
            Sub()
                Try ' Without a display this fails; the tests then fail instead of waiting for ever.
                    SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                    host = New Control()
                    host.CreateControl()
                    Dim closer As New System.Windows.Forms.Timer With {.Interval = 50}
                    AddHandler closer.Tick, AddressOf AnswerMessageBoxes
                    closer.Start()
                Finally
                    ready.Set()
                End Try
                Do ' TrayHelper.ExitApp ends the loop through Application.Exit; later tests need it again.
                    Application.Run()
                Loop
            End Sub) With {.IsBackground = True}
        worker.SetApartmentState(ApartmentState.STA)
        worker.Start()
        ready.Wait()
        Return host
    End Function

    Public Sub RunSta(body As Action)
        Messages.Clear()
        Answer = DialogResult.OK
        UiThread.Invoke(body)
    End Sub

    Private Sub AnswerMessageBoxes(sender As Object, e As EventArgs)
        For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
            If box.GetType().Name <> "MessageBoxForm" Then Continue For
            Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box)))
            box.DialogResult = Answer
        Next
    End Sub

    ''' <summary>An executable shell script that creates the marker file when it runs.</summary>
    Public Function TouchScript(marker As String) As String
        Dim script = Path.Combine(FtpServer.Temp(), "touch.sh")
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch '" & marker & "'" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Return script
    End Function

    ''' <summary>
    ''' Whether a WinSCP process runs. Mono names its own child processes by their full path.
    ''' </summary>
    Public Function WinScpRunning() As Boolean
        Return Process.GetProcesses().Any(Function(p) p.ProcessName.EndsWith("WinSCP"))
    End Function

    ''' <summary>Pumps the message loop until the condition holds; False after the time runs out.</summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 60) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > deadline Then Return False
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return True
    End Function
End Module
