Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Reflection
Imports Microsoft.Win32

Public Class RegistryHandlerTests
    Implements IDisposable

    ''' <summary>
    ''' Every test works under this area, and Dispose deletes it, so values never carry over between
    ''' tests.
    ''' </summary>
    Private Const Area As String = "PellaLioTests"

    Public Sub Dispose() Implements IDisposable.Dispose
        RegistryHandler.RegDeletePath(Area)
    End Sub

    <Fact>
    Public Sub ValuesRoundTripWithTheirTypes()
        ' Each setter keeps its own type; 5000000000 exceeds Int32, so it checks 64-bit storage.
        Assert.True(RegistryHandler.RegSetString(Area, "s", "text"))
        RegistryHandler.RegSetInt(Area, "i", 42)
        RegistryHandler.RegSet(Area, "l", 5000000000L)
        RegistryHandler.RegSetBool(Area, "b", True)
        RegistryHandler.RegSet(Area, "d", 1.5)
        Assert.Equal("text", RegistryHandler.RegGetString(Area, "s"))
        Assert.Equal(42, RegistryHandler.RegGetInt(Area, "i"))
        Assert.Equal(5000000000L, RegistryHandler.RegGetLong(Area, "l"))
        ' A boolean read back raw comes out as 1, so booleans are stored as integers.
        Assert.Equal(1, RegistryHandler.RegGet(Area, "b"))
        Assert.True(RegistryHandler.RegGetBool(Area, "b"))
        Assert.Equal(1.5, RegistryHandler.RegGetDouble(Area, "d"))
    End Sub

    <Fact>
    Public Sub TextReadsFollowTheirRules()
        ' Each word is stored as a string under its own name, to test how text converts on
        ' reading.
        For Each word In {"1", "True", "TRUE", "0", "false", "yes"}
            RegistryHandler.RegSetString(Area, word, word)
        Next
        ' "1" and "true" in any letter case read as True.
        Assert.True(RegistryHandler.RegGetBool(Area, "1"))
        Assert.True(RegistryHandler.RegGetBool(Area, "True"))
        Assert.True(RegistryHandler.RegGetBool(Area, "TRUE"))
        ' "0" and "false" read as False even when the default is True.
        Assert.False(RegistryHandler.RegGetBool(Area, "0", True))
        Assert.False(RegistryHandler.RegGetBool(Area, "false", True))
        ' Text that is neither, such as "yes", returns the supplied default for both bool and int
        ' reads and leaves LastError set.
        Assert.True(RegistryHandler.RegGetBool(Area, "yes", True))
        Assert.False(RegistryHandler.RegGetBool(Area, "yes", False))
        Assert.Equal(7, RegistryHandler.RegGetInt(Area, "yes", 7))
        Assert.NotEqual("", RegistryHandler.LastError)
    End Sub

    <Fact>
    Public Sub ExistsDeleteAndEnumerate()
        RegistryHandler.RegSetString(Area, "a", "")
        RegistryHandler.RegSetInt(Area & "\sub", "b", 0)
        Assert.True(RegistryHandler.RegExists(Area, "a"))
        Assert.False(RegistryHandler.RegExists(Area, "missing"))
        Assert.True(RegistryHandler.RegPathExists(Area & "\sub"))
        Assert.Equal({"a"}, RegistryHandler.RegGetValues(Area))
        Assert.Equal({"sub"}, RegistryHandler.RegGetSubPaths(Area))
        Assert.True(RegistryHandler.RegDeleteValue(Area, "a"))
        Assert.False(RegistryHandler.RegExists(Area, "a"))
        ' A blank path counts as the root and is refused, with LastError explaining why.
        Assert.False(RegistryHandler.RegDeletePath(" "))
        Assert.Equal("Root path cannot be deleted.", RegistryHandler.LastError)
        Assert.True(RegistryHandler.RegDeletePath(Area & "\sub"))
        Assert.False(RegistryHandler.RegPathExists(Area & "\sub"))
        ' Listing the values of a deleted path gives an empty list instead of throwing.
        Assert.Empty(RegistryHandler.RegGetValues(Area & "\sub"))
    End Sub

    <Fact>
    Public Sub ExportWritesARegFileThatImportReadsBack()
        ' The values cover escaping (a backslash and a quote), a negative dword, and kinds that
        ' have no plain-text form in a .reg file.
        RegistryHandler.RegSetString(Area, "path", "C:\a""b")
        RegistryHandler.RegSetInt(Area, "count", 255)
        RegistryHandler.RegSetString(Area & "\child", "name", "child")
        RegistryHandler.RegSetInt(Area, "negative", -1)
        RegistryHandler.RegSet(Area, "binary", New Byte() {1, 2, 255})
        RegistryHandler.RegSet(Area, "multi", {"a", "b"})
        ' QWORD and expandable-string values are written directly through the registry API, in the
        ' key under HKEY_CURRENT_USER where RegistryHandler keeps the area.
        Using key = Registry.CurrentUser.CreateSubKey("Software\ZENVETRO\" & Area)
            key.SetValue("qword", 5000000000L, RegistryValueKind.QWord)
            key.SetValue("expand", "%A%", RegistryValueKind.ExpandString)
        End Using
        Dim file = Path.Combine(FtpServer.Temp(), "out", "area.reg")
        Assert.True(RegistryHandler.RegExport(Area, file))
        Dim bytes = IO.File.ReadAllBytes(file)
        ' FF FE is the UTF-16 little-endian byte order mark.
        Assert.Equal({&HFF, &HFE}, bytes.Take(2).Select(Function(b) CInt(b)))
        Dim lines = IO.File.ReadAllLines(file)
        Dim section = "[HKEY_CURRENT_USER\Software\ZENVETRO\" & Area & "]"
        Assert.Equal("Windows Registry Editor Version 5.00", lines(0))
        Assert.Contains("""path""=""C:\\a\""b""", lines)
        ' 255 is written as eight hex digits, 000000ff, and -1 as its two's-complement bits,
        ' ffffffff.
        Assert.Contains("""count""=dword:000000ff", lines)
        Assert.Contains("""negative""=dword:ffffffff", lines)
        ' 5000000000 is 0x12A05F200, which is written as eight little-endian bytes:
        ' 00,f2,05,2a,01,00,00,00.
        Assert.Contains("""qword""=hex(b):00,f2,05,2a,01,00,00,00", lines)
        Assert.Contains("""binary""=hex:01,02,ff", lines)
        ' The multi-string is UTF-16: each character takes two bytes, each string ends in 00,00,
        ' and the list ends with one more 00,00.
        Assert.Contains("""multi""=hex(7):61,00,00,00,62,00,00,00,00,00", lines)
        Assert.Contains("""expand""=hex(2):25,00,41,00,25,00,00,00", lines)
        ' The parent section must come after the header and before its child's section.
        Assert.InRange(Array.IndexOf(lines, section), 1, Array.IndexOf(lines, section.TrimEnd("]"c) & "\child]") - 1)

        ' The area is deleted before the import, so every value read back must come from the file.
        RegistryHandler.RegDeletePath(Area)
        Assert.True(RegistryHandler.RegImport(file), RegistryHandler.LastError)
        Assert.Equal("C:\a""b", RegistryHandler.RegGetString(Area, "path"))
        Assert.Equal(255, RegistryHandler.RegGetInt(Area, "count"))
        Assert.Equal(-1, RegistryHandler.RegGetInt(Area, "negative"))
        Assert.Equal(5000000000L, RegistryHandler.RegGetLong(Area, "qword"))
        Assert.Equal(New Byte() {1, 2, 255}, CType(RegistryHandler.RegGet(Area, "binary"), Byte()))
        Assert.Equal({"a", "b"}, CType(RegistryHandler.RegGet(Area, "multi"), String()))
        Using key = Registry.CurrentUser.OpenSubKey("Software\ZENVETRO\" & Area)
            Assert.Equal(RegistryValueKind.ExpandString, key.GetValueKind("expand"))
            ' DoNotExpandEnvironmentNames keeps %A% literal, which shows that the expandable kind
            ' survived and not just the text.
            Assert.Equal("%A%", key.GetValue("expand", Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames))
        End Using
        Assert.Equal("child", RegistryHandler.RegGetString(Area & "\child", "name"))

        Assert.False(RegistryHandler.RegImport(file & ".missing"))
        Assert.Equal("Registry file not found.", RegistryHandler.LastError)
    End Sub

End Class

Public Class LibraryPartTests

    <Fact>
    Public Sub BuildInstallerPacksTheProgramFiles()
        Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
        ' The setup is expected in the parent of the program folder; it is deleted so that the
        ' test sees a fresh build.
        Dim setup = Path.GetFullPath(Path.Combine(baseDir, "..", "POLO_SETUP.exe"))
        ' The copy planted in the program folder must be left out of the package, as checked
        ' below.
        File.WriteAllText(Path.Combine(baseDir, "POLO_SETUP.exe"), "earlier build")
        File.Delete(setup)
        RunSta(Sub() clsBuildInstaller.BuildInstaller())
        Assert.StartsWith("POLO_SETUP.exe created successfully!", Messages.Single())
        Using package = ZipFile.OpenRead(setup)
            Dim names = package.Entries.Select(Function(e) e.FullName).ToList()
            Assert.Contains("PellaLio.exe", names)
            Assert.Contains("891X.ini", names)
            Assert.DoesNotContain("POLO_SETUP.exe", names)
            Using reader As New StreamReader(package.GetEntry("INSTALL.bat").Open())
                ' The split drops blank lines, so bat(2) and bat(4) are the third and fifth
                ' non-empty lines.
                Dim bat = reader.ReadToEnd().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Assert.Equal("@echo off", bat.First())
                Assert.Equal("xcopy ""%~dp0*"" ""C:\ZENVETRO\POLO\"" /E /I /Y /H /R", bat(2))
                Assert.Equal("start """" ""C:\ZENVETRO\POLO\POLO.exe""", bat(4))
                Assert.Equal("exit", bat.Last())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads a non-public instance field by reflection, or the property of that name when no such
    ''' field exists; CallByName calls GetValue on whichever FieldInfo or PropertyInfo was found.
    ''' </summary>
    Private Shared Function Member(Of T)(owner As Object, name As String) As T
        Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim found = If(CObj(owner.GetType().GetField(name, flags)), owner.GetType().GetProperty(name, flags))
        Return CType(CallByName(found, "GetValue", CallType.Method, owner), T)
    End Function

    <Fact>
    Public Sub TrayHelperHidesTheFormUntilExit()
        RunSta(Sub()
                   Dim form As New Form()
                   form.Show()
                   Dim tray As New TrayHelper(form, New String("x"c, 70))
                   ' A 70-character title is cut to 63 characters, the length NotifyIcon accepts.
                   Assert.Equal(63, Member(Of NotifyIcon)(tray, "_icon").Text.Length)
                   tray.AddMenuItem("Custom", Nothing)
                   Dim items = Member(Of ContextMenuStrip)(tray, "_menu").Items.Cast(Of ToolStripItem)
                   ' Custom items are inserted between Open and the separator before Exit.
                   Assert.Equal({"Open", "Custom", "", "Exit"}, items.Select(Function(i) i.Text))
                   Assert.IsType(Of ToolStripSeparator)(items(2))

                   ' While the tray exists, closing or minimizing only hides the form; only
                   ' ExitApp disposes it.
                   form.Close()
                   Assert.False(form.Visible)
                   Assert.False(form.IsDisposed)
                   tray.ShowForm()
                   Assert.True(form.Visible)
                   form.WindowState = FormWindowState.Minimized
                   Assert.True(WaitFor(Function() Not form.Visible, 10))
                   tray.ExitApp()
                   Assert.True(WaitFor(Function() form.IsDisposed, 10))
                   tray.Dispose()
               End Sub)
    End Sub

    <Fact>
    Public Sub TlsHelperSetsTheConnectionPolicy()
        TLSHelper.Initialize()
        Assert.Equal(SecurityProtocolType.Tls12, ServicePointManager.SecurityProtocol)
        Assert.False(ServicePointManager.Expect100Continue)
        Assert.Equal(500, ServicePointManager.DefaultConnectionLimit)
    End Sub

End Class
