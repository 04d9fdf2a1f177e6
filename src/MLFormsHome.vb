' Drives the updater's main window: it fills the download and website pickers from XML, runs a
' sync through an FtpSyncAgent and shows its progress, and manages a per-user Windows startup
' entry. An update click resets the labels, then BeginUpdateAsync starts the agent and Timer1.
' Progress events from the agent go through Agent_ProgressChanged to UpdateProgressUI, which reads
' the start time and speed-sample fields that BeginUpdateAsync reset. Closing or exiting cancels
' the agent and ends any WinSCP processes still running.
Imports System.IO
Imports Microsoft.Win32

Partial Public Class MLFormsHome
    Private Const AppName As String = "891XAgent"
    Private _Agent As FtpSyncAgent
    Private _UpdateStartTime As DateTime
    Private _LastDownloadedBytes As Long = 0
    Private _LastSpeedTime As DateTime
    Private _CurrentSpeed As Double = 0.0

    Private Sub MLFormsHome_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Sorted is turned off before filling so each list keeps the order of its XML file.
        ComboBox1.Sorted = False
        PopulateComboFromXml(Me.ComboBox1, Application.StartupPath & gsAssetFolder & "\Downloads.xml")
        ComboBox2.Sorted = False
        PopulateComboFromXml(Me.ComboBox2, Application.StartupPath & gsAssetFolder & "\Websites.xml")

        ' If the registry entry exists, setting Checked to True raises CheckedChanged, so
        ' EnableRunOnStartup runs and rewrites the entry with the current executable path.
        Me.chkRunStartup.Checked = IsRunOnStartup()

        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 100
        ProgressBar1.Value = 0
        lblProgress.Text = "0%"
        lblDownloaded.Text = "Downloaded : 0 MB / 0 MB"
        lblSpeed.Text = "Speed : 0.00 MB/s"
        lblTime.Text = "Time : 00:00"
        lblRemaining.Text = "Remaining : --:--"
        lblStatus.Text = "Ready"
        lblCurrentFile.Text = ""

        PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
        Dim imagePath As String = Path.Combine(Application.StartupPath, "Asset", "POLODOWNLOADS.png")

        If File.Exists(imagePath) Then
            PictureBox1.Image = Image.FromFile(imagePath)
        Else
            PictureBox1.Image = Nothing
        End If


    End Sub

    ''' <summary>
    ''' Async Sub gives the caller nothing to await, so every failure, including one thrown from
    ''' inside the sync, has to be caught here to reach the user.
    ''' </summary>
    Private Async Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        Try
            Dim strDownloadName = ComboBox1.Text
            ApplicationHandler.CheckClickLog(strDownloadName)
            ApplicationHandler.WriteDownloadLog(strDownloadName)
            CreateProgressByMemberConfig(strDownloadName)
            Await BeginUpdateAsync()
        Catch ex As Exception
            MessageBox.Show("Update error: " & ex.Message, "891X Updater", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub CreateProgressByMemberConfig(name As String)
        ProgressBar1.Value = 0
        lblProgress.Text = "0%"
        lblCurrentFile.Text = ""
        lblStatus.Text = "Preparing " & name & "..."
    End Sub

    ''' <summary>
    ''' Each run creates a fresh agent and resets the speed baseline, so speed and time figures
    ''' start from zero and never mix with an earlier run.
    ''' </summary>
    Private Async Function BeginUpdateAsync() As Task
        _Agent = New FtpSyncAgent()
        AddHandler _Agent.ProgressChanged, AddressOf Agent_ProgressChanged
        _UpdateStartTime = DateTime.Now
        _LastSpeedTime = _UpdateStartTime
        _LastDownloadedBytes = 0
        _CurrentSpeed = 0
        Timer1.Start()
        Try
            Await _Agent.SyncOnlyAsync()
            ' The sound plays only when the sync finishes without throwing; the Finally stops the
            ' clock on both success and failure.
            PlayUpdateCompleteSound()
        Finally
            Timer1.Stop()
        End Try
    End Function

    ''' <summary>
    ''' Events may come from a worker thread, so the UI update is marshalled with BeginInvoke. The
    ''' try block covers the case where the handle is destroyed between the checks and the call,
    ''' such as while the form is closing.
    ''' </summary>
    Private Sub Agent_ProgressChanged(sender As Object, e As AgentProgressEventArgs)
        If IsDisposed Then Exit Sub
        If Not IsHandleCreated Then Exit Sub

        If InvokeRequired Then
            Try
                BeginInvoke(Sub() UpdateProgressUI(e))
            Catch
            End Try
        Else
            UpdateProgressUI(e)
        End If
    End Sub
    Private Sub UpdateProgressUI(e As AgentProgressEventArgs)
        ' ProgressBar.Value throws if it is set outside Minimum..Maximum, so the percent is
        ' clamped to 0..100 first.
        Dim percent As Integer = Math.Max(0, Math.Min(100, e.Percent))
        ProgressBar1.Value = percent
        lblProgress.Text = percent.ToString() & "%"
        lblStatus.Text = e.Status

        If String.IsNullOrWhiteSpace(e.CurrentFile) Then
            lblCurrentFile.Text = ""
        Else
            lblCurrentFile.Text = e.CurrentFile
        End If

        Dim filesRemaining As Integer = Math.Max(0, e.TotalFiles - e.CurrentFileNumber)
        Dim downloadedBytes As Long = e.DownloadedBytes
        Dim totalBytes As Long = e.TotalBytes

        ' When the agent reports no byte total, only file counts are shown.
        If totalBytes > 0 Then
            lblDownloaded.Text = "Downloaded : " & FormatBytes(downloadedBytes) & " / " & FormatBytes(totalBytes) _
                           & "   |   Files : " & e.CurrentFileNumber.ToString() & " / " & e.TotalFiles.ToString() _
                           & " (Left : " & filesRemaining.ToString() & ")"
        Else
            lblDownloaded.Text = "Files : " & e.CurrentFileNumber.ToString() & " / " & e.TotalFiles.ToString() _
                           & " (Left : " & filesRemaining.ToString() & ")"
        End If

        Dim now As DateTime = DateTime.Now

        Dim elapsedSeconds As Double = (now - _UpdateStartTime).TotalSeconds

        Dim timeSinceLastSpeedUpdate As Double = (now - _LastSpeedTime).TotalSeconds
        ' Instantaneous speed is sampled at most every 0.2 s. For example, 2,621,440 new bytes
        ' over 0.5 s gives 5,242,880 B/s, shown as 5.00 MB/s. A delta of zero or less keeps the
        ' previous speed but still moves the baseline.
        If totalBytes > 0 AndAlso timeSinceLastSpeedUpdate >= 0.2 Then
            Dim deltaBytes As Long = downloadedBytes - _LastDownloadedBytes
            If deltaBytes > 0 Then
                _CurrentSpeed = deltaBytes / timeSinceLastSpeedUpdate
            End If
            _LastDownloadedBytes = downloadedBytes
            _LastSpeedTime = now
        End If

        Dim avgSpeed As Double = 0.0
        If totalBytes > 0 AndAlso elapsedSeconds > 0 AndAlso downloadedBytes > 0 Then
            avgSpeed = downloadedBytes / elapsedSeconds
        End If

        Dim speedDisplay As Double = _CurrentSpeed
        ' Until a sample produces a positive speed, the overall average since the start is shown
        ' instead.
        If speedDisplay <= 0 Then speedDisplay = avgSpeed

        Dim fileSpeed As Double = 0.0
        Dim remainingFilesTime As String = "--:--"
        ' In count-only mode the remaining time comes from files per second. For example, 10 files
        ' in 20 s is 0.5 files/s, so 30 files left gives 60 s, shown as 01:00.
        If totalBytes <= 0 AndAlso elapsedSeconds > 0 AndAlso e.CurrentFileNumber > 0 Then
            fileSpeed = e.CurrentFileNumber / elapsedSeconds
            If fileSpeed > 0 AndAlso filesRemaining > 0 Then
                Dim remFilesSeconds As Double = filesRemaining / fileSpeed
                Dim tr As TimeSpan = TimeSpan.FromSeconds(Math.Max(0, remFilesSeconds))
                remainingFilesTime = "Remaining : " & FormatTime(tr)
            End If
        End If

        If totalBytes > 0 Then
            lblSpeed.Text = "Speed : " & FormatBytesPerSecond(speedDisplay)
        ElseIf fileSpeed > 0 Then
            lblSpeed.Text = "Speed : " & String.Format("{0:0.00} files/s", fileSpeed)
        Else
            Dim elapsedSpan As TimeSpan = TimeSpan.FromSeconds(Math.Max(0, elapsedSeconds))
            lblSpeed.Text = "Speed : estimating (elapsed " & FormatTime(elapsedSpan) & ")"
        End If

        If totalBytes > 0 Then
            ' For example, 10 MB total with 5 MB done at 5 MB/s leaves 1 s, shown as 00:01.
            If speedDisplay > 0 AndAlso totalBytes > downloadedBytes Then
                Dim remaining As Long = totalBytes - downloadedBytes
                Dim remainingSeconds As Double = remaining / speedDisplay
                Dim tr As TimeSpan = TimeSpan.FromSeconds(Math.Max(0, remainingSeconds))
                lblRemaining.Text = "Remaining : " & FormatTime(tr)
            ElseIf percent >= 100 Then
                lblRemaining.Text = "Remaining : 00:00"
            Else
                lblRemaining.Text = "Remaining : --:--"
            End If
        Else
            If percent >= 100 Then
                lblRemaining.Text = "Remaining : 00:00"
            ElseIf remainingFilesTime <> "--:--" Then
                lblRemaining.Text = remainingFilesTime
            Else
                lblRemaining.Text = "Remaining : estimating..."
            End If
        End If

        ' Refresh repaints each control immediately rather than waiting for the next paint cycle.
        ProgressBar1.Refresh()
        lblProgress.Refresh()
        lblDownloaded.Refresh()
        lblSpeed.Refresh()
        lblTime.Refresh()
        lblRemaining.Refresh()
        lblStatus.Refresh()
        lblCurrentFile.Refresh()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The start time stays at its default until the first update begins, so ticks before then
        ' leave the label alone.
        If _UpdateStartTime = DateTime.MinValue Then Exit Sub
        Dim elapsed As TimeSpan = DateTime.Now - _UpdateStartTime
        lblTime.Text = "Time : " & FormatTime(elapsed)
    End Sub
    ''' <summary>
    ''' Hours come from TotalHours, so whole days are folded into the hour count. For example, 3725
    ''' s gives 01:02:05, and 125 s gives 02:05 with no hour part.
    ''' </summary>
    Private Function FormatTime(value As TimeSpan) As String
        Dim hours As Integer = CInt(Math.Floor(value.TotalHours))
        If hours > 0 Then
            Return hours.ToString("00") & ":" & value.Minutes.ToString("00") & ":" & value.Seconds.ToString("00")
        Else
            Return value.Minutes.ToString("00") & ":" & value.Seconds.ToString("00")
        End If
    End Function

    ''' <summary>
    ''' Uses binary steps of 1024. For example, 1536 bytes gives 1.50 KB. Negative input is shown as
    ''' 0 B.
    ''' </summary>
    Private Function FormatBytes(bytes As Long) As String
        If bytes < 0 Then bytes = 0
        If bytes < 1024 Then
            Return bytes.ToString() & " B"
        ElseIf bytes < 1048576 Then
            Return String.Format("{0:0.00} KB", bytes / 1024.0)
        ElseIf bytes < 1073741824 Then
            Return String.Format("{0:0.00} MB", bytes / 1024.0 / 1024.0)
        Else
            Return String.Format("{0:0.00} GB", bytes / 1024.0 / 1024.0 / 1024.0)
        End If
    End Function

    ''' <summary>
    ''' Anything below 1 MB/s is shown in KB/s, and zero or negative speed shows as 0.00 MB/s.
    ''' </summary>
    Private Function FormatBytesPerSecond(bytesPerSecond As Double) As String
        If bytesPerSecond <= 0 Then Return "0.00 MB/s"
        If bytesPerSecond < 1024 * 1024 Then
            Return String.Format("{0:0.00} KB/s", bytesPerSecond / 1024.0)
        ElseIf bytesPerSecond < 1073741824 Then
            Return String.Format("{0:0.00} MB/s", bytesPerSecond / 1024.0 / 1024.0)
        Else
            Return String.Format("{0:0.00} GB/s", bytesPerSecond / 1024.0 / 1024.0 / 1024.0)
        End If
    End Function

    ''' <summary>
    ''' Cancelling is wrapped so that an error from the agent cannot stop the form from closing.
    ''' </summary>
    Private Sub MLFormsHome_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Timer1 IsNot Nothing Then Timer1.Stop()

        Try
            If _Agent IsNot Nothing Then
                _Agent.CancelUpdate()
            End If
        Catch
        End Try
        KillWinScpProcesses()
    End Sub

    Private Sub KillWinScpProcesses()
        Try
            ' Each Kill has its own try, so one process that cannot be ended does not stop the
            ' rest.
            For Each p In Process.GetProcessesByName("WinSCP")
                Try : p.Kill() : Catch : End Try
            Next
            For Each p In Process.GetProcessesByName("winscp")
                Try : p.Kill() : Catch : End Try
            Next
        Catch
        End Try
    End Sub

    Private Sub chkRunStartup_CheckedChanged(sender As Object, e As EventArgs) Handles chkRunStartup.CheckedChanged
        If chkRunStartup.Checked Then
            EnableRunOnStartup()
        Else
            DisableRunOnStartup()
        End If
    End Sub

    ''' <summary>
    ''' Only checks whether a value with this name exists under the current user's Run key, not what
    ''' path it holds.
    ''' </summary>
    Private Function IsRunOnStartup() As Boolean
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", False)
            If key Is Nothing Then Return False
            Dim value = key.GetValue(AppName)
            Return value IsNot Nothing
        End Using
    End Function

    Private Sub EnableRunOnStartup()
        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
                If key Is Nothing Then Throw New Exception("Windows Startup registry key not available.")
                Dim exePath As String = Application.ExecutablePath
                ' The path is stored in quotes so that a location containing spaces is read as a
                ' single command.
                key.SetValue(AppName, """" & exePath & """")
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, "891X Startup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Unchecking the box raises CheckedChanged again, which runs DisableRunOnStartup.
            chkRunStartup.Checked = False
        End Try
    End Sub

    Private Sub DisableRunOnStartup()
        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
                If key IsNot Nothing Then
                    ' Passing False means no error is raised if the value is already absent.
                    key.DeleteValue(AppName, False)
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, "891X Startup", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        ' Any answer other than Yes leaves the update running and the application open.
        If MessageBox.Show("Are you sure you want to exit?" & Environment.NewLine & "Any running update will be cancelled.", "891X Updater", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Try
            If _Agent IsNot Nothing Then _Agent.CancelUpdate()
        Catch
        End Try
        KillWinScpProcesses()
        Application.Exit()
    End Sub

    Private Sub btnUpdateTools_Click(sender As Object, e As EventArgs) Handles btnUpdateTools.Click
        If MessageBox.Show("Do you want to update 891X now?", "891X Updater", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        iniFile = "891XONE.ini"

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The selected website text is handed to the shell as-is, so it opens with whatever the
        ' system associates with it.
        Process.Start(ComboBox2.Text)
    End Sub
End Class
