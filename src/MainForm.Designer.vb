Partial Public Class MainForm
    Inherits Form

    Private ReadOnly _status As New Label()
    Private ReadOnly _detail As New Label()
    Private ReadOnly _pathBox As New TextBox()
    Private ReadOnly _browseBtn As New Button()
    Private ReadOnly _hostBox As New TextBox()
    Private ReadOnly _localBox As New TextBox()
    Private ReadOnly _browseLocalBtn As New Button()
    Private ReadOnly _useLocal As New CheckBox()
    Private ReadOnly _desktopShortcut As New CheckBox()
    Private ReadOnly _startMenuShortcut As New CheckBox()
    Private ReadOnly _launchWhenDone As New CheckBox()
    Private ReadOnly _bar As New EmberBar()
    Private ReadOnly _installBtn As New Button()
    Private ReadOnly _cancelBtn As New Button()
End Class
