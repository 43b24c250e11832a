''' <summary>
''' Drives PictureButton as a host form does: properties set, messages handed to WndProc, and the
''' control painted through DrawToBitmap, which runs its OnPaint.
''' </summary>
Public Class PictureButtonTests

    ''' <summary>
    ''' Standard Windows mouse messages, sent straight to WndProc so the tests need no real mouse or
    ''' visible window.
    ''' </summary>
    Private Const WM_MOUSEMOVE As Integer = &H200
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_LBUTTONUP As Integer = &H202
    Private Const WM_MOUSELEAVE As Integer = &H2A3
    ' Mono's Windows Forms raises OnMouseEnter from its own message.
    Private Const WM_MOUSE_ENTER As Integer = &H401

    ''' <summary>
    ''' Exists only to reach the protected WndProc from the tests.
    ''' </summary>
    Private Class TestButton
        Inherits PictureButton

        Public Sub Send(ByVal msg As Integer, Optional ByVal x As Integer = 5, Optional ByVal y As Integer = 5)
            ' The lParam packs y into the high word and x into the low word, so the default (5, 5)
            ' becomes 5 << 16 Or 5 = 327685. The wParam of 1 on button-down marks the left button
            ' as held. Reading Handle creates the window handle if it does not exist yet.
            Dim m As Message = Message.Create(Handle, msg, New IntPtr(If(msg = WM_LBUTTONDOWN, 1, 0)), New IntPtr((y << 16) Or x))
            WndProc(m)
        End Sub
    End Class

    Private Shared Function Solid(ByVal w As Integer, ByVal h As Integer, ByVal c As Color) As Bitmap
        Dim bmp As New Bitmap(w, h)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(c)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' White back and black fore give the colour checks a known background and caption colour.
    ''' </summary>
    Private Shared Function NewButton(ByVal w As Integer, ByVal h As Integer) As TestButton
        Return New TestButton With {.Width = w, .Height = h, .BackColor = Color.White, .ForeColor = Color.Black}
    End Function

    ''' <summary>
    ''' Renders the control at its own size, so pixel coordinates in the result are client
    ''' coordinates of the button.
    ''' </summary>
    Private Shared Function Paint(ByVal b As Control) As Bitmap
        Dim bmp As New Bitmap(b.Width, b.Height)
        b.DrawToBitmap(bmp, New Rectangle(0, 0, b.Width, b.Height))
        Return bmp
    End Function

    ''' <summary>
    ''' The smallest rectangle holding every pixel of the colour, counting the pixels that scaling
    ''' blends with a lighter background at an image's edges.
    ''' </summary>
    Private Shared Function Box(ByVal bmp As Bitmap, ByVal c As Color) As Rectangle
        ' The bounds start inverted: width and height for the minimum, -1 for the maximum. If no
        ' pixel matches, x1 stays -1.
        Dim x0 = bmp.Width, y0 = bmp.Height, x1 = -1, y1 = -1
        For y = 0 To bmp.Height - 1
            For x = 0 To bmp.Width - 1
                Dim p = bmp.GetPixel(x, y)
                Dim d = {CInt(p.R) - c.R, CInt(p.G) - c.G, CInt(p.B) - c.B}
                ' A channel may sit up to 40 below or 150 above the target. Against Color.Red, the
                ' edge pixel (255, 120, 120) counts, but white (255, 255, 255) does not, since its
                ' G difference is 255.
                If d.All(Function(v) v >= -40 And v <= 150) Then
                    x0 = Math.Min(x0, x) : y0 = Math.Min(y0, y) : x1 = Math.Max(x1, x) : y1 = Math.Max(y1, y)
                End If
            Next
        Next
        ' FromLTRB takes exclusive right and bottom edges, hence x1 + 1 and y1 + 1.
        Return If(x1 < 0, Rectangle.Empty, Rectangle.FromLTRB(x0, y0, x1 + 1, y1 + 1))
    End Function

    Private Shared Function Rgb(ByVal c As Color) As Integer
        ' Masking off the alpha byte compares colours by RGB alone, whatever alpha the rendered
        ' pixel carries.
        Return c.ToArgb() And &HFFFFFF
    End Function

