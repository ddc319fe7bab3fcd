' An owner-drawn horizontal progress bar. The Maximum and Value setters clamp their inputs so that
' 0 ≤ Value ≤ Maximum and Maximum ≥ 1, then invalidate the control. OnPaint draws in order: the
' dark track, a gradient fill whose width is Value/Maximum of the track, a translucent two-pixel
' strip at the end of the fill, and finally a one-pixel border. Both properties are hidden from
' designer serialization, so their values are set at runtime.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>Embers-style progress bar: recessed dark track, ember gradient fill,
''' small bright leading edge. Ownerdrawn; no COMCTL theming.</summary>
Friend NotInheritable Class EmberBar
    Inherits Control

    Private _value As Integer = 0
    Private _max As Integer = 100
    Private Shared ReadOnly Track As Color = Color.FromArgb(18, 14, 12)
    Private Shared ReadOnly TrackEdge As Color = Color.FromArgb(70, 54, 42)
    Private Shared ReadOnly FillA As Color = Color.FromArgb(230, 132, 47)
    Private Shared ReadOnly FillB As Color = Color.FromArgb(194, 53, 34)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer _
                 Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Height = 16
    End Sub

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Maximum As Integer
        Get
            Return _max
        End Get
        Set(value As Integer)
            ' Keeping the maximum at 1 or more prevents a division by zero in OnPaint. Lowering
            ' the maximum also pulls the current value down to it.
            _max = Math.Max(1, value)
            _value = Math.Min(_value, _max)
            Invalidate()
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(value As Integer)
            ' With Maximum 100, setting 150 stores 100 and setting -5 stores 0.
            _value = Math.Max(0, Math.Min(_max, value))
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        Dim r = ClientRectangle
        ' The border pen covers Width+1 pixels, so shrinking the rectangle by one keeps it inside
        ' the client area.
        r.Height -= 1
        r.Width -= 1

        ' Track.
        Using b As New SolidBrush(Track)
            g.FillRectangle(b, r)
        End Using

        ' On a 200-pixel-wide bar with value 30 of 100, r.Width is 199 and frac is 0.3, so w =
        ' CInt(59.7) = 60.
        Dim frac = CSng(_value) / _max
        If frac > 0 Then
            Dim w As Integer = CInt(r.Width * frac)
            ' Small fractions can round w to 0, and a zero-width rectangle would make
            ' LinearGradientBrush throw.
            If w > 0 Then
                Dim fill As New Rectangle(r.X, r.Y, w, r.Height)
                Using gb As New LinearGradientBrush(fill, FillB, FillA, LinearGradientMode.Horizontal)
                    g.FillRectangle(gb, fill)
                End Using
                ' Bright leading ember.
                Using hot As New SolidBrush(Color.FromArgb(200, 245, 200, 120))
                    g.FillRectangle(hot, r.X + w - 2, r.Y, 2, r.Height)
                End Using
            End If
        End If

        ' The border is drawn last so it sits over the fill's edges.
        Using p As New Pen(TrackEdge, 1.0F)
            g.DrawRectangle(p, r)
        End Using
    End Sub
End Class
