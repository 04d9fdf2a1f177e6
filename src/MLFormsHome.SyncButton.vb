Imports System.Windows

Partial Public Class MLFormsHome
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Click handler that awaits _Agent.SyncOnlyAsync while leaving the UI thread responsive.
    ''' </summary>
    Private Async Sub SyncButton_Click(sender As Object, e As EventArgs)
        Await _Agent.SyncOnlyAsync()

    End Sub


End Class
