Imports System.IO

Public Class MainWindowTests

    <Fact>
    Public Sub WindowOpensWithBothListsFilled()
        RunSta(Sub()
                   Using form As New MLFormsHome()
                       form.Show()
                       Assert.NotNull(form.Icon)
                       ' The download list holds its three fixed entries with the first one
                       ' selected; the site list only has to be non-empty.
                       Assert.Equal({"891X Core", "891X Tools", "891X Full"}, form.ComboBox1.Items.Cast(Of String).ToArray())
                       Assert.Equal(0, form.ComboBox1.SelectedIndex)
                       Assert.True(form.ComboBox2.Items.Count > 0)
                       Assert.Equal("Ready", form.lblStatus.Text)
                   End Using
               End Sub)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub StartRecordsTheStartAndOpensTheWindow()
        ' The value is deleted first, so the check below proves that Main writes a fresh
        ' timestamp.
        RegistryHandler.RegDeleteValue("Valtavo", "LastItemDateTime")
        Dim opened As Form = Nothing
        RunSta(Sub()
                   ' Main runs the window's message loop and would block, so a timer polls for the
                   ' window and closes it, which lets Main return.
                   Dim closer As New System.Windows.Forms.Timer With {.Interval = 200}
                   AddHandler closer.Tick, Sub()
                                               opened = Application.OpenForms.OfType(Of MLFormsHome)().FirstOrDefault()
                                               If opened IsNot Nothing Then closer.Stop() : opened.Close()
                                           End Sub
                   closer.Start()
                   StartModule.Main()
               End Sub)
        Assert.Equal("Zenvetro Agent", opened.Text)
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$", RegistryHandler.RegGetString("Valtavo", "LastItemDateTime"))
        Using mime = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("MIME\Database\Content Type\text/json")
            ' Main also registers the text/json content type with this CLSID.
            Assert.Equal("{25336920-03F9-11cf-8FD0-00AA00686F13}", mime.GetValue("CLSID"))
        End Using
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub GoStartsTheSelectedAddress()
        Dim marker = Path.Combine(FtpServer.Temp(), "opened")
        Dim site = TouchScript(marker)
        RunSta(Sub()
                   Using form As New MLFormsHome()
                       form.Show()
                       ' Mono hands no web address to a browser, so the selected entry is a program here.
                       form.ComboBox2.SelectedIndex = form.ComboBox2.Items.Add(site)
                       form.Button1.PerformClick()
                   End Using
               End Sub)
        Assert.True(WaitFor(Function() File.Exists(marker), 10))
    End Sub

    <Fact>
    Public Sub UpdateWithoutDownloadAsksForOne()
        RunSta(Sub()
                   Using form As New MLFormsHome()
                       form.Show()
                       ' With no download selected, Update must report an error instead of
                       ' starting a sync.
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
        ' The log is deleted first, so the whole file must be exactly one stamped line.
        File.Delete(logFile)
        ApplicationHandler.WriteDownloadLog("891X Core")
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d \| 891X Core\r?\n$", File.ReadAllText(logFile))
    End Sub

End Class
