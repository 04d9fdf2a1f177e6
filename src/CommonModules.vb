Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml.Linq

Module CommonModules

    Public Const SW_RESTORE As Integer = 9

    <DllImport("user32.dll")>
    Public Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Loads Name/Value pairs from an XML file into a ComboBox.
    ''' Shows a message if the file does not exist.
    ''' </summary>
    ''' <param name="cmb">The ComboBox to populate.</param>
    ''' <param name="xmlPath">Full path to the XML file.</param>
    Public Sub PopulateComboFromXml(cmb As ComboBox, xmlPath As String)

        ' Cleared first, so a missing file leaves the list empty rather than stale.
        cmb.Items.Clear()

        If Not System.IO.File.Exists(xmlPath) Then
            MessageBox.Show("XML file not found: " & xmlPath)
            Exit Sub
        End If

        Dim doc = XDocument.Load(xmlPath)

        ' Order is numeric, not text: Values "10", "2", "x" list as "x" (unparsed, 0), then 2,
        ' then 10. Ties keep file order.
        Dim agents = doc.Descendants("Agent").Select(Function(a) New With {
                .Name = a.Attribute("Name").Value,
                .Value = a.Attribute("Value").Value,
                .ValueNumeric = SafeParseInt(a.Attribute("Value").Value)
            }).OrderBy(Function(a) a.ValueNumeric)

        For Each item In agents
            cmb.Items.Add(item.Name)
        Next

        ' Setting SelectedIndex to 0 on an empty list would throw.
        If cmb.Items.Count > 0 Then
            cmb.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Safely converts a string to an Integer, returning 0 if the
    ''' string is null, empty, or not a valid number.
    ''' </summary>
    ''' <param name="text">The string to convert.</param>
    ''' <returns>Integer value, or 0 on failure.</returns>
    Public Function SafeParseInt(ByVal text As String) As Integer
        Dim result As Integer = 0
        Int32.TryParse(text, result)
        Return result
    End Function

    Public Sub RegisterJsonMimeTypes()
        Try
            ' All three share one Try, so a failure on one skips those after it.
            CreateMimeType("application/json")
            CreateMimeType("application/x-json")
            CreateMimeType("text/json")
        Catch ex As Exception
            ErrorHandler.ShowError(ex)
        End Try
    End Sub

    Private Sub CreateMimeType(ByVal MimeType As String)
        Dim regPath As String = "MIME\Database\Content Type\" & MimeType

        ' CreateSubKey opens an existing key, so rerunning overwrites the values instead of
        ' failing.
        Using registryKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(regPath)
            registryKey.SetValue("CLSID", "{25336920-03F9-11cf-8FD0-00AA00686F13}", Microsoft.Win32.RegistryValueKind.String)
            registryKey.SetValue("Encoding", New Byte() {&H8, &H0, &H0, &H0}, Microsoft.Win32.RegistryValueKind.Binary)
        End Using
    End Sub

End Module
