''' <summary>
''' A form with a few PictureButtons whose images are drawn in code. Clicking "Toggle" switches the
''' selected state of the "Selected" button.
''' </summary>
Module Example

    ''' <summary>
    ''' Fills a w×h bitmap with back and draws a fore-coloured ellipse inside it; the -1 on width
    ''' and height keeps the ellipse's right and bottom edges on the bitmap. Callers passing Magenta
    ''' as back can key it out through ImageTransparentColor.
    ''' </summary>
    Private Function Picture(ByVal w As Integer, ByVal h As Integer, ByVal back As Color, ByVal fore As Color) As Bitmap
        Dim bmp As New Bitmap(w, h)
        Using g As Graphics = Graphics.FromImage(bmp), b As New SolidBrush(fore)
            g.Clear(back)
            g.FillEllipse(b, 0, 0, w - 1, h - 1)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Builds four PictureButtons and a picture box, wires the toggle button to the selected one,
    ''' then runs the form.
    ''' </summary>
    Sub Main()
        Dim form As New Form With {.Text = "PictureButton example", .ClientSize = New Size(400, 220), .BackColor = Color.WhiteSmoke}

        ' The pressed image differs from the normal one only in the ellipse's shade, and the
        ' magenta corners of both are keyed out by ImageTransparentColor.
        Dim toggle As New PictureButton With {
            .Bounds = New Rectangle(10, 10, 120, 70), .Text = "Toggle", .BackColor = Color.White,
            .TextAlign = PictureButton.TextAlignment.BottomCentre, .ImageAlign = PictureButton.ImageAlignment.TopCentre,
            .Image = Picture(36, 36, Color.Magenta, Color.SeaGreen), .ImagePressed = Picture(36, 36, Color.Magenta, Color.DarkGreen),
            .ImageTransparentColor = Color.Magenta, .BackColorWhenPushed = Color.LightSteelBlue, .ForeColorWhenPushed = Color.Navy,
            .Outline = True, .OutlineColor = Color.SteelBlue}

        ' The icon is made from a bitmap with a transparent back through GetHicon, so only the
        ' orange ellipse shows at the left while the caption sits at the right.
        Dim selected As New PictureButton With {
            .Bounds = New Rectangle(140, 10, 120, 70), .Text = "Selected", .BackColor = Color.White,
            .TextAlign = PictureButton.TextAlignment.MiddleRight, .TextMargin = 4,
            .Icon = Icon.FromHandle(Picture(24, 24, Color.Transparent, Color.Orange).GetHicon()), .IconAlign = PictureButton.IconAlignment.MiddleLeft,
            .BackColorWhenSelected = Color.LemonChiffon, .BackColorWhenPushed = Color.Khaki, .ForeColorWhenPushed = Color.Black,
            .OutlineWhenSelected = True, .OutlineColorWhenSelected = Color.DarkOrange, .OutlineWidthWhenSelected = 3}
        ' The bold font is derived from the button's own font, so it is set here: the variable
        ' holds the button only once its initializer has finished.
        selected.FontWhenSelected = New Font(selected.Font, FontStyle.Bold)

        ' With Fit, the 24-pixel bottom margin leaves room for the bottom-centred caption. Because
        ' Enabled is False, ImageDisabled is the picture shown.
        Dim disabled As New PictureButton With {
            .Bounds = New Rectangle(270, 10, 120, 70), .Text = "Disabled", .BackColor = Color.White,
            .TextAlign = PictureButton.TextAlignment.BottomCentre, .ImageAlign = PictureButton.ImageAlignment.Fit,
            .ImageMarginTop = 4, .ImageMarginBottom = 24, .ImageMarginLeft = 4, .ImageMarginRight = 4,
            .Image = Picture(80, 80, Color.White, Color.SeaGreen), .ImageDisabled = Picture(80, 80, Color.White, Color.Silver),
            .Enabled = False, .ForeColor = Color.Gray}

        Dim scenery As New Bitmap(380, 120)
        ' An angle of 90 degrees runs the gradient top to bottom, from sky blue to dark green.
        Using g As Graphics = Graphics.FromImage(scenery), sky As New Drawing2D.LinearGradientBrush(New Rectangle(0, 0, 380, 120), Color.SkyBlue, Color.DarkGreen, 90.0F)
            g.FillRectangle(sky, 0, 0, 380, 120)
        End Using
        Dim backdrop As New PictureBox With {.Bounds = New Rectangle(10, 90, 380, 120), .Image = scenery}
        ' The button's bounds lie inside the backdrop's (10, 90)–(390, 210), so the picture box's
        ' image shows through behind the white caption and outline.
        Dim linked As New PictureButton With {
            .Bounds = New Rectangle(130, 115, 140, 70), .Text = "Linked", .ForeColor = Color.White,
            .LinkedControl = backdrop, .Outline = True, .OutlineColor = Color.White, .OutlineWidth = 2}

        ' Each click on Toggle flips the other button between its selected and normal look.
        AddHandler toggle.Click, Sub(sender, e) selected.SelectedState = Not selected.SelectedState

        ' The first control added is the topmost, so the linked button lies over the picture box.
        form.Controls.AddRange(New Control() {linked, toggle, selected, disabled, backdrop})
        ' Shows the form and blocks until it is closed.
        Application.Run(form)
    End Sub

End Module
