' Entry point that installs global exception handlers, lets only one instance run through a named
' mutex, records the launch time in two registry values, registers JSON MIME types and runs the
' home form. A second launch looks up the other process by name, passes its main window to
' ShowWindow and SetForegroundWindow, and ends before any form is created.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Threading
Imports System.Diagnostics

Module StartModule

    <STAThread()>
    Sub Main()
        Dim bCreatedNew As Boolean

        ' Global error handler
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf App_ThreadException
        ' The first handler covers exceptions on the UI thread and this one covers exceptions
        ' raised elsewhere; both only show the full exception text.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf App_CurrentDomainUnhandledException
        ' bCreatedNew is False when another process already owns this mutex name.
        Dim AppMutex As New System.Threading.Mutex(True, "MyUniqueAppMutexName", bCreatedNew)

        If Not bCreatedNew Then
            Dim currentProcess As Process = Process.GetCurrentProcess()
            Dim processes() As Process = Process.GetProcessesByName(currentProcess.ProcessName)

            ' Only the first other process with the same name is used; the loop stops there even
            ' when that process has no window, and the program then ends.
            For Each proc As Process In processes
                If proc.Id <> currentProcess.Id Then
                    If proc.MainWindowHandle <> IntPtr.Zero Then
                        ShowWindow(proc.MainWindowHandle, SW_RESTORE)
                        SetForegroundWindow(proc.MainWindowHandle)
                    End If
                    Exit For
                End If
            Next

            End
        End If

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' Save current local date time
        RegistryHandler.RegSet("Valtavo", "LastItemDateTime", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), False)
        RegistryHandler.RegSet("Valtavo", "LastItemDateTimeo", DateTime.Now.ToString("o"), False)

        RegisterJsonMimeTypes()
        ' Application.Run inside App_Start blocks until the home form closes, so the line after it
        ' runs only at shutdown.
        ApplicationHandler.App_Start()
        ' Keeps the mutex, and with it the single-instance check, alive until the window closes.
        GC.KeepAlive(AppMutex)

    End Sub

    Private Sub App_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        MessageBox.Show(e.Exception.ToString)
    End Sub

    Private Sub App_CurrentDomainUnhandledException(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        MessageBox.Show(e.ExceptionObject.ToString)
    End Sub


End Module
