' Paints a dark header band. It fills a vertical gradient background, then draws an embedded PNG
' logo scaled to the band's height with a fading glow behind it. To the right it draws a
' three-line text block, and along the bottom it draws two faint lines. The logo is loaded once
' per type through LoadLogo. If loading fails, the logo is Nothing and the text moves left to the
' padding. Each pixel offset is given in 96-DPI units and passes through ScaleI on every paint.
Imports System.Drawing.Drawing2D
Imports System.Reflection

''' <summary>Dark header band: the Reclaim logo (embedded PNG) plus wordmark.</summary>
Friend NotInheritable Class HeaderPanel
    Inherits Control

    ''' <summary>
    ''' This field is initialized once and shared by every instance. It stays Nothing when no
    ''' matching resource is found or the image cannot be read.
    ''' </summary>
    Private Shared ReadOnly _logo As Image = LoadLogo()

    Private Shared ReadOnly Bg As Color = Color.FromArgb(13, 10, 9)
    Private Shared ReadOnly Panel As Color = Color.FromArgb(28, 20, 16)
    Private Shared ReadOnly Bone As Color = Color.FromArgb(240, 233, 221)
    Private Shared ReadOnly Muted As Color = Color.FromArgb(150, 140, 128)
    Private Shared ReadOnly Ember As Color = Color.FromArgb(230, 132, 47)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer _
                 Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
    End Sub

    Public Shared Function LoadLogo() As Image
        Try
            Dim asm = Assembly.GetExecutingAssembly()
            ' Manifest resource names carry a namespace prefix, so the lookup matches by a
            ' case-insensitive suffix, and the first match wins.
            Dim res = asm.GetManifestResourceNames().
                FirstOrDefault(Function(n) n.EndsWith("reclaim_logo.png", StringComparison.OrdinalIgnoreCase))
            If res Is Nothing Then Return Nothing
            Using s = asm.GetManifestResourceStream(res)
                If s Is Nothing Then Return Nothing
                Using src = Image.FromStream(s)
                    ' An Image read from a stream needs that stream to stay open. Copying it into
                    ' a new Bitmap lets both the stream and the source image be disposed here.
                    Return New Bitmap(src)
                End Using
            End Using
        Catch
            ' Any failure yields Nothing, so the panel simply paints without a logo.
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = PixelOffsetMode.HighQuality

        Dim c = ClientRectangle

        ' Background gradient: deep ember-black, subtle warm lift at the top.
        Using bgBrush As New LinearGradientBrush(c, Panel, Bg, LinearGradientMode.Vertical)
            g.FillRectangle(bgBrush, c)
        End Using

        ' ---- Logo, keeping its intrinsic aspect, vertically centered ----
        Dim pad As Integer = ScaleI(22)
        ' At 96 DPI on a 100-pixel-tall band, maxH is 70 and logoY becomes 15, leaving 15 pixels
        ' above and below the logo.
        Dim maxH As Integer = c.Height - ScaleI(30)
        Dim logoX As Integer = pad
        Dim logoW As Integer = 0
        If _logo IsNot Nothing Then
            ' The width is scaled by the same factor as the height to keep the aspect ratio. For
            ' example, a 200×100 image with maxH 70 gives a scale of 0.7 and a logoW of 140.
            Dim scale As Single = CSng(maxH) / _logo.Height
            logoW = CInt(_logo.Width * scale)
            Dim logoY As Integer = (c.Height - maxH) \ 2
            ' Soft ember bloom behind the mark.
            Using glow As New GraphicsPath()
                ' The glow ellipse extends 10 design pixels left and right and 6 above and below
                ' the logo box.
                glow.AddEllipse(logoX - ScaleI(10), logoY - ScaleI(6), logoW + ScaleI(20), maxH + ScaleI(12))
                Using pg As New PathGradientBrush(glow)
                    ' The path gradient fades from alpha 60 at the center to fully transparent at
                    ' the ellipse edge.
                    pg.CenterColor = Color.FromArgb(60, Ember)
                    pg.SurroundColors = {Color.FromArgb(0, Ember)}
                    g.FillPath(pg, glow)
                End Using
            End Using
            g.DrawImage(_logo, logoX, logoY, logoW, maxH)
        End If

        ' ---- Wordmark ----
        Dim tx As Integer = logoX + logoW + If(logoW > 0, ScaleI(16), 0)
        ' Font sizes are in points, so they are not passed through ScaleI.
        Using title As New Font("Segoe UI Semibold", 26.0F, FontStyle.Bold),
              small As New Font("Consolas", 9.0F),
              [sub] As New Font("Segoe UI", 9.0F)

            Dim ts = g.MeasureString("RECLAIM", title)
            ' The title is centered vertically, then lifted 12 design pixels to leave room for the
            ' two lines below it.
            Dim ty As Integer = (c.Height - CInt(ts.Height)) \ 2 - ScaleI(12)
            Using b1 As New SolidBrush(Bone)
                g.DrawString("RECLAIM", title, b1, tx, ty)
            End Using
            Using b2 As New SolidBrush(Ember)
                ' The small label overlaps the bottom 4 design pixels of the title's measured box.
                ' The tagline sits 12 pixels below that box.
                g.DrawString("INSTALLER", small, b2, tx + ScaleI(3), ty + CInt(ts.Height) - ScaleI(4))
            End Using
            Using b3 As New SolidBrush(Muted)
                g.DrawString("Survive · Build · Rise Again", [sub], b3, tx + ScaleI(3), ty + CInt(ts.Height) + ScaleI(12))
            End Using
        End Using

        ' Bottom ember rule.
        Using p As New Pen(Color.FromArgb(120, Ember), 1.0F)
            ' The brighter line (alpha 120) sits on the second-to-last row, and the fainter one
            ' (alpha 40) sits on the last row.
            g.DrawLine(p, 0, c.Height - 2, c.Width, c.Height - 2)
        End Using
        Using p As New Pen(Color.FromArgb(40, Ember), 1.0F)
            g.DrawLine(p, 0, c.Height - 1, c.Width, c.Height - 1)
        End Using
    End Sub

    Private Function ScaleI(v As Integer) As Integer
        ' Converts 96-DPI design pixels to device pixels. At 144 DPI, 22 becomes 33. Font
        ' sizes are in points and do not pass through this.
        ' Control.DeviceDpi is missing from Mono's Windows Forms, so the DPI is read from a
        ' Graphics of this control.
        Using g = CreateGraphics()
            ' CInt rounds to the nearest integer. At 120 DPI, 22 × 1.25 = 27.5, which becomes 28.
            Return CInt(v * (g.DpiX / 96.0))
        End Using
    End Function
End Class
