Module ApplicationHandler
    Public iniFile As String = "891X.ini"
    Public gsAssetFolder As String = "\Asset"

    Public Sub App_Start()
        ' Blocks until the main form closes.
        Application.Run(New MLFormsHome())
    End Sub

End Module
