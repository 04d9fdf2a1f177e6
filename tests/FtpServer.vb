Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts stubs/ftp-server on a free port over a temporary folder, and writes the INI the agent reads.
''' </summary>
Public Class FtpServer
    Implements IDisposable

    Public ReadOnly Root As String = Temp()
    Public ReadOnly Port As Integer
    Private ReadOnly _server As Process
    Private ReadOnly _programFolder As String = Environment.CurrentDirectory

    ''' <param name="password">When given, the server's account takes this password instead of the shipped INI's.</param>
    ''' <param name="listenPort">0 takes a free port.</param>
    Public Sub New(Optional password As String = Nothing, Optional listenPort As Integer = 0)
        Dim listener As New TcpListener(IPAddress.Loopback, listenPort)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' The agent backs up into "C:\SyncAgent.Backups" under the current folder (a literal folder
        ' name under Mono), which the program folder must not collect.
        Environment.CurrentDirectory = Temp()
        Dim stub = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ftp-server")
        Dim args = $"""{Root}"" {Port}"
        If password IsNot Nothing Then
            args = $"-c ""import sys; sys.argv = sys.argv[1:]; exec(open(sys.argv[0]).read().replace('<FTP_PASSWORD>', '{password}'))"" ""{stub}"" " & args
            stub = "/usr/bin/python3"
        End If
        _server = Process.Start(New ProcessStartInfo(stub, args) With {.UseShellExecute = False, .RedirectStandardError = True})
        ' pyftpdlib logs each command to stderr; drained, so a full pipe never stalls the server.
        _server.BeginErrorReadLine()
        Dim deadline = DateTime.Now.AddSeconds(20)
        Do
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As SocketException When DateTime.Now < deadline
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    ''' <summary>Test folders, emptied once a run: cancelled transfers leave large partial files.</summary>
    Private Shared ReadOnly TempRoot As String = ClearedTempRoot()

    Private Shared Function ClearedTempRoot() As String
        Dim root = Path.Combine(Path.GetTempPath(), "891x-tests")
        ' rm, since Mono cannot delete the agent's backup folders, whose names hold backslashes.
        Process.Start("rm", "-rf " & root).WaitForExit()
        Return root
    End Function

    Public Shared Function Temp() As String
        Return Directory.CreateDirectory(Path.Combine(TempRoot, Guid.NewGuid().ToString("N"))).FullName
    End Function

    Public Sub AddFile(relativePath As String, Optional text As String = "data")
        Dim target = Path.Combine(Root, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        File.WriteAllText(target, text)
    End Sub

    ''' <summary>A large file that takes no disk space on the server's side.</summary>
    Public Sub AddSparseFile(relativePath As String, size As Long)
        AddFile(relativePath)
        Using big As New FileStream(Path.Combine(Root, relativePath), FileMode.Open)
            big.SetLength(size)
        End Using
    End Sub

    ''' <summary>Writes the INI ([FTP] pointing here, then the given sections) and points iniFile at it.</summary>
    Public Sub UseIni(sections As String, Optional ftp As String = Nothing)
        ApplicationHandler.iniFile = Path.Combine(Temp(), "891X.ini")
        File.WriteAllText(ApplicationHandler.iniFile, If(ftp, $"[FTP]{vbLf}Host=localhost{vbLf}Port={Port}{vbLf}User=ftp_sync_user{vbLf}Password=<FTP_PASSWORD>") & vbLf & sections)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ApplicationHandler.iniFile = "891X.ini"
        Environment.CurrentDirectory = _programFolder
        Try : _server.Kill() : Catch : End Try
    End Sub
End Class
