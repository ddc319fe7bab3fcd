Module Program
    <STAThread>
    Sub Main(args As String())
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' Screenshot harness (no install, no elevation):
        '   --shot <out.png> [width] [height]
        ' Renders MainForm at the given client size and writes a PNG.
        If args IsNot Nothing AndAlso args.Length >= 2 AndAlso args(0) = "--shot" Then
            ' This renders the window off-screen, writes the image and exits without starting
            ' the message loop.
            CaptureShot(args)
            Return
        End If

        Application.Run(New MainForm())
    End Sub

    Private Sub CaptureShot(args As String())
        Dim outPath As String = args(1)
        ' Width and height apply only when both are given; otherwise the size is 600x660.
        ' Integer.Parse throws on non-numeric input.
        Dim w As Integer = If(args.Length >= 4, Integer.Parse(args(2)), 600)
        Dim h As Integer = If(args.Length >= 4, Integer.Parse(args(3)), 660)
        Using form As New MainForm()
            form.StartPosition = FormStartPosition.Manual
            ' The window stays far off-screen so it is never visible during capture.
            form.Location = New Drawing.Point(-2000, -2000)
            form.Show()
            form.ClientSize = New Drawing.Size(w, h)
            ' This pumps pending messages so layout and painting run at the new size before
            ' capture.
            Application.DoEvents()
            ' The bitmap spans the whole window including its frame, so it is larger than the
            ' requested client size.
            Using bmp As New Drawing.Bitmap(form.Width, form.Height)
                form.DrawToBitmap(bmp, New Drawing.Rectangle(0, 0, form.Width, form.Height))
                ' Mono's DrawToBitmap paints only the form itself, so each visible control is
                ' drawn on top at its place in the window.
                DrawChildren(form, form, bmp)
                bmp.Save(outPath, Drawing.Imaging.ImageFormat.Png)
            End Using
            form.Close()
        End Using
    End Sub

    Private Sub DrawChildren(form As Form, parent As Control, bmp As Drawing.Bitmap)
        For Each c As Control In parent.Controls
            If Not c.Visible Then Continue For
            Dim p = c.PointToScreen(Drawing.Point.Empty)
            c.DrawToBitmap(bmp, New Drawing.Rectangle(p.X - form.Left, p.Y - form.Top, c.Width, c.Height))
            DrawChildren(form, c, bmp)
        Next
    End Sub
End Module
