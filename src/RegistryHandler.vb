' Reads, writes, tests, deletes, enumerates, exports and imports values under one fixed subtree of
' either the current-user or the local-machine hive. Every operation turns the caller's relative
' path into a full subkey path through GetPath and picks the hive through GetBaseKey, and the
' Machine flag defaults to the current user. Failures are not thrown. Each operation returns a
' fallback (False, the default value or an empty array), and the message goes into the shared
' LastError, which each call first clears directly or through RegGet or RegSet. Typed getters sit
' on RegGet, typed setters on RegSet, and export walks the subtree recursively into a .reg text
' file that RegImport can pass back to reg.exe.
Imports Microsoft.Win32

''' <summary>
''' Registry handler for:
''' HKEY_CURRENT_USER\Software\ZENVETRO
''' ...or
''' HKEY_LOCAL_MACHINE\Software\ZENVETRO
''' </summary>
Public NotInheritable Class RegistryHandler

    ''' <summary>
    ''' The private constructor means the class cannot be instantiated, so it is used only through
    ''' its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every path that GetPath builds starts with this relative path under the chosen hive.
    ''' </summary>
    Private Const ROOT_PATH As String = "Software\ZENVETRO"
    ''' <summary>
    ''' One field is shared by all callers. It holds the message of the latest failure, or "" after
    ''' a call that cleared it, so read it right after the call that returned False, because the
    ''' next call blanks it.
    ''' </summary>
    Public Shared LastError As String = ""

#Region "Core Helpers"

    ''' <summary>
    ''' Machine = True selects HKEY_LOCAL_MACHINE and False selects HKEY_CURRENT_USER, so the same
    ''' relative path addresses two separate trees.
    ''' </summary>
    Private Shared Function GetBaseKey(ByVal Machine As Boolean) As RegistryKey
        If Machine Then
            Return Registry.LocalMachine
        Else
            Return Registry.CurrentUser
        End If
    End Function

    Private Shared Function GetPath(ByVal Path As String) As String
        ' A blank path addresses the ZENVETRO root itself.
        If String.IsNullOrWhiteSpace(Path) Then Return ROOT_PATH
        ' Only outer backslashes and spaces are removed, so " \Setup\Window\ " becomes
        ' "Software\ZENVETRO\Setup\Window". Inner separators stay.
        Path = Path.Trim("\"c, " "c)
        Return ROOT_PATH & "\" & Path
    End Function

    Private Shared Sub ClearError()
        LastError = ""
    End Sub

    ''' <summary>
    ''' Only the message text is kept. The exception type and stack trace are dropped.
    ''' </summary>
    Private Shared Sub SetError(ByVal ex As Exception)
        LastError = ex.Message
    End Sub

#End Region

