' Builds a self-extracting setup executable with Windows IExpress. BuildInstaller copies the
' application folder into a fresh temporary build folder and writes an INSTALL.bat there. That
' batch file copies the extracted files to a fixed install folder, adds a desktop shortcut and
' launches the program. BuildInstaller then writes an IExpress SED file listing the build folder's
' files, runs iexpress.exe on it, deletes the temporary files, and reports success only if the
' setup file exists. CopyFolder does the recursive copy and leaves out any earlier setup file.
Imports System.Text
Imports System.IO

Public Class clsBuildInstaller
    Public Shared Sub BuildInstaller()
        Dim sedPath As String
        Dim batPath As String
        Dim proc As Process
        Dim psi As ProcessStartInfo
        Dim sourceFolder As String
        Dim parentFolder As String
        Dim projectfolder As String
        Dim sedContent As StringBuilder
        Dim batContent As StringBuilder
        sourceFolder = AppDomain.CurrentDomain.BaseDirectory
        ' BaseDirectory normally ends with a separator, so GetParent returns the application
        ' folder itself and Parent returns the folder above it; the setup file is written there.
        parentFolder = Directory.GetParent(sourceFolder).Parent.FullName
        projectfolder = Path.Combine(Path.GetTempPath(), "POLO_BUILD")
        Dim output As String = Path.Combine(parentFolder, "POLO_SETUP.exe")

        ' A leftover build folder is removed first so files from an earlier build are not packed
        ' again.
        If Directory.Exists(projectfolder) Then
            Directory.Delete(projectfolder, True)
        End If

        Directory.CreateDirectory(projectfolder)
        ' Copy all files except the installer itself

        CopyFolder(sourceFolder, projectfolder)


        '==========Create INSTALL BATCH FILE ============
        batPath = Path.Combine(projectfolder, "INSTALL.bat")

        batContent = New StringBuilder()
        batContent.AppendLine("@echo off")
        batContent.AppendLine("if not exist ""C:\ZENVETRO\POLO"" mkdir ""C:\ZENVETRO\POLO""")
        ' %~dp0 is the batch file's own folder, where IExpress extracted the files. /E copies
        ' subfolders, /Y and /R overwrite without prompting even read-only files, and /H includes
        ' hidden files.
        batContent.AppendLine("xcopy ""%~dp0*"" ""C:\ZENVETRO\POLO\"" /E /I /Y /H /R")
        batContent.AppendLine("powershell -NoProfile -ExecutionPolicy Bypass -Command ""$s=(New-Object -ComObject WScript.Shell).CreateShortcut([Environment]::GetFolderPath('Desktop')+'\POLO.lnk');$s.TargetPath='C:\ZENVETRO\POLO\POLO.exe';$s.WorkingDirectory='C:\ZENVETRO\POLO';$s.Save()""")
        ' start treats its first quoted argument as the window title, hence the empty pair before
        ' the path.
        batContent.AppendLine("start """" ""C:\ZENVETRO\POLO\POLO.exe""")
        batContent.AppendLine("exit")

        ' ASCII writes no byte-order mark, which cmd would otherwise read as part of the first
        ' command.
        File.WriteAllText(batPath, batContent.ToString(), System.Text.Encoding.ASCII)
        '=======================================================

        '==========Create SED INF FILE ============
        sedPath = Path.Combine(Path.GetTempPath(), "POLO.SED")
        sedContent = New StringBuilder()

        sedContent.AppendLine("[Version]")
        sedContent.AppendLine("Class=IEXPRESS")
        sedContent.AppendLine("SEDVersion=3")
        sedContent.AppendLine()
        sedContent.AppendLine("[Options]")
        sedContent.AppendLine("PackagePurpose=InstallApp")
        sedContent.AppendLine("ShowInstallProgramWindow=0")
        sedContent.AppendLine("HideExtractAnimation=1")
        sedContent.AppendLine("UseLongFileName=1")
        sedContent.AppendLine("InsideCompressed=1")
        sedContent.AppendLine("CAB_FixedSize=0")
        sedContent.AppendLine("TargetName=" & output)
        sedContent.AppendLine("FriendlyName=POLO")
        sedContent.AppendLine("AppLaunched=INSTALL.bat")
        sedContent.AppendLine("PostInstallCmd=<None>")
        sedContent.AppendLine("TargetName=" & output)
        sedContent.AppendLine()
        sedContent.AppendLine("[SourceFiles]")
        sedContent.AppendLine("SourceFiles0=" & projectfolder & Path.DirectorySeparatorChar)
        sedContent.AppendLine()
        sedContent.AppendLine("[SourceFiles0]")
        ' IExpress packs only the files listed here, each named by its FILEn entry under [Strings].
        ' It packs no folders, so only the build folder's top-level files are listed.
        Dim packedFiles() As String = Directory.GetFiles(projectfolder)
        For index As Integer = 0 To packedFiles.Length - 1
            ' With three files this emits %FILE0%= to %FILE2%= here and FILE0="name" to FILE2
            ' under [Strings], pairing each entry by index.
            sedContent.AppendLine("%FILE" & index & "%=")
        Next
        sedContent.AppendLine()
        sedContent.AppendLine("[Strings]")
        For index As Integer = 0 To packedFiles.Length - 1
            sedContent.AppendLine("FILE" & index & "=""" & Path.GetFileName(packedFiles(index)) & """")
        Next


        File.WriteAllText(sedPath, sedContent.ToString(), System.Text.Encoding.Default)
        '===========================================
        psi = New ProcessStartInfo()
        psi.FileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "iexpress.exe")
        ' /N builds the package from the SED file and /Q suppresses IExpress prompts.
        psi.Arguments = "/N /Q """ & sedPath & """"
        psi.UseShellExecute = False
        psi.CreateNoWindow = True

        proc = Process.Start(psi)
        ' Waiting ensures the existence check below sees the finished package.
        proc.WaitForExit()
        proc.Dispose()

        'CLEAN UP BUILD FOLDER
        Try
            ' Cleanup failures are swallowed so the result message is still shown.
            Directory.Delete(projectfolder, True)
            File.Delete(sedPath)
        Catch
            ' Ignore cleanup errors
        End Try
        If File.Exists(output) Then
            MessageBox.Show(
            "POLO_SETUP.exe created successfully!" & Environment.NewLine &
            Environment.NewLine & output,
            "ZENVETRO",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information
        )
        Else
            MessageBox.Show(
            "Installer creation failed.",
            "ZENVETRO",
            MessageBoxButtons.OK,
            MessageBoxIcon.Error
        )
        End If

    End Sub
    Private Shared Sub CopyFolder(source As String, destination As String)
        If Not Directory.Exists(destination) Then
            Directory.CreateDirectory(destination)
        End If

        ' Copy files
        For Each filePath In Directory.GetFiles(source)
            Dim dest As String
            dest = Path.Combine(destination, Path.GetFileName(filePath))
            ' The name is compared case-insensitively at every folder level, so a previous setup
            ' file is never packed into the new one.
            If Not Path.GetFileName(filePath).Equals("POLO_SETUP.exe", StringComparison.OrdinalIgnoreCase) Then
                File.Copy(filePath, dest, True)
            End If

        Next

        ' Copy subfolders
        For Each subfolder In Directory.GetDirectories(source)
            Dim dest As String
            dest = Path.Combine(destination, Path.GetFileName(subfolder))
            CopyFolder(subfolder, dest)
        Next
    End Sub

End Class
