''' <summary>
''' Starts the home form, rejects a blank download selection with an exception, and appends
''' timestamped download names to a log.
''' </summary>
Module ApplicationHandler
    Public iniFile As String = "891X.ini"
    Public gsAssetFolder As String = "\Asset"

    Public Sub App_Start()
        Application.Run(New MLFormsHome())
    End Sub

    Public Sub CheckClickLog(ByVal name As String)
        ' The list is empty when Downloads.xml is missing, so nothing can be updated.
        If String.IsNullOrWhiteSpace(name) Then Throw New ApplicationException("Please select a download.")
    End Sub

    Public Sub WriteDownloadLog(ByVal name As String)
        ' AppendAllText creates Download.log beside the executable if it is missing, and each call
        ' adds one "timestamp | name" line.
        System.IO.File.AppendAllText(System.IO.Path.Combine(Application.StartupPath, "Download.log"),
                                     DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " | " & name & Environment.NewLine)
    End Sub

End Module
