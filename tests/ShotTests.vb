Public Class ShotTests
    <Fact>
    Public Sub ShotWritesTheWindowWithItsControlsAtTheAskedSize()
        Dim outPath = Path.Combine(Path.GetTempPath(), $"shot-{Guid.NewGuid():N}.png")
        UiThread.Run(Sub() Program.Main({"--shot", outPath, "640", "500"}))
        Using bmp As New Bitmap(outPath)
            ' The PNG spans the frame too, so it is a little larger than the client size.
            Assert.InRange(bmp.Width, 640, 700)
            Assert.InRange(bmp.Height, 500, 580)
            ' The INSTALL button is filled with the accent red; the bare form background has none.
            Dim accent = 0
            For y = 0 To bmp.Height - 1
                For x = 0 To bmp.Width - 1
                    If bmp.GetPixel(x, y).ToArgb() = Color.FromArgb(194, 53, 34).ToArgb() Then accent += 1
                Next
            Next
            Assert.True(accent > 2000, $"only {accent} accent pixels")
        End Using
        File.Delete(outPath)
    End Sub
End Class
