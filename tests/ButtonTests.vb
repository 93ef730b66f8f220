Imports Xunit

' One test a job, through the control as a host uses it: a shown Form holding the Button. Paint is
' read back with DrawToBitmap; the state handlers draw on the window, so they are read off the screen.
Public Class ButtonTests
    Implements IDisposable

    ''' <summary>
    ''' Subclass that opens the control's protected event raisers and window procedure to the tests,
    ''' and counts its Click events.
    ''' </summary>
    Private Class Probe
        Inherits iTunesButton.Button
        Public Clicks As Integer
        Public Sub Raise(name As String, e As EventArgs)
            ' Finds the protected On<name> method on Control and invokes it on this instance, so
            ' "MouseEnter" calls OnMouseEnter. Reflection dispatches virtual methods virtually, so
            ' the Button's own overrides run without any real mouse or keyboard input.
            GetType(Control).GetMethod("On" & name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Me, {e})
        End Sub
        Public Sub Send(msg As Integer)
            ' The lParam packs y in the high word and x in the low word: 5 << 16 Or 5 is 327685,
            ' the point (5, 5) inside the control. Reading Handle creates the window if it does
            ' not exist yet.
            Dim m As Message = Message.Create(Handle, msg, IntPtr.Zero, New IntPtr(5 << 16 Or 5))
            ' Going through WndProc leaves it to the control's message handling to decide whether
            ' a Click follows, as it would for real input.
            WndProc(m)
        End Sub
        Private Sub Probe_Click(sender As Object, e As EventArgs) Handles Me.Click
            Clicks += 1
        End Sub
    End Class

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own form, which
    ''' Dispose releases.
    ''' </summary>
    Private ReadOnly form As New Form With {.ClientSize = New Size(300, 80), .StartPosition = FormStartPosition.Manual}

    Private Function Shown() As Probe
        Dim b As New Probe With {.Location = New Point(10, 10)}
        form.Controls.Add(b)
        form.Show()
        ' Lets the shown form handle its pending messages, so the control has a window and has
        ' painted before any pixels are read.
        Application.DoEvents()
        Return b
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    Private Shared Function Painted(c As Control) As Bitmap
        Dim bmp As New Bitmap(c.Width, c.Height)
        ' Renders the control's paint into a bitmap without reading the screen, so it sees only
        ' what the paint handler draws.
        c.DrawToBitmap(bmp, New Rectangle(Point.Empty, c.Size))
        Return bmp
    End Function

    Private Shared Function Screen(c As Control) As Bitmap
        Dim bmp As New Bitmap(c.Width, c.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            ' Copies what is actually on screen over the control, which also catches drawing done
            ' straight onto the window outside paint. The form must be shown and uncovered for
            ' this to work.
            g.CopyFromScreen(c.PointToScreen(Point.Empty), Point.Empty, c.Size)
        End Using
        Return bmp
    End Function

    Private Shared Sub AssertNear(html As String, c As Color)
        Dim want As Color = ColorTranslator.FromHtml(html)
        ' Each channel is widened to Integer first, because Byte subtraction overflows below zero.
        ' A channel may differ by up to 6: red 200 against a wanted 222 differs by 22 and fails.
        Assert.True(Math.Abs(CInt(c.R) - want.R) <= 6 AndAlso Math.Abs(CInt(c.G) - want.G) <= 6 AndAlso Math.Abs(CInt(c.B) - want.B) <= 6, $"{c} is not near {html}")
    End Sub

    ' Top and bottom of the gradient and the outline, in the middle column clear of the caption.
    Private Shared Sub AssertShade(bmp As Bitmap, top As String, bottom As String, Optional outline As String = "#727272")
        ' Row Height - 2 is read as the last gradient row, one above the bottom edge.
        AssertNear(outline, bmp.GetPixel(bmp.Width \ 2, 0))
        AssertNear(top, bmp.GetPixel(bmp.Width \ 2, 1))
        AssertNear(bottom, bmp.GetPixel(bmp.Width \ 2, bmp.Height - 2))
    End Sub

    ' The bounding box of the pixels that match.
    Private Shared Function Ink(bmp As Bitmap, match As Func(Of Color, Boolean)) As Rectangle
        Dim box As Rectangle = Rectangle.Empty
        For y As Integer = 0 To bmp.Height - 1
            For x As Integer = 0 To bmp.Width - 1
                ' An empty box means nothing has matched yet. Each match is widened by union with
                ' a one-pixel box, so a single match at (3, 4) gives (3, 4, 1, 1), and no match
                ' returns Empty.
                If match(bmp.GetPixel(x, y)) Then box = If(box.IsEmpty, New Rectangle(x, y, 1, 1), Rectangle.Union(box, New Rectangle(x, y, 1, 1)))
            Next
        Next
        Return box
    End Function

    Private Shared Function Dark(c As Color) As Boolean
        ' Only pixels dark in all three channels count as ink, which leaves the lighter
        ' antialiased glyph edges out of both boxes.
        Return c.R < 90 AndAlso c.G < 90 AndAlso c.B < 90
    End Function

    ' The caption's ink must stand where the text's ink stands when the test centres it itself.
    Private Shared Sub AssertCaption(text As String, font As Font, bmp As Bitmap)
        Dim own As New Bitmap(bmp.Width, bmp.Height)
        Using g As Graphics = Graphics.FromImage(own)
            ' The reference is drawn on white so that only the text itself is dark.
            g.Clear(Color.White)
            Dim centred As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            g.DrawString(text, font, Brushes.Black, New RectangleF(0, 0, bmp.Width, bmp.Height), centred)
        End Using
        Dim want As Rectangle = Ink(own, AddressOf Dark)
        Dim box As Rectangle = Ink(bmp, AddressOf Dark)
        ' Keeps the test from passing when neither bitmap has any dark ink and both boxes are
        ' empty.
        Assert.False(want.IsEmpty)
        ' Each box, grown by one pixel on every side, must contain the other, so each edge of the
        ' caption may sit at most one pixel from the reference.
        Assert.True(Rectangle.Inflate(want, 1, 1).Contains(box) AndAlso Rectangle.Inflate(box, 1, 1).Contains(want), $"caption at {box}, not {want}")
    End Sub

    <Fact>
    Public Sub PaintsNormalLook()
        ' The expected defaults are the caption "Button" in Arial 10, drawn on the normal shade.
        Dim bmp As Bitmap = Painted(Shown())
        AssertShade(bmp, "#dedede", "#a4a4a4")
        AssertCaption("Button", New Font("Arial", 10), bmp)
    End Sub

    <Fact>
    Public Sub ButtonTextRepaintsTheCaption()
        Dim b As Probe = Shown()
        b.ButtonText = "Stop"
        ' The new text is drawn on the window, so it is read off the screen rather than through
        ' DrawToBitmap.
        AssertCaption("Stop", New Font("Arial", 10), Screen(b))
    End Sub

    <Fact>
    Public Sub FontAndForeColorRedrawTheCaption()
        Dim b As Probe = Shown()
        b.Font = New Font("Arial", 14)
        AssertCaption("Button", b.Font, Painted(b))
        b.ForeColor = Color.Red
        Dim bmp As Bitmap = Screen(b)
        ' With a red fore colour, no dark pixels may remain and some strongly red ones must
        ' appear.
        Assert.True(Ink(bmp, AddressOf Dark).IsEmpty)
        Assert.False(Ink(bmp, Function(c) c.R > 200 AndAlso c.G < 60 AndAlso c.B < 60).IsEmpty)
    End Sub

    <Fact>
    Public Sub HoverShadesLightThenNormal()
        Dim b As Probe = Shown()
        b.Raise("MouseEnter", EventArgs.Empty)
        AssertShade(Screen(b), "#ffffff", "#bdbbbc")
        b.Raise("MouseLeave", EventArgs.Empty)
        AssertShade(Screen(b), "#dedede", "#a4a4a4")
    End Sub

    <Fact>
    Public Sub PressShadesPressedThenLight()
        Dim b As Probe = Shown()
        b.Raise("MouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        AssertShade(Screen(b), "#858486", "#b5b6b6")
        ' Releasing returns to the light shade also seen on hover, not to the normal one.
        b.Raise("MouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        AssertShade(Screen(b), "#ffffff", "#bdbbbc")
    End Sub

    <Fact>
    Public Sub FocusAndEnterKeyShadeAndClickOnce()
        Dim b As Probe = Shown()
        b.Raise("Enter", EventArgs.Empty)
        AssertShade(Screen(b), "#ffffff", "#bdbbbc")
        b.Raise("Leave", EventArgs.Empty)
        AssertShade(Screen(b), "#dedede", "#a4a4a4")
        b.Raise("KeyDown", New KeyEventArgs(Keys.Enter))
        AssertShade(Screen(b), "#858486", "#b5b6b6")
        b.Raise("KeyUp", New KeyEventArgs(Keys.Enter))
        AssertShade(Screen(b), "#dedede", "#a4a4a4")
        ' Enter key down then up gives exactly one Click, and a later Space key up adds none.
        Assert.Equal(1, b.Clicks)
        b.Raise("KeyUp", New KeyEventArgs(Keys.Space))
        Assert.Equal(1, b.Clicks)
    End Sub

    <Fact>
    Public Sub DisabledLookAndBack()
        ' A button that has no window yet is disabled here; the test only requires that this does
        ' not throw.
        Dim unloaded As New iTunesButton.Button With {.Enabled = False}
        Dim b As Probe = Shown()
        b.Enabled = False
        Dim bmp As Bitmap = Screen(b)
        AssertShade(bmp, "#fefffe", "#dcdcdd", "#a5a5a5")
        Assert.True(Ink(bmp, AddressOf Dark).IsEmpty)
        ' The disabled caption is a neutral grey, with red within 10 of 128 and green equal to
        ' red.
        Assert.False(Ink(bmp, Function(c) Math.Abs(CInt(c.R) - 128) < 10 AndAlso c.R = c.G).IsEmpty)
        b.Enabled = True
        AssertShade(Screen(b), "#dedede", "#a4a4a4")
    End Sub

    <Fact>
    Public Sub ResizeShadesLightAtTheNewSize()
        ' Resizing a button that has no window yet must likewise not throw.
        Dim unloaded As New iTunesButton.Button With {.Size = New Size(50, 20)}
        Dim b As Probe = Shown()
        b.Size = New Size(100, 20)
        AssertShade(Screen(b), "#ffffff", "#bdbbbc")
        ' Shrinking to zero size must not throw.
        b.Size = Size.Empty
    End Sub

    <Fact>
    Public Sub HelpersFillAndOutlineARoundedRectangle()
        ' The bitmap is one pixel wider and taller than the rectangle, so the outline's right and
        ' bottom edges at x = 110 and y = 24 fall inside it.
        Dim bmp As New Bitmap(111, 25)
        Dim r As New Rectangle(0, 0, 110, 24)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim b As New iTunesButton.Button()
            b.FillRoundedRectangle(g, r, 10, Brushes.Red)
            ' The helper must leave the caller's smoothing mode as it found it.
            Assert.Equal(Drawing2D.SmoothingMode.AntiAlias, g.SmoothingMode)
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(55, 12).ToArgb())
            ' The corner pixels stay transparent because the corners are rounded away.
            Assert.Equal(0, bmp.GetPixel(0, 0).A)
            Assert.Equal(0, bmp.GetPixel(110, 24).A)
            b.DrawRoundedRectangle(g, r, 10, Pens.Blue)
        End Using
        ' The outline crosses the top edge at mid-width and the left edge at mid-height.
        Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(55, 0).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(0, 12).ToArgb())
        Assert.Equal(0, bmp.GetPixel(0, 0).A)
    End Sub

    <Fact>
    Public Sub MouseClickRaisesClickOnce()
        Dim b As Probe = Shown()
        ' Two messages sent in turn through WndProc must raise exactly one Click between them.
        b.Send(&H201)
        b.Send(&H202)
        Assert.Equal(1, b.Clicks)
    End Sub

    <Fact>
    Public Sub OddDiameterFillsEveryRow()
        ' For the odd values 9 and 11, every row 0 to 23 of the middle column must still be fully
        ' opaque.
        For Each d As Integer In {9, 11}
            Dim bmp As New Bitmap(111, 25)
            Using g As Graphics = Graphics.FromImage(bmp)
                ' Call lets a method on a freshly made instance run as a statement.
                Call New iTunesButton.Button().FillRoundedRectangle(g, New Rectangle(0, 0, 110, 24), d, Brushes.Red)
            End Using
            For y As Integer = 0 To 23
                Assert.True(bmp.GetPixel(55, y).A = 255, $"d = {d}: row {y} is not filled")
            Next
        Next
    End Sub
End Class
