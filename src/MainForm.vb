' Collects an install folder, an install source (a remote update host or a local export folder)
' and shortcut and launch options, then runs one install through InstallEngine and reports its
' progress. The constructor calls BuildUi, which stacks a fixed header, a scrollable body of
' inputs and a footer holding the progress bar, status lines and buttons, and then fills in
' default values. OnInstall validates the inputs, sets _busy, creates _cts and locks the inputs
' through SetUiBusy. It then awaits the engine with a Progress callback that ends in
' ApplyProgress, and its Finally block clears that state again. OnCancelClose, OnFormClosing and
' UpdateSourceEnabled all read _busy, and the two cancel paths use _cts only while it exists.
Imports System.Drawing.Drawing2D
Imports System.IO

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Palette shared by every builder method. The field named Panel hides the Windows Forms Panel
    ''' type inside this class, so BuildBody has to write that type's full name.
    ''' </summary>
    Private Shared ReadOnly Bg As Color = Color.FromArgb(13, 10, 9)
    Private Shared ReadOnly Panel As Color = Color.FromArgb(23, 17, 14)
    Private Shared ReadOnly PanelHi As Color = Color.FromArgb(34, 26, 21)
    Private Shared ReadOnly Bone As Color = Color.FromArgb(236, 228, 214)
    Private Shared ReadOnly Muted As Color = Color.FromArgb(161, 151, 138)
    Private Shared ReadOnly Ember As Color = Color.FromArgb(230, 132, 47)
    Private Shared ReadOnly Blood As Color = Color.FromArgb(194, 53, 34)
    Private Shared ReadOnly Good As Color = Color.FromArgb(160, 200, 140)

    ''' <summary>
    ''' Exists only while an install runs and is Nothing otherwise, which is why the cancel paths
    ''' use ?. on it.
    ''' </summary>
    Private _cts As Threading.CancellationTokenSource
    ''' <summary>
    ''' True from the moment validation passes in OnInstall until its Finally block runs. It decides
    ''' whether the footer button cancels or closes, and whether closing the window needs a
    ''' confirmation.
    ''' </summary>
    Private _busy As Boolean

    Public Sub New()
        Text = "RECLAIM Installer"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.Sizable
        MaximizeBox = True
        MinimizeBox = True
        AutoScaleMode = AutoScaleMode.Dpi
        MinimumSize = New Size(500, 420)
        ClientSize = New Size(600, 660)
        BackColor = Bg
        ForeColor = Bone
        Font = New Font("Segoe UI", 9.75F)
        DoubleBuffered = True
        Icon = TryBuildIcon()

        ' The default values below go into controls that BuildUi has already styled and placed.
        ' The CheckedChanged handler is attached inside BuildUi, but setting _useLocal to False
        ' does not change its state, so UpdateSourceEnabled is called directly afterwards.
        BuildUi()

        _pathBox.Text = InstallEngine.DefaultInstallDir()
        _hostBox.Text = "https://us.sydeza.com"
        _useLocal.Checked = False
        _desktopShortcut.Checked = True
        _startMenuShortcut.Checked = True
        _launchWhenDone.Checked = False
        ' With _busy False and local unchecked, this enables the host box and disables the local
        ' folder box and its Browse button.
        UpdateSourceEnabled()
    End Sub

    ''' <summary>
    ''' Runs after the base load so the size it reads is the final, DPI-scaled one. For example, a
    ''' window 700 px tall on a screen with a 680 px working area is cut to 680 px and placed at the
    ''' top of that area. Integer division keeps the centring on whole pixels.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Dim wa = Screen.FromControl(Me).WorkingArea
        Dim w = Math.Min(Width, wa.Width)
        Dim h = Math.Min(Height, wa.Height)
        Size = New Size(w, h)
        Location = New Point(wa.X + (wa.Width - w) \ 2, wa.Y + (wa.Height - h) \ 2)
    End Sub

    Private Sub BuildUi()
        Dim root = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Bg
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        ' The header keeps a fixed 108 px, the body takes all the height left over, and the
        ' footer's height fits its contents.
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 108F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Controls.Add(root)

        root.Controls.Add(BuildHeader(), 0, 0)
        root.Controls.Add(BuildBody(), 0, 1)
        root.Controls.Add(BuildFooter(), 0, 2)
    End Sub

    Private Function BuildHeader() As Control
        Return New HeaderPanel() With {.Dock = DockStyle.Fill}
    End Function

    Private Function BuildBody() As Control
        Dim outer As New System.Windows.Forms.Panel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Bg,
            .Padding = New Padding(0)
        }

        ' Docked to the top and sized to its contents inside a scrolling panel. When the window is
        ' shorter than the form's fields, the outer panel scrolls instead of squashing the rows.
        Dim root = New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .ColumnCount = 1,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .BackColor = Bg,
            .Padding = New Padding(26, 16, 26, 16),
            .GrowStyle = TableLayoutPanelGrowStyle.AddRows
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))

        ' Each control's position in this list becomes its row index in the loop below.
        Dim rows As New List(Of Control) From {
            FieldLabel("Install folder"),
            InputWithButton(_pathBox, _browseBtn, AddressOf OnBrowseInstall),
            Spacer(10),
            Section("Source"),
            FieldLabel("Update host"),
            StyleTextBox(_hostBox),
            Check(_useLocal, "Install from local export folder"),
            InputWithButton(_localBox, _browseLocalBtn, AddressOf OnBrowseLocal),
            Spacer(10),
            Section("Options"),
            ShortcutRow(),
            Check(_launchWhenDone, "Launch RECLAIM when finished")
        }

        ' Toggling the local-source box switches which of the two source inputs can be edited.
        AddHandler _useLocal.CheckedChanged, Sub() UpdateSourceEnabled()

        For i = 0 To rows.Count - 1
            Dim c = rows(i)
            c.Margin = New Padding(0, 0, 0, 6)
            ' Labels keep their natural size, so Spacer labels keep their pixel height. Every
            ' other row is stretched to the width of the column.
            If Not (TypeOf c Is Label) Then c.Dock = DockStyle.Fill
            root.Controls.Add(c, 0, i)
        Next

        outer.Controls.Add(root)
        Return outer
    End Function

    Private Function BuildFooter() As Control
        Dim bottom As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .BackColor = Panel,
            .Padding = New Padding(26, 14, 26, 16)
        }
        bottom.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))

        ' Footer rows from top to bottom are the progress bar, the status line, the detail line
        ' and the button bar.
        _bar.Height = 16
        _bar.Dock = DockStyle.Fill
        _bar.Margin = New Padding(0, 0, 0, 10)

        _status.Text = "Ready."
        _status.ForeColor = Bone
        _status.Font = New Font("Segoe UI Semibold", 9.75F)
        _status.AutoSize = False
        _status.Height = 20
        _status.Dock = DockStyle.Fill
        _status.Margin = New Padding(0, 0, 0, 2)

        _detail.Text = ""
        _detail.ForeColor = Muted
        _detail.AutoSize = False
        _detail.Height = 18
        ' Long file names, install paths and error messages are cut off with an ellipsis rather
        ' than wrapped.
        _detail.AutoEllipsis = True
        _detail.Dock = DockStyle.Fill
        _detail.Margin = New Padding(0, 0, 0, 12)

        bottom.Controls.Add(_bar, 0, 0)
        bottom.Controls.Add(_status, 0, 1)
        bottom.Controls.Add(_detail, 0, 2)
        bottom.Controls.Add(BuildButtonBar(), 0, 3)
        Return bottom
    End Function

    Private Function BuildButtonBar() As Control
        Dim bar = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .AutoSize = True,
            .BackColor = Panel,
            .Margin = New Padding(0)
        }
        ' The two buttons each get a column sized to fit them, and the caption takes the rest of
        ' the width, aligned to the right.
        bar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        bar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        bar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))

        StyleButton(_installBtn, "INSTALL", accent:=True)
        _installBtn.MinimumSize = New Size(150, 38)
        _installBtn.AutoSize = True
        _installBtn.Margin = New Padding(0, 0, 10, 0)
        AddHandler _installBtn.Click, AddressOf OnInstall
        bar.Controls.Add(_installBtn, 0, 0)

        StyleButton(_cancelBtn, "CLOSE", accent:=False)
        _cancelBtn.MinimumSize = New Size(110, 38)
        _cancelBtn.AutoSize = True
        _cancelBtn.Margin = New Padding(0)
        AddHandler _cancelBtn.Click, AddressOf OnCancelClose
        bar.Controls.Add(_cancelBtn, 1, 0)

        ' An alpha of 120 makes the caption a faded version of the muted text colour.
        Dim caption As New Label With {
            .Text = "v1.0 · SydeZa",
            .ForeColor = Color.FromArgb(120, Muted),
            .Font = New Font("Consolas", 8.0F),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleRight,
            .Dock = DockStyle.Fill
        }
        bar.Controls.Add(caption, 2, 0)

        Return bar
    End Function

    Private Shared Function FieldLabel(text As String) As Label
        Return New Label With {
            .Text = text.ToUpperInvariant(),
            .Font = New Font("Consolas", 8.0F),
            .ForeColor = Ember,
            .AutoSize = True,
            .Margin = New Padding(0, 2, 0, 3)
        }
    End Function

    Private Shared Function Section(text As String) As Label
        Return New Label With {
            .Text = text.ToUpperInvariant(),
            .Font = New Font("Segoe UI Semibold", 9.0F),
            .ForeColor = Muted,
            .AutoSize = True,
            .Margin = New Padding(0, 4, 0, 2)
        }
    End Function

    ''' <summary>
    ''' An empty label with a fixed height, used only as vertical space between sections.
    ''' </summary>
    Private Shared Function Spacer(px As Integer) As Label
        Return New Label With {.AutoSize = False, .Height = px, .Margin = New Padding(0)}
    End Function

    ''' <summary>
    ''' Styles the checkbox it is given and returns that same instance, so it can be used inline in
    ''' BuildBody's row list.
    ''' </summary>
    Private Shared Function Check(cb As CheckBox, text As String) As CheckBox
        cb.Text = text
        cb.ForeColor = Bone
        cb.AutoSize = True
        cb.BackColor = Color.Transparent
        cb.FlatStyle = FlatStyle.Flat
        cb.FlatAppearance.BorderColor = Color.FromArgb(80, 60, 40)
        Return cb
    End Function

    ''' <summary>
    ''' WrapContents lets the second checkbox drop onto a new line when the window is narrow. Its 24
    ''' px left margin separates it from the first one.
    ''' </summary>
    Private Function ShortcutRow() As Control
        Dim row As New FlowLayoutPanel With {
            .AutoSize = True,
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .BackColor = Bg,
            .Margin = New Padding(0)
        }
        row.Controls.Add(Check(_desktopShortcut, "Desktop shortcut"))
        Dim sm = Check(_startMenuShortcut, "Start menu shortcuts")
        sm.Margin = New Padding(24, 0, 0, 0)
        row.Controls.Add(sm)
        Return row
    End Function

    Private Shared Function StyleTextBox(t As TextBox) As TextBox
        t.BackColor = Panel
        t.ForeColor = Bone
        t.BorderStyle = BorderStyle.FixedSingle
        t.Margin = New Padding(0)
        Return t
    End Function

    ''' <summary>
    ''' The text box column takes all the spare width, and the Browse button's column is sized to
    ''' fit the button. The click handler is attached here, so each box-and-button pair should go
    ''' through this method only once.
    ''' </summary>
    Private Function InputWithButton(box As TextBox, btn As Button, onClick As EventHandler) As Control
        Dim row = New TableLayoutPanel With {
            .ColumnCount = 2,
            .RowCount = 1,
            .AutoSize = True,
            .Dock = DockStyle.Fill,
            .BackColor = Bg,
            .Margin = New Padding(0)
        }
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        StyleTextBox(box)
        box.Dock = DockStyle.Fill
        box.Margin = New Padding(0, 1, 8, 0)
        row.Controls.Add(box, 0, 0)

        StyleButton(btn, "Browse…", accent:=False)
        btn.AutoSize = True
        btn.MinimumSize = New Size(84, 28)
        btn.Margin = New Padding(0)
        AddHandler btn.Click, onClick
        row.Controls.Add(btn, 1, 0)

        Return row
    End Function

    ''' <summary>
    ''' accent picks the red style used for the main action. Otherwise the button gets the neutral
    ''' panel style.
    ''' </summary>
    Private Shared Sub StyleButton(b As Button, text As String, accent As Boolean)
        b.Text = text
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderSize = 1
        b.Cursor = Cursors.Hand
        b.Font = New Font("Segoe UI Semibold", 9.5F)
        b.UseVisualStyleBackColor = False
        If accent Then
            b.BackColor = Blood
            b.ForeColor = Color.White
            b.FlatAppearance.BorderColor = Color.FromArgb(230, 74, 45)
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(214, 68, 44)
            b.FlatAppearance.MouseDownBackColor = Color.FromArgb(168, 44, 28)
        Else
            b.BackColor = PanelHi
            b.ForeColor = Bone
            b.FlatAppearance.BorderColor = Color.FromArgb(80, 60, 40)
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(46, 35, 28)
            b.FlatAppearance.MouseDownBackColor = Color.FromArgb(28, 21, 17)
        End If
    End Sub

    ''' <summary>
    ''' The logo is scaled to fit a 64×64 bitmap while keeping its proportions, and centred. For a
    ''' 128×64 logo, ratio = min(0.5, 1) = 0.5, so it is drawn 64×32 at (0, 16). Any exception, or
    ''' no logo at all, returns Nothing, and the form keeps its default icon.
    ''' </summary>
    Private Shared Function TryBuildIcon() As System.Drawing.Icon
        ' Render embedded logo into a small ICO for the form caption.
        Try
            Using src = HeaderPanel.LoadLogo()
                If src Is Nothing Then Return Nothing
                Dim size = 64
                Using bmp As New Bitmap(size, size)
                    Using g = Graphics.FromImage(bmp)
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        Dim ratio = Math.Min(CSng(size) / src.Width, CSng(size) / src.Height)
                        Dim w = src.Width * ratio
                        Dim h = src.Height * ratio
                        g.DrawImage(src, (size - w) / 2, (size - h) / 2, w, h)
                    End Using
                    ' The icon wraps a new HICON made from the bitmap, so the bitmap can be
                    ' disposed when its Using block ends.
                    Return System.Drawing.Icon.FromHandle(bmp.GetHicon())
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each source input is enabled only when it matches the chosen source and no install is
    ''' running. This reads _busy rather than taking a parameter, so callers must set _busy first.
    ''' </summary>
    Private Sub UpdateSourceEnabled()
        Dim local = _useLocal.Checked
        _hostBox.Enabled = Not local AndAlso Not _busy
        _localBox.Enabled = local AndAlso Not _busy
        _browseLocalBtn.Enabled = local AndAlso Not _busy
    End Sub

    Private Sub OnBrowseInstall(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "Choose install folder for RECLAIM"
            ' The dialog opens at the folder already typed in if that folder exists, and at the
            ' engine's default folder otherwise.
            dlg.SelectedPath = If(Directory.Exists(_pathBox.Text), _pathBox.Text, InstallEngine.DefaultInstallDir())
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _pathBox.Text = dlg.SelectedPath
            End If
        End Using
    End Sub

    Private Sub OnBrowseLocal(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "Choose local export folder (RECLAIM.exe + .pck)"
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _localBox.Text = dlg.SelectedPath
            End If
        End Using
    End Sub

    ''' <summary>
    ''' With a file count, overall progress treats FileIndex as 1-based: ((FileIndex − 1) × 100 +
    ''' Percent) / FileCount. For file 2 of 4 at 50%, that is 150 / 4 = 37.5, which CInt rounds to
    ''' 38. The result is clamped because ProgressBar.Value throws outside its 0–100 range. Byte
    ''' counts are shown in MB to one decimal place.
    ''' </summary>
    Private Sub ApplyProgress(p As InstallEngine.ProgressInfo)
        _status.Text = p.Status
        If p.FileCount > 0 Then
            _detail.Text = $"File {p.FileIndex}/{p.FileCount}: {p.FileName}"
            If p.BytesTotal > 0 Then
                _detail.Text &= $"  ({p.BytesReceived / 1024 / 1024:0.0}/{p.BytesTotal / 1024 / 1024:0.0} MB)"
            End If
            Dim overall = CInt(((p.FileIndex - 1) * 100 + p.Percent) / Math.Max(p.FileCount, 1))
            _bar.Value = Math.Max(0, Math.Min(100, overall))
        Else
            _bar.Value = Math.Max(0, Math.Min(100, p.Percent))
        End If
    End Sub

    ''' <summary>
    ''' The CLOSE button becomes CANCEL while an install runs. Source inputs are left to
    ''' UpdateSourceEnabled, which also takes the chosen source into account.
    ''' </summary>
    Private Sub SetUiBusy(busy As Boolean)
        _installBtn.Enabled = Not busy
        _browseBtn.Enabled = Not busy
        _pathBox.Enabled = Not busy
        _useLocal.Enabled = Not busy
        _desktopShortcut.Enabled = Not busy
        _startMenuShortcut.Enabled = Not busy
        _launchWhenDone.Enabled = Not busy
        _cancelBtn.Text = If(busy, "CANCEL", "CLOSE")
        UpdateSourceEnabled()
        UseWaitCursor = busy
    End Sub

    ''' <summary>
    ''' Cancelling only signals the token. The UI is reset by OnInstall's Finally block once the
    ''' awaited engine call ends.
    ''' </summary>
    Private Sub OnCancelClose(sender As Object, e As EventArgs)
        If _busy Then
            _cts?.Cancel()
            _status.Text = "Cancelling…"
        Else
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Closing during an install asks first. Answering No keeps the window open. Answering Yes
    ''' signals cancellation and lets the form close without waiting for the engine.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If _busy Then
            Dim ans = MessageBox.Show(Me, "Install in progress. Cancel and exit?",
                                      "RECLAIM Installer", MessageBoxButtons.YesNo,
                                      MessageBoxIcon.Warning)
            If ans <> DialogResult.Yes Then
                e.Cancel = True
                Return
            End If
            _cts?.Cancel()
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Progress(Of T) posts reports to the UI thread it was created on. The InvokeRequired check
    ''' still sends any call that arrives from another thread to the UI thread before touching
    ''' controls.
    ''' </summary>
    Private Sub OnProgress(p As InstallEngine.ProgressInfo)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() ApplyProgress(p)))
            Return
        End If
        ApplyProgress(p)
    End Sub

    ''' <summary>
    ''' An Async Sub event handler, so every exception is caught inside it. The _busy check stops a
    ''' second install from starting while one is already running.
    ''' </summary>
    Private Async Sub OnInstall(sender As Object, e As EventArgs)
        If _busy Then Return

        Dim installDir = _pathBox.Text.Trim()
        If String.IsNullOrWhiteSpace(installDir) Then
            MessageBox.Show(Me, "Choose an install folder.",
                            "RECLAIM Installer", MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            Return
        End If

        ' The check is a case-insensitive prefix match. "C:\Program Files (x86)\Game" also starts
        ' with "C:\Program Files", so either prefix triggers the warning.
        Dim pfx = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        Dim pfx86 = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
        If (installDir.StartsWith(pfx, StringComparison.OrdinalIgnoreCase) OrElse
            installDir.StartsWith(pfx86, StringComparison.OrdinalIgnoreCase)) Then
            Dim ans = MessageBox.Show(Me,
                "Installing under Program Files may block auto-updates (needs admin)." & Environment.NewLine &
                "Use a user folder like Games\RECLAIM instead?" & Environment.NewLine & Environment.NewLine &
                "Continue anyway?",
                "RECLAIM Installer", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If ans <> DialogResult.Yes Then Return
        End If

        ' A local folder is required only when the local source is chosen. The host address is not
        ' validated here.
        If _useLocal.Checked AndAlso String.IsNullOrWhiteSpace(_localBox.Text) Then
            MessageBox.Show(Me, "Choose a local export folder.",
                            "RECLAIM Installer", MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            Return
        End If

        ' _busy must be set before SetUiBusy, because UpdateSourceEnabled reads it to lock the
        ' source inputs.
        _busy = True
        _cts = New Threading.CancellationTokenSource()
        SetUiBusy(True)
        _bar.Value = 0
        _status.Text = "Installing…"
        _status.ForeColor = Bone
        _detail.Text = ""

        ' Created on the UI thread, so its reports are posted back to that thread.
        Dim progress As New Progress(Of InstallEngine.ProgressInfo)(AddressOf OnProgress)

        Try
            Dim versionLabel As String
            If _useLocal.Checked Then
                versionLabel = Await InstallEngine.InstallFromFolderAsync(_localBox.Text.Trim(), installDir, progress, _cts.Token)
            Else
                versionLabel = Await InstallEngine.InstallFromHostAsync(_hostBox.Text.Trim(), installDir, progress, _cts.Token)
            End If
            ' Progress reports are posted, and an engine that finishes before it is awaited leaves
            ' them queued. They are applied here so none overwrites the final status.
            Application.DoEvents()

            ' A failed shortcut does not fail the install. The exception is caught locally so
            ' versionLabel and the success path still run, and the warning stays in the detail line.
            Dim shortcutWarning As String = Nothing
            If _desktopShortcut.Checked Then
                Try
                    InstallEngine.CreateDesktopShortcut(installDir, "RECLAIM")
                Catch ex As Exception
                    shortcutWarning = "Shortcut warning: " & ex.Message
                End Try
            End If

            ' Unlike the desktop shortcut, a failed Start menu shortcut is ignored with no
            ' warning.
            If _startMenuShortcut.Checked Then
                Try
                    InstallEngine.CreateStartMenuShortcut(installDir, "RECLAIM")
                Catch
                End Try
            End If

            _status.Text = $"Installed RECLAIM v{versionLabel}"
            _status.ForeColor = Good
            ' The detail line shows the desktop shortcut warning when there is one, and the
            ' install folder otherwise.
            _detail.Text = If(shortcutWarning, installDir)
            _bar.Value = 100

            ' Launching the game and showing the completion dialog are alternatives. The game is
            ' started only if its executable exists in the install folder.
            If _launchWhenDone.Checked Then
                Dim exe = IO.Path.Combine(installDir, InstallEngine.GameExeName)
                If File.Exists(exe) Then
                    Process.Start(New ProcessStartInfo With {
                        .FileName = exe,
                        .WorkingDirectory = installDir,
                        .UseShellExecute = True
                    })
                End If
            Else
                MessageBox.Show(Me, $"RECLAIM v{versionLabel} installed to:{Environment.NewLine}{installDir}",
                                "Install complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As OperationCanceledException
            ' Clears queued progress reports before writing the cancelled status, the same way the
            ' success path does.
            Application.DoEvents()
            _status.Text = "Cancelled"
            _status.ForeColor = Muted
            _detail.Text = "No files were finalized."
        Catch ex As Exception
            Application.DoEvents()
            _status.Text = "Install failed"
            _status.ForeColor = Color.FromArgb(220, 90, 70)
            _detail.Text = ex.Message
            MessageBox.Show(Me, ex.Message, "RECLAIM Installer", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs on success, cancellation and failure alike. _busy is cleared before SetUiBusy
            ' so that UpdateSourceEnabled re-enables the correct source inputs.
            _busy = False
            _cts?.Dispose()
            _cts = Nothing
            SetUiBusy(False)
        End Try
    End Sub
End Class
