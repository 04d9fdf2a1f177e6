' Stand-in for reg.exe, the Windows registry tool, for RegistryHandler.RegImport under Mono.
' Only "reg import FILE": it reads a .reg file as RegExport writes it (UTF-16 with a byte order mark,
' the "Windows Registry Editor Version 5.00" header, [HKEY_CURRENT_USER\...] and
' [HKEY_LOCAL_MACHINE\...] sections, "name"="text" with \\ and \" escapes, "name"=dword:xxxxxxxx,
' "name"=hex:.., hex(2):.., hex(7):.. and hex(b):.., @ for the default value) and writes it through
' Microsoft.Win32.Registry.
' Exit code 0 on success; 1 with a message on stderr otherwise.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Module RegStandIn

    Private ReadOnly ValueLine As New Regex("^(?:@|""(?<name>(?:[^""\\]|\\.)*)"")=(?:dword:(?<dword>[0-9a-fA-F]{1,8})|hex(?:\((?<kind>[0-9a-fA-F]+)\))?:(?<hex>(?:[0-9a-fA-F]{2},?)*)|""(?<text>(?:[^""\\]|\\.)*)"")$")

    Function Main(args As String()) As Integer
        If args.Length <> 2 OrElse Not args(0).Equals("import", StringComparison.OrdinalIgnoreCase) Then
            Console.Error.WriteLine("ERROR: Invalid syntax. Only ""REG IMPORT FileName"" is supported.")
            Return 1
        End If
        Dim key As RegistryKey = Nothing
        Try
            Dim lines = File.ReadAllLines(args(1))
            If lines.Length = 0 OrElse lines(0).Trim() <> "Windows Registry Editor Version 5.00" Then
                Throw New InvalidDataException("Not a registry file: " & args(1))
            End If
            For Each line In lines.Skip(1).Select(Function(l) l.Trim())
                If line = "" OrElse line.StartsWith(";") Then Continue For
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    If key IsNot Nothing Then key.Dispose()
                    key = CreateKey(line.Substring(1, line.Length - 2))
                    Continue For
                End If
                Dim m = ValueLine.Match(line)
                If key Is Nothing OrElse Not m.Success Then Throw New InvalidDataException("Unsupported line: " & line)
                Dim name = Unescape(m.Groups("name").Value)
                If m.Groups("dword").Success Then
                    key.SetValue(name, Convert.ToInt32(m.Groups("dword").Value, 16), RegistryValueKind.DWord)
                ElseIf m.Groups("hex").Success Then
                    SetBytes(key, name, If(m.Groups("kind").Success, Convert.ToInt32(m.Groups("kind").Value, 16), 3),
                             m.Groups("hex").Value.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(b) Convert.ToByte(b, 16)).ToArray())
                Else
                    key.SetValue(name, Unescape(m.Groups("text").Value), RegistryValueKind.String)
                End If
            Next
            Console.WriteLine("The operation completed successfully.")
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("ERROR: " & ex.Message)
            Return 1
        Finally
            If key IsNot Nothing Then key.Dispose()
        End Try
    End Function

    Private Function CreateKey(path As String) As RegistryKey
        Dim split = path.IndexOf("\"c)
        Dim hive = If(split < 0, path, path.Substring(0, split))
        Dim root As RegistryKey
        Select Case hive.ToUpperInvariant()
            Case "HKEY_CURRENT_USER" : root = Registry.CurrentUser
            Case "HKEY_LOCAL_MACHINE" : root = Registry.LocalMachine
            Case Else : Throw New InvalidDataException("Unsupported hive: " & hive)
        End Select
        Return If(split < 0, root, root.CreateSubKey(path.Substring(split + 1)))
    End Function

    ' hex: is binary, hex(2): an expandable string, hex(7): a multi-string and hex(b): a QWORD;
    ' strings are UTF-16 with terminating nulls.
    Private Sub SetBytes(key As RegistryKey, name As String, kind As Integer, bytes As Byte())
        Dim text = System.Text.Encoding.Unicode.GetString(bytes).TrimEnd(ChrW(0))
        Select Case kind
            Case 2 : key.SetValue(name, text, RegistryValueKind.ExpandString)
            Case 7 : key.SetValue(name, If(text = "", New String() {}, text.Split(ChrW(0))), RegistryValueKind.MultiString)
            Case &HB : key.SetValue(name, BitConverter.ToInt64(bytes, 0), RegistryValueKind.QWord)
            Case 3 : key.SetValue(name, bytes, RegistryValueKind.Binary)
            Case Else : Throw New InvalidDataException("Unsupported value type: hex(" & kind.ToString("x") & ")")
        End Select
    End Sub

    Private Function Unescape(text As String) As String
        Return Regex.Replace(text, "\\(.)", "$1")
    End Function

End Module
