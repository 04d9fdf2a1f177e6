''' <summary>
''' Event data for ProgressChanged: a clamped percentage, the folder and status line, and snapshots
''' of the agent's file and byte counters.
''' </summary>
Public Class AgentProgressEventArgs
    Inherits EventArgs

    Public Property Percent As Integer
    Public Property CurrentFile As String
    Public Property Status As String
    Public Property DownloadedBytes As Long
    Public Property TotalBytes As Long
    Public Property CurrentFileNumber As Integer
    Public Property TotalFiles As Integer

End Class