#Region "Generic Registry Operations"

    ''' <summary>
    ''' CreateSubKey opens the path or creates every missing level, so writing under "A\B" creates
    ''' both keys when absent. SetValue picks the value kind from the object's .NET type, for
    ''' example a DWORD for an Integer and a string value for a String. The method returns False
    ''' with LastError for an empty name, a path it cannot open, or any exception such as access
    ''' denied under the machine hive.
    ''' </summary>
    Public Shared Function RegSet(ByVal Path As String, ByVal Key As String, ByVal Value As Object, Optional ByVal Machine As Boolean = False) As Boolean
        Try
            ClearError()
            ' Because a blank or whitespace name is rejected, this method never writes the key's
            ' unnamed default value.
            If String.IsNullOrWhiteSpace(Key) Then
                LastError = "Registry key name is empty."
                Return False
            End If

            Using BaseKey As RegistryKey = GetBaseKey(Machine)
                Using SubKey As RegistryKey = BaseKey.CreateSubKey(GetPath(Path), True)
                    If SubKey Is Nothing Then
                        LastError = "Unable to open Registry path."
                        Return False
                    End If
                    SubKey.SetValue(Key, Value)
                End Using
            End Using
            Return True
        Catch ex As Exception
            SetError(ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The key is opened read-only. A missing path, a missing value and any exception all yield
    ''' DefaultValue, but only the exception sets LastError. The returned object keeps the stored
    ''' kind: Integer for a DWORD, Long for a QWORD, String, String() or Byte().
    ''' </summary>
    Public Shared Function RegGet(ByVal Path As String, ByVal Key As String, Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Machine As Boolean = False) As Object
        Try
            ClearError()

            Using BaseKey As RegistryKey = GetBaseKey(Machine)
                Using SubKey As RegistryKey = BaseKey.OpenSubKey(GetPath(Path), False)
                    If SubKey Is Nothing Then Return DefaultValue
                    ' Unlike the export, this read expands %NAME% references inside expandable
                    ' strings.
                    Return SubKey.GetValue(Key, DefaultValue)
                End Using
            End Using
        Catch ex As Exception
            SetError(ex)
            Return DefaultValue
        End Try
    End Function

    Public Shared Function RegGetString(ByVal Path As String, ByVal Key As String, Optional ByVal DefaultValue As String = "", Optional ByVal Machine As Boolean = False) As String
        Try
            Dim Value As Object = RegGet(Path, Key, DefaultValue, Machine)
            ' This is reached when the caller passes Nothing as DefaultValue and the value is
            ' absent.
            If Value Is Nothing Then
                Return DefaultValue
            End If
            Return Convert.ToString(Value)
        Catch ex As Exception
            SetError(ex)
            Return DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' Convert.ToInt32 takes a DWORD as it is and parses numeric text such as "42". Text that does
    ''' not parse, or a number outside the Int32 range such as a QWORD of 5000000000, throws here,
    ''' so DefaultValue comes back and LastError is set.
    ''' </summary>
    Public Shared Function RegGetInt(ByVal Path As String, ByVal Key As String, Optional ByVal DefaultValue As Integer = 0, Optional ByVal Machine As Boolean = False) As Integer
        Try
            Dim Value As Object = RegGet(Path, Key, DefaultValue, Machine)
            If Value Is Nothing Then
                Return DefaultValue
            End If
            Return Convert.ToInt32(Value)
        Catch ex As Exception
            SetError(ex)
            Return DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' A QWORD comes back as Long and a DWORD is widened. A DWORD stored as ffffffff is read as the
    ''' signed Integer -1, so the result is -1, not 4294967295.
    ''' </summary>
    Public Shared Function RegGetLong(ByVal Path As String, ByVal Key As String, Optional ByVal DefaultValue As Long = 0, Optional ByVal Machine As Boolean = False) As Long
        Try
            Dim Value As Object = RegGet(Path, Key, DefaultValue, Machine)
            If Value Is Nothing Then
                Return DefaultValue
            End If
            Return Convert.ToInt64(Value)
        Catch ex As Exception
            SetError(ex)
            Return DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' Three stored forms are accepted: a Boolean object, a whole number, and the texts "1", "0",
    ''' "True" and "False". Anything else, such as "yes" or " 1" with a space, returns DefaultValue
    ''' without setting LastError.
    ''' </summary>
    Public Shared Function RegGetBool(ByVal Path As String, ByVal Key As String, Optional ByVal DefaultValue As Boolean = False, Optional ByVal Machine As Boolean = False) As Boolean
        Try
            Dim Value As Object = RegGet(Path, Key, DefaultValue, Machine)
            If Value Is Nothing Then
                Return DefaultValue
            End If
            ' A Boolean arrives when the value is missing, because the Boolean DefaultValue was
            ' handed to RegGet.
            If TypeOf Value Is Boolean Then
                Return CBool(Value)
            End If
            ' RegSetBool writes 1 or 0 as a DWORD, so its values are read back here. Any nonzero
            ' DWORD, such as 2 or -1, counts as True.
            If TypeOf Value Is Integer Then
                Return Convert.ToInt32(Value) <> 0
            End If
            Dim Text As String = Convert.ToString(Value)
            ' Digits are compared exactly and the words without regard to case, so "TRUE" and
            ' "true" match. A QWORD 1 also lands here, because its text is "1".
            If String.Equals(Text, "1") OrElse String.Equals(Text, "True", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            If String.Equals(Text, "0") OrElse String.Equals(Text, "False", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
            Return DefaultValue
        Catch ex As Exception
            SetError(ex)
            Return DefaultValue
        End Try
    End Function

    Public Shared Function RegGetDouble(ByVal Path As String, ByVal Key As String, Optional ByVal DefaultValue As Double = 0, Optional ByVal Machine As Boolean = False) As Double
        Try
            Dim Value As Object = RegGet(Path, Key, DefaultValue, Machine)
            If Value Is Nothing Then Return DefaultValue
            Return Convert.ToDouble(Value)
        Catch ex As Exception
            SetError(ex)
            Return DefaultValue
        End Try
    End Function

#End Region

#Region "Typed Write Helpers"

    ''' <summary>
    ''' The typed setters fix the .NET type that SetValue sees, which fixes the stored kind: a
    ''' string value for String and a DWORD for Integer.
    ''' </summary>
    Public Shared Function RegSetString(ByVal Path As String, ByVal Key As String, ByVal Value As String, Optional ByVal Machine As Boolean = False) As Boolean
        Return RegSet(Path, Key, Value, Machine)
    End Function

    Public Shared Function RegSetInt(ByVal Path As String, ByVal Key As String, ByVal Value As Integer, Optional ByVal Machine As Boolean = False) As Boolean
        Return RegSet(Path, Key, Value, Machine)
    End Function

    ''' <summary>
    ''' A Boolean is stored as DWORD 1 or 0, not as text, and RegGetBool reads it back through its
    ''' Integer branch.
    ''' </summary>
    Public Shared Function RegSetBool(ByVal Path As String, ByVal Key As String, ByVal Value As Boolean, Optional ByVal Machine As Boolean = False) As Boolean
        Return RegSet(Path, Key, If(Value, 1, 0), Machine)
    End Function

#End Region

#Region "Exists / Delete"

    ''' <summary>
    ''' The result is True only when both the path and the named value exist. An empty Key tests the
    ''' key's default value, and a missing path returns False without setting LastError.
    ''' </summary>
    Public Shared Function RegExists(ByVal Path As String, ByVal Key As String, Optional ByVal Machine As Boolean = False) As Boolean
        Try
            ClearError()
            Using BaseKey As RegistryKey = GetBaseKey(Machine)
                Using SubKey As RegistryKey = BaseKey.OpenSubKey(GetPath(Path), False)
                    If SubKey Is Nothing Then Return False
                    ' GetValue returns the given default, Nothing here, only when the value is
                    ' absent.
                    Return SubKey.GetValue(Key, Nothing) IsNot Nothing
                End Using
            End Using
        Catch ex As Exception
            SetError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A blank Path tests the ZENVETRO root itself.
    ''' </summary>
    Public Shared Function RegPathExists(ByVal Path As String, Optional ByVal Machine As Boolean = False) As Boolean
        Try
            ClearError()
            Using BaseKey As RegistryKey = GetBaseKey(Machine)
                Using SubKey As RegistryKey = BaseKey.OpenSubKey(GetPath(Path), False)
                    Return SubKey IsNot Nothing
                End Using
            End Using
        Catch ex As Exception
            SetError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A missing path or a missing value both count as success, because DeleteValue is told not to
    ''' throw on an absent name. True therefore means the value is not there now, and False comes
    ''' only from an exception.
    ''' </summary>
    Public Shared Function RegDeleteValue(ByVal Path As String, ByVal Key As String, Optional ByVal Machine As Boolean = False) As Boolean
        Try
            ClearError()

            Using BaseKey As RegistryKey = GetBaseKey(Machine)
                Using SubKey As RegistryKey = BaseKey.OpenSubKey(GetPath(Path), True)
                    If SubKey Is Nothing Then Return True
                    SubKey.DeleteValue(Key, False)
                End Using
            End Using
            Return True
        Catch ex As Exception
            SetError(ex)
            Return False
        End Try
    End Function

    Public Shared Function RegDeletePath(ByVal Path As String, Optional ByVal Machine As Boolean = False) As Boolean
        Try
            ClearError()
            ' A blank path gets a message here instead of reaching GetPath, which would map it to
            ' the root.
            If String.IsNullOrWhiteSpace(Path) Then
                LastError = "Root path cannot be deleted."
                Return False
            End If
            Using BaseKey As RegistryKey = GetBaseKey(Machine)
                ' DeleteSubKeyTree removes the key with all its subkeys and values. Its False
                ' argument makes an absent key no error, so deleting the same path twice returns
                ' True both times.
                BaseKey.DeleteSubKeyTree(GetPath(Path), False)
            End Using
            Return True
        Catch ex As Exception
            SetError(ex)
            Return False
        End Try
    End Function

#End Region

#Region "Enumeration"

    ''' <summary>
    ''' Only the values directly under the path are listed, and a set default value appears as "". A
    ''' missing path gives the same empty array as an empty key, so use RegPathExists to tell them
    ''' apart.
    ''' </summary>
    Public Shared Function RegGetValues(ByVal Path As String, Optional ByVal Machine As Boolean = False) As String()
        Try
            ClearError()
            Using BaseKey As RegistryKey = GetBaseKey(Machine)
                Using SubKey As RegistryKey = BaseKey.OpenSubKey(GetPath(Path), False)
                    If SubKey Is Nothing Then Return New String() {}
                    Return SubKey.GetValueNames()
                End Using
            End Using
        Catch ex As Exception
            SetError(ex)
            Return New String() {}
        End Try
    End Function

    ''' <summary>
    ''' Only the immediate children are listed, as bare names such as "Window", ready to append to
    ''' Path for the next call.
    ''' </summary>
    Public Shared Function RegGetSubPaths(ByVal Path As String, Optional ByVal Machine As Boolean = False) As String()
        Try
            ClearError()
            Using BaseKey As RegistryKey = GetBaseKey(Machine)
                Using SubKey As RegistryKey = BaseKey.OpenSubKey(GetPath(Path), False)
                    If SubKey Is Nothing Then Return New String() {}
                    Return SubKey.GetSubKeyNames()
                End Using
            End Using
        Catch ex As Exception
            SetError(ex)
            Return New String() {}
        End Try
    End Function

#End Region

#Region "Export / Import"

    ''' <summary>
    ''' The file name is resolved against the current directory, its folder is created if needed,
    ''' and any existing file is overwritten in UTF-16, the encoding a version 5.00 header expects.
    ''' If the path does not exist, the file holds only the header and the method still returns
    ''' True.
    ''' </summary>
    Public Shared Function RegExport(ByVal Path As String, ByVal FileName As String, Optional ByVal Machine As Boolean = False) As Boolean
        Try
            ClearError()
            Dim Registry_File_Path As String = IO.Path.GetFullPath(FileName)
            Dim Folder As String = IO.Path.GetDirectoryName(Registry_File_Path)
            ' GetDirectoryName returns Nothing for a drive root, and this test then skips folder
            ' creation.
            If Not String.IsNullOrWhiteSpace(Folder) AndAlso Not IO.Directory.Exists(Folder) Then
                IO.Directory.CreateDirectory(Folder)
            End If
            Using SW As New IO.StreamWriter(Registry_File_Path, False, System.Text.Encoding.Unicode)
                SW.WriteLine("Windows Registry Editor Version 5.00")
                SW.WriteLine()
                Dim Registry_Base_File As String = If(Machine, "HKEY_LOCAL_MACHINE", "HKEY_CURRENT_USER")
                Dim Registry_Path_File As String = Registry_Base_File & "\" & GetPath(Path)
                ' The unopened hive is passed down because ExportKey opens each level itself from
                ' it by full relative path, for example
                ' "HKEY_CURRENT_USER\Software\ZENVETRO\Setup" for Path "Setup".
                ExportKey(GetBaseKey(Machine), GetPath(Path), Registry_Path_File, SW)
            End Using
            Return True
        Catch ex As Exception
            SetError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each key is written as a bracketed header, then its value lines, then a blank line, before
    ''' its children in depth-first order, so every parent precedes its children in the file. A key
    ''' that cannot be opened writes nothing.
    ''' </summary>
    Private Shared Sub ExportKey(ByVal BaseKey As RegistryKey, ByVal RegistryPath As String, ByVal DisplayPath As String, ByVal SW As IO.StreamWriter)
        Using SubKey As RegistryKey = BaseKey.OpenSubKey(RegistryPath, False)
            If SubKey Is Nothing Then Return
            SW.WriteLine("[" & DisplayPath & "]")
            For Each Value_Name As String In SubKey.GetValueNames()
                ' An expandable string is read as stored, so its %NAME% references are exported.
                Dim Value As Object = SubKey.GetValue(Value_Name, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
                If Value Is Nothing Then Continue For
                Dim Kind As RegistryValueKind = SubKey.GetValueKind(Value_Name)
                ' "@" is the .reg notation for the key's unnamed default value.
                Dim Name As String = If(String.IsNullOrEmpty(Value_Name), "@", """" & Value_Name & """")
                Dim Data As String
                If Kind = RegistryValueKind.DWord Then
                    ' A DWORD is written as its 8 hex digits, so 255 becomes dword:000000ff and -1
                    ' dword:ffffffff.
                    Data = "dword:" & CInt(Value).ToString("x8")
                ElseIf Kind <> RegistryValueKind.String Then
                    ' Other kinds are written as their bytes: hex: for binary, hex(2): for an
                    ' expandable string, hex(7): for a multi-string and hex(b): for a QWORD, the
                    ' strings in UTF-16 with their terminating nulls.
                    Dim Bytes As Byte()
                    Select Case Kind
                        ' On a little-endian machine the value 1 becomes 01,00,00,00,00,00,00,00.
                        Case RegistryValueKind.QWord : Bytes = BitConverter.GetBytes(CLng(Value))
                        ' The entries are joined by nulls, then one null ends the last entry and
                        ' one ends the list. So {"a","b"} becomes a, null, b, null, null, that is
                        ' 61,00,00,00,62,00,00,00,00,00.
                        Case RegistryValueKind.MultiString : Bytes = System.Text.Encoding.Unicode.GetBytes(String.Join(vbNullChar, DirectCast(Value, String())) & vbNullChar & vbNullChar)
                        Case RegistryValueKind.ExpandString : Bytes = System.Text.Encoding.Unicode.GetBytes(CStr(Value) & vbNullChar)
                        ' Binary data and any other kind are expected to arrive as a byte array.
                        Case Else : Bytes = DirectCast(Value, Byte())
                    End Select
                    ' BitConverter.ToString gives "0A-FF", which becomes "0a,ff". The kind's
                    ' number is written in hex inside hex(...).
                    Data = If(Kind = RegistryValueKind.Binary, "hex:", "hex(" & CInt(Kind).ToString("x") & "):") & BitConverter.ToString(Bytes).Replace("-", ",").ToLowerInvariant()
                Else
                    ' Backslashes are doubled before quotes are escaped, because the reverse order
                    ' would double the new escape backslashes too. For example, C:\a"b becomes
                    ' "C:\\a\"b".
                    Data = """" & Convert.ToString(Value).Replace("\", "\\").Replace("""", "\""") & """"
                End If
                SW.WriteLine(Name & "=" & Data)
            Next
            SW.WriteLine()
            For Each SubKeyName As String In SubKey.GetSubKeyNames()
                ' The registry path and the display path are extended by the same name so they
                ' stay in step.
                ExportKey(BaseKey, RegistryPath & "\" & SubKeyName, DisplayPath & "\" & SubKeyName, SW)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The file runs through reg.exe import with no window, and the method waits for it to finish.
    ''' Which hive is written is decided by the file's section headers, not by a Machine flag. The
    ''' name is quoted so that a path with spaces stays one argument, and a nonzero exit code puts
    ''' reg.exe's error text into LastError.
    ''' </summary>
    Public Shared Function RegImport(ByVal FileName As String) As Boolean
        Try
            ClearError()
            If Not IO.File.Exists(FileName) Then
                LastError = "Registry file not found."
                Return False
            End If
            Using RegProcess As New Process()
                RegProcess.StartInfo.FileName = "reg.exe"
                RegProcess.StartInfo.Arguments = "import """ & FileName & """"
                RegProcess.StartInfo.UseShellExecute = False
                RegProcess.StartInfo.CreateNoWindow = True
                RegProcess.StartInfo.RedirectStandardOutput = True
                RegProcess.StartInfo.RedirectStandardError = True
                RegProcess.Start()
                ' The error stream is read to its end before the wait, so the process can finish
                ' writing to it instead of blocking on a full pipe.
                Dim Registry_Error As String = RegProcess.StandardError.ReadToEnd()
                RegProcess.WaitForExit()
                If RegProcess.ExitCode <> 0 Then
                    LastError = Registry_Error
                    Return False
                End If
                Return True
            End Using
        Catch ex As Exception
            SetError(ex)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' This is the public way for callers to blank LastError themselves.
    ''' </summary>
    Public Shared Sub ClearLastError()
        LastError = ""
    End Sub

End Class
