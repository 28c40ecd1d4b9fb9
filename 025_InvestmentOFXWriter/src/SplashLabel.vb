''' <summary>
''' Draws a splash panel: a vertical gradient background, the title text, a strap line and a row of
''' three animated dots beneath it. A 250 ms timer repaints the dot strip, and each paint that
''' qualifies moves ActiveLocation one step (1→2→3→1) and redraws the dots with rotated shades.
''' Setting StrapLine starts the timer if it is stopped and invalidates only the strap-line strip,
''' which OnPaint recognises by the clip's Y. OnParentChanged centres the label and computes the dot
''' and strip rectangles from its current size, so Locations exists only once a parent has been
''' assigned. Showing the control starts the timer and hiding it stops the timer.
''' </summary>
Public Class SplashLabel
    Inherits Label
    Private ReadOnly DrawFormat As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
    Private ReadOnly LighterMagenta As Color = ColorTranslator.FromHtml("#d500d5")
    ''' <summary>
    ''' Each tick moves the dots one step, so a full cycle over the three positions takes 3 × 250 =
    ''' 750 ms.
    ''' </summary>
    Private WithEvents AnimationTimer As New Timer With {.Interval = 250}
    Private Property PrivateStrapLine As String
    Public WriteOnly Property StrapLine() As String
        Set(ByVal value As String)
            If AnimationTimer.Enabled = False Then
                Try
                    AnimationTimer.Enabled = True
                    AnimationTimer.Start()
                    GC.KeepAlive(AnimationTimer)
                    Refresh()
                Catch ex As Exception

                End Try
            End If

            ' Nothing or an empty value is stored as String.Empty, and OnPaintBackground then
            ' skips drawing the text.
            PrivateStrapLine = If(String.IsNullOrEmpty(value), String.Empty, value)
            ' Only the strap strip is repainted, and OnPaint draws the text when the clip's Y
            ' matches StrapLineRect.Y.
            Invalidate(StrapLineRect)
        End Set
    End Property

    Private StrapLineRect As Rectangle
    Private AnimationRect As Rectangle
    Private Locations As Dictionary(Of Integer, Rectangle)
    Private ActiveLocation As Integer = 0


    Private Sub AnimationTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles AnimationTimer.Tick
        CType(sender, Timer).Enabled = True
        ' Invalidating AnimationRect gives a clip whose Y matches the one OnPaint tests for the
        ' dots. Refresh and Update then force a synchronous repaint.
        Invalidate(AnimationRect)
        Refresh()
        Update()
    End Sub

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        Me.Font = New Font("Tahoma", 45)
        Me.Text = "iCreateOFX Investment"
        ForeColor = Color.White
        Me.Padding = New Padding(15, 20, 15, 45)
        Me.Visible = False
        AutoSize = True
        ' Strap strip: 27 px tall, starting 50 px above the bottom. Dot strip: 12 px tall,
        ' starting 23 px above the bottom. Both are inset 2 px on each side. For Height 200 the
        ' strips are Y 150–177 and Y 177–189. They are recomputed in OnParentChanged after
        ' AutoSize has set the size.
        StrapLineRect = New Rectangle(2, Height - 50, Width - 4, 27)
        AnimationRect = New Rectangle(2, Height - 23, Width - 4, 12)
        AddHandler AnimationTimer.Tick, AddressOf AnimationTimer_Tick
        GC.KeepAlive(AnimationTimer)
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Visible Then
            AnimationTimer.Enabled = True
            AnimationTimer.Start()
        Else
            If AnimationTimer.Enabled Then
                AnimationTimer.Stop()
            End If

        End If
    End Sub

    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        MyBase.OnParentChanged(e)
        If Not IsNothing(Parent) Then
            ' The "/" gives a Double that is converted to Integer with banker's rounding. A parent
            ' 801 wide and a label 500 wide give (801−500)/2 = 150.5, which becomes 150.
            Location = New Point((Parent.Width - Width) / 2, (Parent.Height - Height) / 2)
            ' 5×5 dots on Y = Height−20 with X at (Width−70)/2, (Width−30)/2 and (Width+10)/2,
            ' which places them 20 px apart. For Width 500 they sit at X 215, 235 and 255.
            Me.Locations = New Dictionary(Of Integer, Rectangle) From {{1, New Rectangle(New Point(((Width - 70) / 2), Height - 20), New Size(5, 5))},
                         {2, New Rectangle(New Point(((Width - 30) / 2), Height - 20), New Size(5, 5))},
                         {3, New Rectangle(New Point(((Width + 10) / 2), Height - 20), New Size(5, 5))}}
            StrapLineRect = New Rectangle(2, Height - 50, Width - 4, 27)
            AnimationRect = New Rectangle(2, Height - 23, Width - 4, 12)
        End If
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

        ' While the timer is enabled, every repaint advances the dots, including repaints caused
        ' by strap-line changes.
        If e.ClipRectangle.Y.Equals(AnimationRect.Y) OrElse AnimationTimer.Enabled Then
            ActiveLocation = If(ActiveLocation = 3, 1, ActiveLocation + 1)
            Select Case ActiveLocation
                Case 1
                    ' The active dot gets DarkMagenta, the next gets Magenta and the third the
                    ' lighter shade, so the dark dot travels 1→2→3 and wraps.
                    e.Graphics.DrawEllipse(New Pen(Color.DarkMagenta, 5), Locations.Item(1))
                    e.Graphics.DrawEllipse(New Pen(Color.Magenta, 5), Locations.Item(2))
                    e.Graphics.DrawEllipse(New Pen(LighterMagenta, 5), Locations.Item(3))
                Case 2
                    e.Graphics.DrawEllipse(New Pen(Color.DarkMagenta, 5), Locations.Item(2))
                    e.Graphics.DrawEllipse(New Pen(Color.Magenta, 5), Locations.Item(3))
                    e.Graphics.DrawEllipse(New Pen(LighterMagenta, 5), Locations.Item(1))
                Case 3
                    e.Graphics.DrawEllipse(New Pen(Color.DarkMagenta, 5), Locations.Item(3))
                    e.Graphics.DrawEllipse(New Pen(Color.Magenta, 5), Locations.Item(1))
                    e.Graphics.DrawEllipse(New Pen(LighterMagenta, 5), Locations.Item(2))
            End Select
        End If


        If e.ClipRectangle.Y.Equals(StrapLineRect.Y) Then
            e.Graphics.DrawString(PrivateStrapLine, New Font("Tahoma", 12, FontStyle.Regular), New SolidBrush(Color.Black), StrapLineRect, DrawFormat)
        End If
        ' Paints that start at neither strip's Y, such as a full repaint from Y 0, get a
        ' SaddleBrown border around the clip rectangle.
        If Enumerable.Contains(Of Integer)({StrapLineRect.Y, AnimationRect.Y}, e.ClipRectangle.Y) = False Then
            ControlPaint.DrawBorder(e.Graphics, e.ClipRectangle, Color.SaddleBrown, ButtonBorderStyle.Solid)
        End If
        e.Graphics.Flush()
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
        MyBase.OnPaintBackground(pevent)
        pevent.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

        Dim GradientRect As New Rectangle(New Point(0, 0), Me.Size)
        Dim G As New Drawing2D.LinearGradientBrush(GradientRect, Color.Khaki, Color.SaddleBrown, Drawing2D.LinearGradientMode.Vertical)
        With G
            ' The blend replaces the Khaki/SaddleBrown end colours: the same colour at both ends
            ' and SaddleBrown at the midpoint gives a band that is darkest halfway down.
            .InterpolationColors = New Drawing2D.ColorBlend With {.Positions = New Single() {0.0F, 0.5F, 1.0F},
                                    .Colors = New Color() {Color.FromArgb(-744350), Color.SaddleBrown, Color.FromArgb(-744350)}}
            .GammaCorrection = True
        End With

        pevent.Graphics.FillRectangle(G, GradientRect)
        G.Dispose()


        ' Also drawing the strap line here keeps the text visible after full repaints, where
        ' OnPaint's Y test does not match.
        If Not String.IsNullOrEmpty(PrivateStrapLine) Then
            pevent.Graphics.DrawString(PrivateStrapLine, New Font("Tahoma", 12, FontStyle.Regular), New SolidBrush(Color.Black), StrapLineRect, DrawFormat)
        End If
        pevent.Graphics.Flush()
    End Sub

End Class
