Imports System.IO

Public Class MainWindowTests

    <Fact>
    Public Sub WindowOpensWithBothListsFilled()
        RunSta(Sub()
                   Using form As New MLFormsHome()
                       form.Show()
                       Assert.NotNull(form.Icon)
                       Assert.Equal({"891X Core", "891X Tools", "891X Full"}, form.ComboBox1.Items.Cast(Of String).ToArray())
                       Assert.Equal(0, form.ComboBox1.SelectedIndex)
                       Assert.True(form.ComboBox2.Items.Count > 0)
                       Assert.Equal("Ready", form.lblStatus.Text)
                   End Using
               End Sub)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub UpdateWithoutDownloadAsksForOne()
        RunSta(Sub()
                   Using form As New MLFormsHome()
                       form.Show()
                       form.ComboBox1.SelectedIndex = -1
                       form.btnUpdate.PerformClick()
                       Assert.True(WaitFor(Function() Messages.Count > 0))
                   End Using
               End Sub)
        Assert.Equal("Update error: Please select a download.", Messages.Single())
    End Sub

    <Fact>
    Public Sub WriteDownloadLogAppendsStampedLine()
        Dim logFile = Path.Combine(Application.StartupPath, "Download.log")
        File.Delete(logFile)
        ApplicationHandler.WriteDownloadLog("891X Core")
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d \| 891X Core\r?\n$", File.ReadAllText(logFile))
    End Sub

End Class
