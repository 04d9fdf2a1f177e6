Imports Microsoft.Win32

Public Class ExitAndStartupTests
    Implements IDisposable

    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"

    Public Sub New()
        ' Every Windows has the Run key; Mono's registry starts without it.
        Registry.CurrentUser.CreateSubKey(RunKey).Dispose()
    End Sub

    ''' <summary>
    ''' Removes the value whether or not the test set it; False makes a missing value not count as
    ''' an error.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Using key = Registry.CurrentUser.OpenSubKey(RunKey, True)
            key.DeleteValue("891XAgent", False)
        End Using
    End Sub

    Private Shared Function RunValue() As Object
        Using key = Registry.CurrentUser.OpenSubKey(RunKey)
            Return key.GetValue("891XAgent")
        End Using
    End Function

    <Fact>
    Public Sub RunStartupAddsAndRemovesTheRunValue()
        ' The first window must start unchecked, and checking the box writes the quoted executable
        ' path. The second window must read that value back as checked, and unchecking deletes it.
        RunSta(Sub()
                   Using form As New MLFormsHome()
                       form.Show()
                       Assert.False(form.chkRunStartup.Checked)
                       form.chkRunStartup.Checked = True
                       Assert.Equal("""" & Application.ExecutablePath & """", RunValue())
                   End Using
                   Using form As New MLFormsHome()
                       form.Show()
                       Assert.True(form.chkRunStartup.Checked)
                       form.chkRunStartup.Checked = False
                       Assert.Null(RunValue())
                   End Using
               End Sub)
        ' No message box may appear during either change.
        Assert.Empty(Messages)
    End Sub

    ''' <summary>Opens the window on a served 2 GB sparse file and waits for its transfer to start.</summary>
    Private Shared Function StartLongUpdate(server As FtpServer) As MLFormsHome
        ' A 2 GB file keeps the transfer running long enough for exit and close to interrupt it
        ' mid-transfer.
        server.AddSparseFile("891X/big.bin", 2048L * 1024 * 1024)
        server.UseIni($"[Folder1]{vbLf}RemoteFolder=/891X{vbLf}LocalFolder=Downloads")
        Dim form As New MLFormsHome()
        form.Show()
        form.btnUpdate.PerformClick()
        Assert.True(WaitFor(Function() form.lblStatus.Text.StartsWith("Transferring")))
        Return form
    End Function

    Private Shared Sub AssertUpdateCancelled(form As MLFormsHome)
        ' The window must close and the WinSCP process must end within 10 seconds, and the status
        ' must not claim success.
        Assert.True(WaitFor(Function() form.IsDisposed, 10))
        Assert.True(WaitFor(Function() Not WinScpRunning(), 10))
        Assert.NotEqual("Update completed.", form.lblStatus.Text)
    End Sub

    ''' <summary>
    ''' The Update click reports how its update ended when it resumes, after the window has gone
    ''' (after Application.Exit, only once the UI thread's loop runs again).
    ''' </summary>
    Private Shared Sub AssertUpdateErrorShown()
        Assert.True(WaitFor(Function() Messages.Any(Function(m) m.StartsWith("Update error: ")), 10))
    End Sub

    <Fact>
    Public Sub ExitAsksThenCancelsTheUpdateAndCloses()
        Using server As New FtpServer()
            RunSta(Sub()
                       Dim form = StartLongUpdate(server)
                       ' Answer sets the reply to the exit confirmation: No must leave both the
                       ' window and the transfer running, then Yes cancels the update.
                       Answer = DialogResult.No
                       form.btnExit.PerformClick()
                       Assert.False(form.IsDisposed)
                       Assert.True(WinScpRunning())
                       Answer = DialogResult.Yes
                       form.btnExit.PerformClick()
                       AssertUpdateCancelled(form)
                   End Sub)
            ' This is checked after RunSta returns, because the error message appears only once
            ' the window is gone.
            AssertUpdateErrorShown()
            ' The exit question must be the first message shown.
            Assert.Equal("Are you sure you want to exit?" & Environment.NewLine & "Any running update will be cancelled.", Messages(0))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowCancelsTheUpdate()
        Using server As New FtpServer()
            RunSta(Sub()
                       Dim form = StartLongUpdate(server)
                       form.Close()
                       AssertUpdateCancelled(form)
                   End Sub)
            AssertUpdateErrorShown()
        End Using
    End Sub

End Class
