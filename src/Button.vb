' Gives the control a custom button look: a rounded rectangle filled with a vertical gradient, a
' one-pixel outline and centred text. Paint draws the resting face straight onto the paint
' surface. The mouse, key, focus, enable and resize handlers each render a face for their state
' into an off-screen bitmap of the control's size, then copy it onto the window through the shared
' field gr. Those handlers rely on Load having set gr first. DrawString reads _Text, _Font and
' _ForeColour, which ButtonText, FontChanged and ForeColorChanged keep current, so every face
' shows the same text and style.
Imports System.Drawing
Imports System.Drawing.Drawing2D

<System.ComponentModel.DefaultEvent("Click")> _
<System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.Button))> _
Partial Public Class Button
    ''' <summary>
    ''' Window surface created once in Load and used by every handler except Paint to show its
    ''' bitmap. Only EnabledChanged checks it for Nothing, and Resize swallows any exception.
    ''' </summary>
    Private gr As Graphics
    ''' <summary>
    ''' Text drawn on every face; ButtonText replaces it and repaints.
    ''' </summary>
    Dim _Text As String = "Button"
    ''' <summary>
    ''' Replaced with the control's own Font whenever FontChanged fires.
    ''' </summary>
    Dim _Font As Font = New Font("Arial", 10)
    ''' <summary>
    ''' Text colour for DrawString; EnabledChanged swaps it to gray for the disabled face and then
    ''' puts it back.
    ''' </summary>
    Dim _ForeColour As Color = Color.Black

    Public Property ButtonText() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
            Dim g As Graphics = Graphics.FromHwnd(Me.Handle)
            g.SmoothingMode = SmoothingMode.HighSpeed
            g.Dispose()
            ' Refresh raises Paint, which redraws the resting face with the new text.
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Centres the text both ways in the full client area (0, 0, Width, Height), using the current
    ''' _Font and _ForeColour. The parameter gr hides the field of the same name, so it draws only
    ''' on the surface passed in.
    ''' </summary>
    Public Sub DrawString(ByVal text As String, ByVal gr As Graphics)
        Dim rect As New RectangleF(0, 0, Me.Width, Me.Height)
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center

        Dim brush As New SolidBrush(_ForeColour)
        gr.DrawString(text, _Font, brush, rect, sf)
        brush.Dispose()
        sf.Dispose()
    End Sub

    ''' <summary>
    ''' Traces the outline as four quarter arcs of diameter d in the corners of r, joined by
    ''' straight lines that start d/2 in from each corner. With r = (0, 0, 99, 29) and d = 10, the
    ''' top line runs from x = 5 to x = 94 at y = 0, and the right line runs at x = 99 from y = 5 to
    ''' y = 24. g is left in HighQuality mode afterwards.
    ''' </summary>
    Public Sub DrawRoundedRectangle(ByVal g As Graphics, ByVal r As Rectangle, ByVal d As Integer, ByVal p As Pen)
        g.SmoothingMode = SmoothingMode.HighQuality

        g.DrawArc(p, r.X, r.Y, d, d, 180, 90)
        ' The / operator divides in floating point and CInt rounds half to even, so d = 10 gives 5
        ' and d = 5 gives 2.
        g.DrawLine(p, CInt(r.X + d / 2), r.Y, CInt(r.X + r.Width - d / 2), r.Y)
        g.DrawArc(p, r.X + r.Width - d, r.Y, d, d, 270, 90)

        g.DrawLine(p, r.X, CInt(r.Y + d / 2), r.X, CInt(r.Y + r.Height - d / 2))
        g.DrawLine(p, r.X + r.Width, CInt(r.Y + d / 2), r.X + r.Width, CInt(r.Y + r.Height - d / 2))

        g.DrawLine(p, CInt(r.X + d / 2), r.Y + r.Height, CInt(r.X + r.Width - d / 2), r.Y + r.Height)
        g.DrawArc(p, r.X, r.Y + r.Height - d, d, d, 90, 90)
        g.DrawArc(p, r.X + r.Width - d, r.Y + r.Height - d, d, d, 0, 90)
    End Sub

    ''' <summary>
    ''' Paints the interior as four quarter pies plus three rectangles. With r = (0, 0, 99, 29) and
    ''' d = 10, the top strip is x 5, width 89, height 5. The middle band is y 5, height 19, full
    ''' width 99. The bottom strip starts at y 24 with height 5, so rows 0 to 28 are covered with no
    ''' gap.
    ''' </summary>
    Public Sub FillRoundedRectangle(ByVal g As Graphics, ByVal r As Rectangle, ByVal d As Integer, ByVal b As Brush)
        ' The caller's smoothing mode is saved here and restored at the end, so the fill does not
        ' change how later drawing on g looks.
        Dim SM As SmoothingMode = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.HighSpeed

        g.FillPie(b, r.X, r.Y, d, d, 180, 90)
        g.FillPie(b, r.X + r.Width - d, r.Y, d, d, 270, 90)
        g.FillPie(b, r.X, r.Y + r.Height - d, d, d, 90, 90)
        g.FillPie(b, r.X + r.Width - d, r.Y + r.Height - d, d, d, 0, 90)
        ' Three bands cover what the four quarter-pies leave: a top strip between the corners, a
        ' full-width middle of height Height-d from d \ 2, and a bottom strip of the d - d \ 2 rows
        ' below it, so the bands meet for an odd d too.
        g.FillRectangle(b, CInt(r.X + d / 2), r.Y, r.Width - d, CInt(d / 2))
        g.FillRectangle(b, r.X, r.Y + d \ 2, r.Width, r.Height - d)
        g.FillRectangle(b, CInt(r.X + d / 2), r.Y + r.Height - d + d \ 2, r.Width - d, d - d \ 2)

        g.SmoothingMode = SM
    End Sub

    ''' <summary>
    ''' Chooses between the disabled face and the enabled resting face. If Load has not yet set gr,
    ''' nothing is drawn.
    ''' </summary>
    Private Sub Button_EnabledChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.EnabledChanged
        If gr Is Nothing Then Exit Sub
        If Not Me.Enabled Then
            Dim b As Bitmap = New Bitmap(Me.Width, Me.Height)
            Dim g As Graphics = Graphics.FromImage(b)
            ' The rectangle is one pixel smaller than the control, so the outline's right and
            ' bottom lines, drawn at X+Width and Y+Height, land on the last pixel column and row
            ' of the bitmap.
            Dim r As Rectangle = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
            Dim gBrush As LinearGradientBrush = New LinearGradientBrush(r, ColorTranslator.FromHtml("#fefffe"), ColorTranslator.FromHtml("#dcdcdd"), LinearGradientMode.Vertical)
            FillRoundedRectangle(g, r, 10, gBrush)
            Dim p As Pen = New Pen(ColorTranslator.FromHtml("#a5a5a5"))
            DrawRoundedRectangle(g, r, 10, p)
            p.Dispose()
            gBrush.Dispose()
            ' The text colour is switched to gray only for this one DrawString call. Restoring it
            ' afterwards keeps the user's colour for every other face.
            Dim oldColour As Color = _ForeColour
            _ForeColour = Color.Gray
            DrawString(_Text, g)
            _ForeColour = oldColour
            g.Dispose()
            ' The bitmap is finished and its Graphics disposed before it is copied onto the window
            ' in one step.
            gr.DrawImage(b, 0, 0)
            b.Dispose()
        Else
            Dim b As Bitmap = New Bitmap(Me.Width, Me.Height)
            Dim g As Graphics = Graphics.FromImage(b)
            Dim r As Rectangle = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
            Dim gBrush As LinearGradientBrush = New LinearGradientBrush(r, ColorTranslator.FromHtml("#dedede"), ColorTranslator.FromHtml("#a4a4a4"), LinearGradientMode.Vertical)
            FillRoundedRectangle(g, r, 10, gBrush)
            Dim p As Pen = New Pen(ColorTranslator.FromHtml("#727272"))
            DrawRoundedRectangle(g, r, 10, p)
            DrawString(_Text, g)
            p.Dispose()
            gBrush.Dispose()
            g.Dispose()
            gr.DrawImage(b, 0, 0)
            b.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Gaining focus shows the same hover face used by MouseEnter, MouseUp and Resize.
    ''' </summary>
    Private Sub Button_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Enter
        Dim b As Bitmap = New Bitmap(Me.Width, Me.Height)
        Dim g As Graphics = Graphics.FromImage(b)
        Dim r As Rectangle = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
        Dim gBrush As LinearGradientBrush = New LinearGradientBrush(r, ColorTranslator.FromHtml("#ffffff"), ColorTranslator.FromHtml("#bdbbbc"), LinearGradientMode.Vertical)
        FillRoundedRectangle(g, r, 10, gBrush)
        Dim p As Pen = New Pen(ColorTranslator.FromHtml("#727272"))
        DrawRoundedRectangle(g, r, 10, p)
        DrawString(_Text, g)
        p.Dispose()
        gBrush.Dispose()
        g.Dispose()
        gr.DrawImage(b, 0, 0)
        b.Dispose()
    End Sub

    ''' <summary>
    ''' Copies the control's Font so DrawString follows it, then repaints.
    ''' </summary>
    Private Sub Button_FontChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.FontChanged
        _Font = Me.Font
        Refresh()
    End Sub

    ''' <summary>
    ''' Copies the control's ForeColor into _ForeColour, then repaints.
    ''' </summary>
    Private Sub Button_ForeColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.ForeColorChanged
        _ForeColour = Me.ForeColor
        Refresh()
    End Sub

    ''' <summary>
    ''' Only Enter shows the pressed face, with the same colours MouseDown uses; other keys are
    ''' ignored.
    ''' </summary>
    Private Sub Button_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Enter Then
            Dim b As Bitmap = New Bitmap(Me.Width, Me.Height)
            Dim g As Graphics = Graphics.FromImage(b)
            Dim r As Rectangle = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
            Dim gBrush As LinearGradientBrush = New LinearGradientBrush(r, ColorTranslator.FromHtml("#858486"), ColorTranslator.FromHtml("#b5b6b6"), LinearGradientMode.Vertical)
            FillRoundedRectangle(g, r, 10, gBrush)
            Dim p As Pen = New Pen(ColorTranslator.FromHtml("#727272"))
            DrawRoundedRectangle(g, r, 10, p)
            DrawString(_Text, g)
            p.Dispose()
            gBrush.Dispose()
            g.Dispose()
            gr.DrawImage(b, 0, 0)
            b.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Releasing Enter restores the resting face and then raises Click through OnClick, so Enter
    ''' acts like a click. The KeyEventArgs is passed on as plain EventArgs.
    ''' </summary>
    Private Sub Button_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Enter Then
            Dim b As Bitmap = New Bitmap(Me.Width, Me.Height)
            Dim g As Graphics = Graphics.FromImage(b)
            Dim r As Rectangle = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
            Dim gBrush As LinearGradientBrush = New LinearGradientBrush(r, ColorTranslator.FromHtml("#dedede"), ColorTranslator.FromHtml("#a4a4a4"), LinearGradientMode.Vertical)
            FillRoundedRectangle(g, r, 10, gBrush)
            Dim p As Pen = New Pen(ColorTranslator.FromHtml("#727272"))
            DrawRoundedRectangle(g, r, 10, p)
            DrawString(_Text, g)
            p.Dispose()
            gBrush.Dispose()
            g.Dispose()
            gr.DrawImage(b, 0, 0)
            b.Dispose()
            Me.OnClick(e)
        End If
    End Sub

    ''' <summary>
    ''' Losing focus draws the same resting face as Paint.
    ''' </summary>
    Private Sub Button_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Leave
        Dim b As Bitmap = New Bitmap(Me.Width, Me.Height)
        Dim g As Graphics = Graphics.FromImage(b)
        Dim r As Rectangle = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
        Dim gBrush As LinearGradientBrush = New LinearGradientBrush(r, ColorTranslator.FromHtml("#dedede"), ColorTranslator.FromHtml("#a4a4a4"), LinearGradientMode.Vertical)
        FillRoundedRectangle(g, r, 10, gBrush)
        Dim p As Pen = New Pen(ColorTranslator.FromHtml("#727272"))
        DrawRoundedRectangle(g, r, 10, p)
        DrawString(_Text, g)
        p.Dispose()
        gBrush.Dispose()
        g.Dispose()
        gr.DrawImage(b, 0, 0)
        b.Dispose()
    End Sub

    ''' <summary>
    ''' Creates the window surface that every bitmap-drawing handler copies onto. Those handlers
    ''' depend on this running first.
    ''' </summary>
    Private Sub Button_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        gr = Graphics.FromHwnd(Me.Handle)
    End Sub

    ''' <summary>
    ''' Any mouse button shows the pressed face, because e.Button is not checked.
    ''' </summary>
    Private Sub Button_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Dim b As Bitmap = New Bitmap(Me.Width, Me.Height)
        Dim g As Graphics = Graphics.FromImage(b)
        Dim r As Rectangle = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
        Dim gBrush As LinearGradientBrush = New LinearGradientBrush(r, ColorTranslator.FromHtml("#858486"), ColorTranslator.FromHtml("#b5b6b6"), LinearGradientMode.Vertical)
        FillRoundedRectangle(g, r, 10, gBrush)
        Dim p As Pen = New Pen(ColorTranslator.FromHtml("#727272"))
        DrawRoundedRectangle(g, r, 10, p)
        DrawString(_Text, g)
        p.Dispose()
        gBrush.Dispose()
        g.Dispose()
        gr.DrawImage(b, 0, 0)
        b.Dispose()
    End Sub

    ''' <summary>
    ''' The pointer entering shows the hover face.
    ''' </summary>
    Private Sub Button_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        Dim b As Bitmap = New Bitmap(Me.Width, Me.Height)
        Dim g As Graphics = Graphics.FromImage(b)
        Dim r As Rectangle = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
        Dim gBrush As LinearGradientBrush = New LinearGradientBrush(r, ColorTranslator.FromHtml("#ffffff"), ColorTranslator.FromHtml("#bdbbbc"), LinearGradientMode.Vertical)
        FillRoundedRectangle(g, r, 10, gBrush)
        Dim p As Pen = New Pen(ColorTranslator.FromHtml("#727272"))
        DrawRoundedRectangle(g, r, 10, p)
        DrawString(_Text, g)
        p.Dispose()
        gBrush.Dispose()
        g.Dispose()
        gr.DrawImage(b, 0, 0)
        b.Dispose()
    End Sub

    ''' <summary>
    ''' The pointer leaving restores the resting face.
    ''' </summary>
    Private Sub Button_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        Dim b As Bitmap = New Bitmap(Me.Width, Me.Height)
        Dim g As Graphics = Graphics.FromImage(b)
        Dim r As Rectangle = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
        Dim gBrush As LinearGradientBrush = New LinearGradientBrush(r, ColorTranslator.FromHtml("#dedede"), ColorTranslator.FromHtml("#a4a4a4"), LinearGradientMode.Vertical)
        FillRoundedRectangle(g, r, 10, gBrush)
        Dim p As Pen = New Pen(ColorTranslator.FromHtml("#727272"))
        DrawRoundedRectangle(g, r, 10, p)
        DrawString(_Text, g)
        p.Dispose()
        gBrush.Dispose()
        g.Dispose()
        gr.DrawImage(b, 0, 0)
        b.Dispose()
    End Sub

    ''' <summary>
    ''' Releasing a mouse button returns to the hover face, not the resting one.
    ''' </summary>
    Private Sub Button_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Dim b As Bitmap = New Bitmap(Me.Width, Me.Height)
        Dim g As Graphics = Graphics.FromImage(b)
        Dim r As Rectangle = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
        Dim gBrush As LinearGradientBrush = New LinearGradientBrush(r, ColorTranslator.FromHtml("#ffffff"), ColorTranslator.FromHtml("#bdbbbc"), LinearGradientMode.Vertical)
        FillRoundedRectangle(g, r, 10, gBrush)
        Dim p As Pen = New Pen(ColorTranslator.FromHtml("#727272"))
        DrawRoundedRectangle(g, r, 10, p)
        DrawString(_Text, g)
        p.Dispose()
        gBrush.Dispose()
        g.Dispose()
        gr.DrawImage(b, 0, 0)
        b.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the resting face directly onto the paint surface. This is what Refresh triggers, and
    ''' any later Paint replaces whichever state face was drawn through gr.
    ''' </summary>
    Private Sub Button_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim r As Rectangle = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
        Dim gBrush As LinearGradientBrush = New LinearGradientBrush(r, ColorTranslator.FromHtml("#dedede"), ColorTranslator.FromHtml("#a4a4a4"), LinearGradientMode.Vertical)
        FillRoundedRectangle(e.Graphics, r, 10, gBrush)
        Dim p As Pen = New Pen(ColorTranslator.FromHtml("#727272"))
        DrawRoundedRectangle(e.Graphics, r, 10, p)
        DrawString(_Text, e.Graphics)
        p.Dispose()
        gBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the hover face at the new size. The empty Catch hides every failure here, including a
    ''' Bitmap with zero width or height and a gr that Load has not yet set.
    ''' </summary>
    Private Sub Button_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Try
            Dim b As Bitmap = New Bitmap(Me.Width, Me.Height)
            Dim g As Graphics = Graphics.FromImage(b)
            Dim r As Rectangle = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
            Dim gBrush As LinearGradientBrush = New LinearGradientBrush(r, ColorTranslator.FromHtml("#ffffff"), ColorTranslator.FromHtml("#bdbbbc"), LinearGradientMode.Vertical)
            FillRoundedRectangle(g, r, 10, gBrush)
            Dim p As Pen = New Pen(ColorTranslator.FromHtml("#727272"))
            DrawRoundedRectangle(g, r, 10, p)
            DrawString(_Text, g)
            p.Dispose()
            gBrush.Dispose()
            g.Dispose()
            gr.DrawImage(b, 0, 0)
            b.Dispose()
        Catch ex As Exception
        End Try
    End Sub
End Class
