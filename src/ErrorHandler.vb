Imports System.Diagnostics
Imports System.Windows.Forms

Module ErrorHandler

    ''' <summary>
    ''' Show the application error MessageBox with the error,source,method,line number and stack trace.
    ''' </summary>
    ''' <param name="ex">Exception</param>
    Public Sub ShowError(ByVal ex As Exception)
        'Catch Error
        Try
            'Extract some information from exception
            Dim trace As StackTrace = New StackTrace(ex, True)
            ' These stay 0 and empty when there are no frames, or no debug symbols to supply file
            ' and line.
            Dim line As Integer = 0
            Dim fileName As String = ""
            Dim methodName As String = ""
            If (trace.FrameCount > 0) Then
                ' Frame 0 is the method where the exception was thrown, not where it was caught.
                Dim frame As StackFrame = trace.GetFrame(0)
                line = frame.GetFileLineNumber()
                fileName = frame.GetFileName()
                If (Not frame.GetMethod() Is Nothing) Then
                    methodName = frame.GetMethod().Name
                End If
            End If
            'Prepare string for Error Message
            Dim DisplayMessage As String = ""
            ' If building this text fails, the outer Catch falls back to the message alone.
            DisplayMessage += "Error : " + ex.Message + vbCrLf + vbCrLf
            DisplayMessage += "Source : " + ex.Source + vbCrLf
            DisplayMessage += "Method : " + methodName + vbCrLf
            DisplayMessage += "Line : " + CStr(line) + vbCrLf
            DisplayMessage += "File : " + fileName + vbCrLf + vbCrLf
            'Add the stack trace
            DisplayMessage += "Stack Trace :" + vbCrLf + ex.StackTrace
            'Proper MessageBox
            MessageBox.Show(DisplayMessage, "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch
            'Otherwise show simple MessageBox
            MessageBox.Show(ex.Message, "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Module
