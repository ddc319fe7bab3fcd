Public Class WindowTests
    Private Shared Iterator Function All(Of T As Control)(parent As Control) As IEnumerable(Of T)
        For Each c As Control In parent.Controls
            If TypeOf c Is T Then Yield DirectCast(c, T)
            For Each inner In All(Of T)(c)
                Yield inner
            Next
        Next
    End Function

    Private Shared Function Find(Of T As Control)(parent As Control, text As String) As T
        Return All(Of T)(parent).FirstOrDefault(Function(c) c.Text = text)
    End Function

    <Fact>
    Public Sub LocalInstallFromTheWindowLaunchesTheGameInTheInstallFolder()
        UiThread.Run(AddressOf InstallAndLaunch)
    End Sub

    Private Shared Sub InstallAndLaunch()
        Dim src = NewDir(), dest = Path.Combine(NewDir(), "RECLAIM")
        ' RECLAIM.exe here is the stand-in game from stubs/game, which notes where it ran.
        File.Copy(Path.Combine(AppContext.BaseDirectory, "RECLAIM.exe"), Path.Combine(src, "RECLAIM.exe"))
        Dim ran = Path.Combine(dest, "reclaim-ran.txt")
        Dim statuses As New List(Of String)
        Using form As New MainForm(), user As New Timer With {.Interval = 100}
            Dim boxes = All(Of TextBox)(form).ToList()
            boxes(0).Text = dest
            Find(Of CheckBox)(form, "Install from local export folder").Checked = True
            Assert.True(boxes(2).Enabled)
            Assert.False(boxes(1).Enabled)
            boxes(2).Text = src
            Find(Of CheckBox)(form, "Desktop shortcut").Checked = False
            Find(Of CheckBox)(form, "Start menu shortcuts").Checked = False
            Find(Of CheckBox)(form, "Launch RECLAIM when finished").Checked = True
            Dim status = Find(Of Label)(form, "Ready.")
            AddHandler status.TextChanged, Sub() statuses.Add(status.Text)

            ' Inside the window's own message loop, as a user would: click INSTALL, answer Yes to the
            ' Program Files warning (Mono has no such folder, so it comes up for any folder), and
            ' close the window once the game has run or the time is up.
            Dim deadline = DateTime.Now.AddSeconds(60)
            AddHandler form.Shown, Sub() form.BeginInvoke(New Action(AddressOf Find(Of Button)(form, "INSTALL").PerformClick))
            AddHandler user.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        If f IsNot form Then Find(Of Button)(f, "Yes")?.PerformClick()
                    Next
                    If statuses.Contains("Installed RECLAIM vlocal") AndAlso File.Exists(ran) OrElse DateTime.Now > deadline Then form.Close()
                End Sub
            user.Start()
            Application.Run(form)
        End Using

        Assert.Equal("Installed RECLAIM vlocal", statuses.Last())
        Assert.Equal("local:" & src, ReadMarker(dest).GetProperty("source").GetString())
        Assert.Contains("RECLAIM ran in " & dest, File.ReadAllText(ran))
    End Sub
End Class
