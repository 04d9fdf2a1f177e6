Imports System.Media
Imports System.IO
Imports System.Windows.Forms

Module FileHandlerSound

    Private _soundPlayer As SoundPlayer

    Public Sub PlayUpdateCompleteSound()
        Try
            ' gsAssetFolder is joined by plain concatenation, so it must carry its own leading
            ' separator.
            Dim soundFile As String = System.IO.Path.Combine(Application.StartupPath & gsAssetFolder, "complete.wav")
            If File.Exists(soundFile) Then
                My.Computer.Audio.Play(soundFile, AudioPlayMode.Background)
            End If

        Catch
            'Do Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Plays a WAV sound file using System.Media.SoundPlayer.
    ''' Repeated calls stop the previous sound and replay the file.
    ''' </summary>
    ''' <param name="fileName">The WAV file name (relative to the asset folder under Application.StartupPath).</param>
    Public Sub PlayUpdateCompleteSound(Optional fileName As String = "complete.wav")
        Try
            ' Blank names and missing files return quietly, and every error is swallowed.
            If String.IsNullOrWhiteSpace(fileName) Then Exit Sub

            Dim soundFile As String = System.IO.Path.Combine(Application.StartupPath & gsAssetFolder, fileName)
            If Not File.Exists(soundFile) Then Exit Sub

            ' Stop/dispose any previous playback
            If Not _soundPlayer Is Nothing Then
                ' Only one player is held; the previous one is stopped and released before the
                ' next starts.
                _soundPlayer.Stop()
                _soundPlayer.Dispose()
                _soundPlayer = Nothing
            End If

            _soundPlayer = New SoundPlayer(soundFile)
            _soundPlayer.Play()

        Catch ex As Exception
        End Try
    End Sub

End Module