#Region " Jobs "

    <Fact>
    Public Sub MainImageIsDrawnAtItsAlignmentWithTheTransparentColourKeyedOut()
        Dim img = Solid(20, 20, Color.Red)
        Using g As Graphics = Graphics.FromImage(img)
            g.FillRectangle(Brushes.Blue, 0, 0, 4, 4)
        End Using
        Dim b = NewButton(60, 40)
        b.Image = img
        b.ImageTransparentColor = Color.Blue
        Dim bmp = Paint(b)
        ' With no ImageAlign set, the image is expected centred: (60 - 20) / 2 = 20 and (40 - 20)
        ' / 2 = 10.
        Assert.Equal(New Rectangle(20, 10, 20, 20), Box(bmp, Color.Red))
        ' Pixel (21, 11) lies in the blue 4×4 corner, so once keyed out it shows the button's
        ' white back.
        Assert.Equal(Rgb(Color.White), Rgb(bmp.GetPixel(21, 11)))
    End Sub

    <Fact>
    Public Sub LookFollowsThePushedAndDisabledStates()
        Dim b = NewButton(60, 40)
        b.Image = Solid(20, 20, Color.Red)
        b.ImagePressed = Solid(20, 20, Color.Lime)
        b.ImageDisabled = Solid(20, 20, Color.Magenta)
        b.BackColorWhenPushed = Color.Yellow
        b.ForeColorWhenPushed = Color.Blue
        b.Text = "W"
        b.TextAlign = PictureButton.TextAlignment.TopLeft

        ' Pressing is expected to draw the pressed image two pixels right and down, at (22, 12)
        ' rather than (20, 10), and to fill the back with BackColorWhenPushed.
        b.Send(WM_LBUTTONDOWN)
        Dim bmp = Paint(b)
        Assert.Equal(New Rectangle(22, 12, 20, 20), Box(bmp, Color.Lime))
        ' The far corner pixel is clear of image and caption, so it reads the back colour.
        Assert.Equal(Rgb(Color.Yellow), Rgb(bmp.GetPixel(59, 39)))
        Assert.NotEqual(Rectangle.Empty, Box(bmp, Color.Blue))

        b.Send(WM_LBUTTONUP)
        bmp = Paint(b)
        Assert.Equal(New Rectangle(20, 10, 20, 20), Box(bmp, Color.Red))
        Assert.Equal(Rgb(Color.White), Rgb(bmp.GetPixel(59, 39)))
        Assert.Equal(Rectangle.Empty, Box(bmp, Color.Blue))
        Assert.NotEqual(Rectangle.Empty, Box(bmp, Color.Black))

        ' Selected with a selected fore colour: the caption turns blue without any push.
        b.ForeColorWhenSelected = Color.Blue
        b.SelectedState = True
        Assert.NotEqual(Rectangle.Empty, Box(Paint(b), Color.Blue))
        ' Pushed with no ForeColorWhenPushed: the caption keeps the colour of the state beneath.
        b.ForeColorWhenPushed = Nothing
        b.Send(WM_LBUTTONDOWN)
        Assert.NotEqual(Rectangle.Empty, Box(Paint(b), Color.Blue))
        ' Unselecting while still pushed returns the caption to the normal black, as no pushed
        ' fore colour is set.
        b.SelectedState = False
        Assert.NotEqual(Rectangle.Empty, Box(Paint(b), Color.Black))
        b.Send(WM_LBUTTONUP)

        ' Disabling shows ImageDisabled at the unpressed position.
        b.Enabled = False
        Assert.Equal(New Rectangle(20, 10, 20, 20), Box(Paint(b), Color.Magenta))
    End Sub

    <Fact>
    Public Sub MousePushesReleasesAndRaisesClick()
        Dim b = NewButton(60, 40)
        b.BackColorWhenPushed = Color.Yellow
        Dim clicks = 0
        AddHandler b.Click, Sub(s, e) clicks += 1
        ' The centre pixel is covered by neither image nor caption, so its colour tells whether
        ' the pushed back colour is shown.
        Dim pushed = Function() Rgb(Paint(b).GetPixel(30, 20)) = Rgb(Color.Yellow)

        b.Send(WM_LBUTTONDOWN)
        Assert.True(pushed())
        b.Send(WM_LBUTTONUP)
        Assert.False(pushed())
        Assert.Equal(1, clicks)

        ' The test expects (60, 40) on the 60×40 button still to count as over it, while x = 61
        ' releases the pushed look without a click.
        b.Send(WM_MOUSEMOVE, 60, 40)
        Assert.True(pushed())
        b.Send(WM_MOUSEMOVE, 61, 5)
        Assert.False(pushed())

        ' Moving back in, with the button still down from before, pushes again. Leaving clears the
        ' look, and entering restores it. No button-up is sent, so the click count stays at 1.
        b.Send(WM_MOUSEMOVE)
        b.Send(WM_MOUSELEAVE)
        Assert.False(pushed())
        b.Send(WM_MOUSE_ENTER)
        Assert.True(pushed())
        Assert.Equal(1, clicks)
    End Sub

    <Fact>
    Public Sub IconIsDrawnAtItsOwnSizeOverTheImage()
        Dim b = NewButton(60, 40)
        b.Image = Solid(60, 40, Color.Red)
        b.ImageAlign = PictureButton.ImageAlignment.Stretch
        ' The icon is placed at its own 16×16 size even though the stretched image fills the
        ' button.
        b.Icon = Icon.FromHandle(Solid(16, 16, Color.Lime).GetHicon())
        b.IconAlign = PictureButton.IconAlignment.TopRight
        ' The expected icon sits one pixel from the top, and its right edge at 58 leaves two
        ' pixels to the button's edge.
        Assert.Equal(New Rectangle(42, 1, 16, 16), Box(Paint(b), Color.Lime))
    End Sub

    <Fact>
    Public Sub CaptionTakesTextMarginAndTheSelectedFont()
        Dim b = NewButton(200, 80)
        b.Text = "WW"
        b.TextAlign = PictureButton.TextAlignment.TopLeft
        Dim plain = Box(Paint(b), Color.Black)
        b.TextMargin = 6
        Dim moved = Box(Paint(b), Color.Black)
        ' TextMargin is expected to move a top-left caption by the margin on both axes.
        Assert.Equal(plain.Location + New Size(6, 6), moved.Location)

        b.FontWhenSelected = New Font(b.Font.FontFamily, b.Font.Size * 2)
        ' FontWhenSelected has no effect until SelectedState is True; then the caption drawn at
        ' twice the size must be over 1.5 times as wide.
        Assert.Equal(moved.Size, Box(Paint(b), Color.Black).Size)
        b.SelectedState = True
        Assert.True(Box(Paint(b), Color.Black).Width > moved.Width * 3 / 2)
    End Sub

    <Fact>
    Public Sub OutlinesFollowTheStateAndDesignModeDashesTheBorder()
        Dim b = NewButton(60, 40)
        ' In design mode, an unoutlined button gets a dashed border, so between 10 and 50 of the
        ' 60 top-row pixels are dark, not all and not none.
        b.DesignMode = True
        Dim bmp = Paint(b)
        Dim dark = Enumerable.Range(0, 60).Count(Function(x) bmp.GetPixel(x, 0).R < 128)
        Assert.InRange(dark, 10, 50)

        b.Outline = True
        b.OutlineColor = Color.Blue
        b.OutlineWhenSelected = True
        b.OutlineColorWhenSelected = Color.Lime
        b.OutlineWhenPressed = True
        b.OutlineColorWhenPressed = Color.Red
        b.OutlineWidthWhenPressed = 5
        ' The normal outline covers the whole border, and no black dashes remain once an outline
        ' is on.
        Assert.Equal(New Rectangle(0, 0, 60, 40), Box(Paint(b), Color.Blue))
        Assert.Equal(Rectangle.Empty, Box(Paint(b), Color.Black))
        b.SelectedState = True
        Assert.Equal(New Rectangle(0, 0, 60, 40), Box(Paint(b), Color.Lime))
        ' Pushed while selected, the 5-pixel pressed outline reaches x = 1 and replaces the
        ' selected outline entirely.
        b.Send(WM_LBUTTONDOWN)
        bmp = Paint(b)
        Assert.Equal(Rgb(Color.Red), Rgb(bmp.GetPixel(1, 20)))
        Assert.Equal(Rectangle.Empty, Box(bmp, Color.Lime))
    End Sub

    <Fact>
    Public Sub LinkedPictureShowsThroughUnderTheButton()
        Dim pic As New Bitmap(100, 80)
        For y = 0 To 79
            For x = 0 To 99
                ' Each pixel's red and green equal its x and y, so a read-back colour gives the
                ' image coordinate it came from.
                pic.SetPixel(x, y, Color.FromArgb(x, y, 0))
            Next
        Next
        Dim box As New PictureBox With {.Image = pic, .Bounds = New Rectangle(20, 10, 100, 80)}
        Dim b = NewButton(30, 20)
        b.Location = New Point(50, 30)
        b.LinkedControl = box
        Dim bmp = Paint(b)
        ' The button at (50, 30) over the box at (20, 10) is offset (30, 20), so button pixel (0,
        ' 0) shows image pixel (30, 20) and (5, 7) shows (35, 27).
        Assert.Equal(Rgb(Color.FromArgb(30, 20, 0)), Rgb(bmp.GetPixel(0, 0)))
        Assert.Equal(Rgb(Color.FromArgb(35, 27, 0)), Rgb(bmp.GetPixel(5, 7)))

        ' Stretched to twice its size, the box shows image pixel (17, 13) under the button's (5, 7).
        box.SizeMode = PictureBoxSizeMode.StretchImage
        box.Size = New Size(200, 160)
        Dim p = Paint(b).GetPixel(5, 7)
        ' The ranges allow for interpolation around (17.5, 13.5) when the image is scaled up.
        Assert.InRange(CInt(p.R), 16, 18)
        Assert.InRange(CInt(p.G), 12, 14)

        ' With no image in the linked box, the button falls back to its own white back.
        box.Image = Nothing
        Assert.Equal(Rgb(Color.White), Rgb(Paint(b).GetPixel(5, 7)))
    End Sub

    <Fact>
    Public Sub BackgroundImagesKeepTheirBitmapAndAreNotPainted()
        Dim b = NewButton(30, 20)
        Dim normal = Solid(30, 20, Color.Red)
        Dim pressed = Solid(30, 20, Color.Lime)
        b.BackgroundImage = normal
        b.BackgroundImageWhenPressed = pressed
        ' The getters are expected to return the very bitmaps assigned.
        Assert.Same(normal, b.BackgroundImage)
        Assert.Same(pressed, b.BackgroundImageWhenPressed)
        ' White is expected to reach all four edges, so neither the red nor the lime background
        ' image is drawn.
        Assert.Equal(New Rectangle(0, 0, 30, 20), Box(Paint(b), Color.White))
    End Sub

