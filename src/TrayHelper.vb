' Keeps a WinForms form running in the notification area. The constructor builds an Open/Exit tray
' menu and icon and hooks the form's Resize and FormClosing events. Minimizing hides the form, and
' a user close becomes a hide plus a balloon. The _exiting flag is shared: ExitApp sets it so that
' the closing handler lets the real shutdown through. Dispose unhooks the form events and removes
' the icon.
Imports System
Imports System.Windows.Forms

Public Class TrayHelper
    Implements IDisposable

    Private ReadOnly _form As Form
    Private WithEvents _icon As NotifyIcon
    Private ReadOnly _menu As ContextMenuStrip
    Private _exiting As Boolean = False

    Public Sub New(ByVal frm As Form, ByVal tooltip As String)
        _form = frm

        ' Context menu
        _menu = New ContextMenuStrip()
        _menu.Items.Add("Open", Nothing, AddressOf OnOpen)
        _menu.Items.Add(New ToolStripSeparator())
        _menu.Items.Add("Exit", Nothing, AddressOf OnExit)

        ' Tray icon
        _icon = New NotifyIcon()
        _icon.Icon = If(frm.Icon, SystemIcons.Application)
        ' Cuts the tooltip to 63 characters for the NotifyIcon text limit, so a 70-character
        ' tooltip keeps only its first 63.
        _icon.Text = If(tooltip.Length > 63, tooltip.Substring(0, 63), tooltip)
        _icon.ContextMenuStrip = _menu
        _icon.Visible = True

        ' Form events
        AddHandler _form.Resize, AddressOf OnFormResize
        AddHandler _form.FormClosing, AddressOf OnFormClosing
    End Sub

    ''' <summary>
    ''' Add a custom menu item above Exit.
    ''' </summary>
    Public Sub AddMenuItem(ByVal text As String, ByVal handler As EventHandler)
        ' Insert before the separator (which is before Exit)
        _menu.Items.Insert(_menu.Items.Count - 2, New ToolStripMenuItem(text, Nothing, handler))
    End Sub

    ''' <summary>
    ''' Add a separator above Exit.
    ''' </summary>
    Public Sub AddSeparator()
        ' Count - 2 is the index of the separator above Exit. With the initial three items, a new
        ' separator lands at index 1, below Open. Earlier additions keep their order.
        _menu.Items.Insert(_menu.Items.Count - 2, New ToolStripSeparator())
    End Sub

    ''' <summary>
    ''' Show a balloon tooltip.
    ''' </summary>
    Public Sub ShowBalloon(ByVal title As String, ByVal text As String)
        _icon.ShowBalloonTip(2000, title, text, ToolTipIcon.Info)
    End Sub

    Public Sub ShowForm()
        _form.Show()
        ' The form was hidden while minimized, so it is shown first, then restored to Normal and
        ' given focus.
        _form.WindowState = FormWindowState.Normal
        _form.Activate()
    End Sub

    Public Sub ExitApp()
        ' Set before Application.Exit so that OnFormClosing, which runs during shutdown, does not
        ' cancel the close.
        _exiting = True
        _icon.Visible = False
        Application.Exit()
    End Sub

    ' Tray menu handlers
    Private Sub OnOpen(ByVal sender As Object, ByVal e As EventArgs)
        ShowForm()
    End Sub

    Private Sub OnExit(ByVal sender As Object, ByVal e As EventArgs)
        ExitApp()
    End Sub

    ' Double-click tray = show form
    Private Sub _icon_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles _icon.DoubleClick
        ShowForm()
    End Sub

    ' Minimizing hides the form
    Private Sub OnFormResize(ByVal sender As Object, ByVal e As EventArgs)
        If _form.WindowState = FormWindowState.Minimized Then
            _form.Hide()
        End If
    End Sub

    ' Closing hides the form unless exiting
    Private Sub OnFormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        ' Only user closes are turned into a hide. Other close reasons pass through.
        If Not _exiting AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            _form.Hide()
            ShowBalloon(_form.Text, "Running in App tray.")
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Detaches the handlers so the form no longer calls into this helper after it is disposed.
        RemoveHandler _form.Resize, AddressOf OnFormResize
        RemoveHandler _form.FormClosing, AddressOf OnFormClosing
        _icon.Visible = False
        _icon.Dispose()
        _menu.Dispose()
    End Sub
End Class