#End Region

#Region " Rules "

    <Fact>
    Public Sub FixedAlignmentsRoundHalvesToEvenAndKeepTheirEdgeOffsets()
        ' The centred x values are halves rounded to even: (75 - 32) / 2 = 21.5 gives 22, and (77
        ' - 32) / 2 = 22.5 also gives 22. TopLeft and MiddleRight keep a 1- and 2-pixel edge
        ' offset: 75 - 32 - 2 = 41.
        Dim cases = {
            (PictureButton.ImageAlignment.TopLeft, 75, New Rectangle(1, 1, 32, 10)),
            (PictureButton.ImageAlignment.TopCentre, 75, New Rectangle(22, 1, 32, 10)),
            (PictureButton.ImageAlignment.BottomCentre, 77, New Rectangle(22, 30, 32, 10)),
            (PictureButton.ImageAlignment.MiddleRight, 75, New Rectangle(41, 15, 32, 10)),
            (PictureButton.ImageAlignment.Stretch, 75, New Rectangle(0, 0, 75, 40))}
        For Each c In cases
            Dim b = NewButton(c.Item2, 40)
            b.Image = Solid(32, 10, Color.Red)
            b.ImageAlign = c.Item1
            Assert.Equal(c.Item3, Box(Paint(b), Color.Red))
        Next
    End Sub

    <Fact>
    Public Sub FitShrinksKeepingTheAspectAndPlacesInsideTheMargins()
        ' Scale is the smaller of the two ratios, applied only when shrinking. For 150×40 into
        ' 100×60, the scale is 100/150, giving 100×26.7, rounded to 27 high at y = 17. The last
        ' case is not enlarged: the 40×20 image is centred in the 80×40 area inside the margins at
        ' x = 10 + 20 and y = 10 + 10.
        Dim cases = {
            (New Size(100, 60), New Size(150, 40), 0, New Rectangle(0, 17, 100, 27)),
            (New Size(100, 60), New Size(40, 90), 0, New Rectangle(37, 0, 27, 60)),
            (New Size(100, 60), New Size(200, 150), 0, New Rectangle(10, 0, 80, 60)),
            (New Size(60, 100), New Size(150, 200), 0, New Rectangle(0, 10, 60, 80)),
            (New Size(100, 60), New Size(300, 120), 0, New Rectangle(0, 10, 100, 40)),
            (New Size(60, 60), New Size(120, 80), 0, New Rectangle(0, 10, 60, 40)),
            (New Size(100, 60), New Size(40, 20), 10, New Rectangle(30, 20, 40, 20))}
        For Each c In cases
            Dim b = NewButton(c.Item1.Width, c.Item1.Height)
            b.Image = Solid(c.Item2.Width, c.Item2.Height, Color.Red)
            b.ImageAlign = PictureButton.ImageAlignment.Fit
            b.ImageMarginLeft = c.Item3
            b.ImageMarginRight = c.Item3
            b.ImageMarginTop = c.Item3
            b.ImageMarginBottom = c.Item3
            Assert.Equal(c.Item4, Box(Paint(b), Color.Red))
        Next
    End Sub

    <Fact>
    Public Sub SelectedAndPushedStatesPickTheirImageAndBackColour()
        Dim b = NewButton(60, 40)
        b.Image = Solid(20, 20, Color.Red)
        b.ImageSelected = Solid(20, 20, Color.Lime)
        b.BackColorWhenSelected = Color.Yellow
        b.SelectedState = True
        Dim bmp = Paint(b)
        Assert.Equal(Rgb(Color.Lime), Rgb(bmp.GetPixel(30, 20)))
        Assert.Equal(Rgb(Color.Yellow), Rgb(bmp.GetPixel(1, 1)))

        ' Pushed and selected with no ImageSelectedPressed: the normal image, not the selected one.
        b.Send(WM_LBUTTONDOWN)
        bmp = Paint(b)
        Assert.Equal(Rgb(Color.Red), Rgb(bmp.GetPixel(30, 20)))
        Assert.Equal(Rgb(Color.Yellow), Rgb(bmp.GetPixel(1, 1)))

        ' Setting both pushed-selected properties is expected to switch the image to
        ' ImageSelectedPressed and the back to BackColorWhenPushed at once.
        b.ImageSelectedPressed = Solid(20, 20, Color.Blue)
        b.BackColorWhenPushed = Color.Cyan
        bmp = Paint(b)
        Assert.Equal(Rgb(Color.Blue), Rgb(bmp.GetPixel(30, 20)))
        Assert.Equal(Rgb(Color.Cyan), Rgb(bmp.GetPixel(1, 1)))

        ' Disabled with no ImageDisabled falls back to the normal image.
        b.Enabled = False
        Assert.Equal(Rgb(Color.Red), Rgb(Paint(b).GetPixel(30, 20)))
    End Sub

#End Region

End Class
