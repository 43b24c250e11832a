' Draws a custom button entirely by hand. Each paint builds a fresh bitmap the size of the
' control, fills it with the back colour for the current state, then layers on the image under a
' linked PictureBox, the state's image, an icon, an outline and the text, and finally copies the
' bitmap to the screen in one call. The mouse overrides set and clear bPushed as the pointer
' enters, moves and leaves, while the caller sets SelectedState; together with Enabled they pick
' the image, colours, pen and font. Most property setters store a value and call Invalidate only
' when it changed, and the rest just store it and wait for some other repaint.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms

''' <summary>
''' Control that paints itself; OnPaintBackground is left empty, so the control's surface is written
''' only by the offscreen copy at the end of OnPaint.
''' </summary>
Public Class PictureButton

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region " Declares "

    ''' <summary>
    ''' Values 1 to 9 form a three-by-three grid placed against the control's edges with no margins.
    ''' Stretch fills the whole control. Fit shrinks the image, keeping its shape, to the space
    ''' inside the four ImageMargin values and centres it there.
    ''' </summary>
    Enum ImageAlignment
        TopLeft = 1
        TopCentre = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCentre = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCentre = 8
        BottomRight = 9
        Stretch = 10
        Fit = 11
    End Enum

    ''' <summary>
    ''' Same grid as ImageAlignment but without Stretch or Fit, since the icon is always drawn at
    ''' its own size.
    ''' </summary>
    Enum IconAlignment
        TopLeft = 1
        TopCentre = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCentre = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCentre = 8
        BottomRight = 9
    End Enum

    ''' <summary>
    ''' Edge positions keep a small inset plus TextMargin, while the centred axis of each position
    ''' ignores TextMargin.
    ''' </summary>
    Enum TextAlignment
        TopLeft = 1
        TopCentre = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCentre = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCentre = 8
        BottomRight = 9
    End Enum

#End Region

#Region " Vars "

    'Pushed state
    Private bPushed As Boolean

    'Main images
    Private m_Image As Image = Nothing
    ''' <summary>
    ''' Optional state images; any left Nothing falls back to Image during paint, following the
    ''' priority worked out at the start of OnPaint.
    ''' </summary>
    Private m_ImagePressed As Image = Nothing
    Private m_ImageSelected As Image = Nothing
    Private m_ImageSelectedPressed As Image = Nothing
    Private m_ImageDisabled As Image = Nothing

    'Image margins
    Private m_ImageMarginTop As Integer = Nothing
    ''' <summary>
    ''' Margins default to 0, which is the Nothing value for an Integer. Only the Fit alignment
    ''' reads them: they shrink the available space and shift the image right and down by the left
    ''' and top values.
    ''' </summary>
    Private m_ImageMarginBottom As Integer = Nothing
    Private m_ImageMarginLeft As Integer = Nothing
    Private m_ImageMarginRight As Integer = Nothing

    'Main Icon
    Private m_Icon As Icon = Nothing

    'Base offscreen buffer
    Private m_bmpOffscreen As Bitmap = Nothing

    'Background images
    Private m_BackgroundImage As Bitmap = Nothing
    ''' <summary>
    ''' Both background fields are Bitmap while their properties take Image, so the setter's
    ''' implicit conversion throws for an Image that isn't a Bitmap.
    ''' </summary>
    Private m_BackgroundImageWhenPressed As Bitmap = Nothing

    'Selected state
    Private m_SelectedState As Boolean = False

    'Image offsets
    Private m_ImagePressedOffsetX As Integer = 2
    ''' <summary>
    ''' Pixels the image, icon and text move right and down while pushed. With the default of 2
    ''' each, a pressed button draws them 2 pixels lower and further right; negative values move
    ''' them up or left.
    ''' </summary>
    Private m_ImagePressedOffsetY As Integer = 2

    'Main image alignment
    Private m_ImageAlign As ImageAlignment = ImageAlignment.MiddleCentre

    Private m_IconAlign As IconAlignment = IconAlignment.MiddleCentre

    'Image transparent color
    Private m_ImageTransparentColor As Color

    'Text Alignment and margins
    Private m_TextAlign As TextAlignment = TextAlignment.MiddleCentre
    Private m_TextMargin As Integer = Nothing
    Private m_TextWidth As Integer = Nothing

    'Text Forecolor when we are pushed
    Private m_ForeColorWhenPushed As Color

    'Text Forecolor when we are selected
    Private m_ForeColorWhenSelected As Color

    'Standard outlining
    Private m_Outline As Boolean
    Private m_OutlineColor As Color
    Private m_OutlineWidth As Integer = 1

    'Outline Selection
    Private m_OutlineWhenSelected As Boolean
    Private m_OutlineColorWhenSelected As Color
    Private m_OutlineWidthWhenSelected As Integer = 1

    'Outline Pressed
    Private m_OutlineWhenPressed As Boolean
    Private m_OutlineColorWhenPressed As Color
    Private m_OutlineWidthWhenPressed As Integer = 1
    Private m_AspectRatio As Boolean

    'Backcolor when selected
    Private m_BackColorWhenSelected As Color

    'Backcolor when pushed
    Private m_BackColorWhenPushed As Color

    'Selected font
    Private m_FontWhenSelected As Font

    'Linked picture box
    Private m_LinkedControl As PictureBox

    'designmode...
    Private m_DesignMode As Boolean = False

#End Region


#Region " Properties "

    ''' <summary>
    ''' The setter compares by reference, so assigning the same Image object again doesn't repaint,
    ''' while a different object with identical pixels does.
    ''' </summary>
    Public Property Image() As System.Drawing.Image
        Get
            Return m_Image
        End Get
        Set(ByVal Value As System.Drawing.Image)
            If Not Value Is m_Image Then
                m_Image = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike Image, storing an icon doesn't invalidate, so a new icon appears only at the next
    ''' repaint caused by something else.
    ''' </summary>
    Public Property Icon() As System.Drawing.Icon
        Get
            Return m_Icon
        End Get
        Set(ByVal Value As System.Drawing.Icon)
            m_Icon = Value
        End Set
    End Property

    ''' <summary>
    ''' The four margin setters only store the value; since only Fit reads the margins, call
    ''' Invalidate afterwards to see a change when ImageAlign is Fit.
    ''' </summary>
    Public Property ImageMarginTop() As Integer
        Get
            Return m_ImageMarginTop
        End Get
        Set(ByVal Value As Integer)
            m_ImageMarginTop = Value
        End Set
    End Property

    Public Property ImageMarginBottom() As Integer
        Get
            Return m_ImageMarginBottom
        End Get
        Set(ByVal Value As Integer)
            m_ImageMarginBottom = Value
        End Set
    End Property

    Public Property ImageMarginLeft() As Integer
        Get
            Return m_ImageMarginLeft
        End Get
        Set(ByVal Value As Integer)
            m_ImageMarginLeft = Value
        End Set
    End Property

    Public Property ImageMarginRight() As Integer
        Get
            Return m_ImageMarginRight
        End Get
        Set(ByVal Value As Integer)
            m_ImageMarginRight = Value
        End Set
    End Property

    ''' <summary>
    ''' The PictureBox whose image is drawn under this button on every paint. Its image isn't
    ''' watched, so a change there shows only on this control's next repaint.
    ''' </summary>
    Public Property LinkedControl() As PictureBox
        Get
            Return m_LinkedControl
        End Get
        Set(ByVal Value As PictureBox)
            m_LinkedControl = Value
        End Set
    End Property

    Public Property BackgroundImage() As Image
        Get
            Return m_BackgroundImage
        End Get
        Set(ByVal Value As Image)
            m_BackgroundImage = Value
        End Set
    End Property

    Public Property BackgroundImageWhenPressed() As Image
        Get
            Return m_BackgroundImageWhenPressed
        End Get
        Set(ByVal Value As Image)
            m_BackgroundImageWhenPressed = Value
        End Set
    End Property

    ''' <summary>
    ''' Shown while pushed and not selected. While pushed and selected, ImageSelectedPressed is used
    ''' instead, and if that is Nothing, Image is used rather than this one.
    ''' </summary>
    Public Property ImagePressed() As Image
        Get
            Return m_ImagePressed
        End Get
        Set(ByVal Value As Image)
            If Not Value Is m_ImagePressed Then
                m_ImagePressed = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shown while selected and not pushed; never used while pushed.
    ''' </summary>
    Public Property ImageSelected() As Image
        Get
            Return m_ImageSelected
        End Get
        Set(ByVal Value As Image)
            If Not Value Is m_ImageSelected Then
                m_ImageSelected = Value
                Me.Invalidate()
            End If
        End Set
    End Property


    Public Property ImageSelectedPressed() As Image
        Get
            Return m_ImageSelectedPressed
        End Get
        Set(ByVal Value As Image)
            If Not Value Is m_ImageSelectedPressed Then
                m_ImageSelectedPressed = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Takes priority over every other state while Enabled is False; OnEnabledChanged repaints so
    ''' the swap happens at once.
    ''' </summary>
    Public Property ImageDisabled() As Image
        Get
            Return m_ImageDisabled
        End Get
        Set(ByVal Value As Image)
            If Not Value Is m_ImageDisabled Then
                m_ImageDisabled = Value
                Me.Invalidate()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Only the caller sets this; nothing in the mouse handling changes it, so it acts as a lasting
    ''' toggle beside the passing pushed look.
    ''' </summary>
    Public Property SelectedState() As Boolean
        Get
            Return m_SelectedState
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = m_SelectedState Then
                m_SelectedState = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Property ImagePressedOffsetX() As Integer
        Get
            Return m_ImagePressedOffsetX
        End Get
        Set(ByVal Value As Integer)
            If Not Value = m_ImagePressedOffsetX Then
                m_ImagePressedOffsetX = Value
                Me.Invalidate()
            End If
        End Set
    End Property


    Public Property ImagePressedOffsetY() As Integer
        Get
            Return m_ImagePressedOffsetY
        End Get
        Set(ByVal Value As Integer)
            If Not Value = m_ImagePressedOffsetY Then
                m_ImagePressedOffsetY = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Property ImageAlign() As ImageAlignment
        Get
            Return m_ImageAlign
        End Get
        Set(ByVal Value As ImageAlignment)
            If Not Value = m_ImageAlign Then
                m_ImageAlign = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Property IconAlign() As IconAlignment
        Get
            Return m_IconAlign
        End Get
        Set(ByVal Value As IconAlignment)
            If Not Value = m_IconAlign Then
                m_IconAlign = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pixels of exactly this colour in the state image are drawn transparent. The default
    ''' Color.Empty compares equal to Nothing, which leaves the colour key off.
    ''' </summary>
    Public Property ImageTransparentColor() As Color
        Get
            Return m_ImageTransparentColor
        End Get
        Set(ByVal Value As Color)
            If Not Value = m_ImageTransparentColor Then
                m_ImageTransparentColor = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Property TextAlign() As TextAlignment
        Get
            Return m_TextAlign
        End Get
        Set(ByVal Value As TextAlignment)
            If Not Value = m_TextAlign Then
                m_TextAlign = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Added to the inset on the edges the text is aligned to. Example: TopLeft with a margin of 4
    ''' draws the text at (6, 6).
    ''' </summary>
    Public Property TextMargin() As Integer
        Get
            Return m_TextMargin
        End Get
        Set(ByVal Value As Integer)
            If Not Value = m_TextMargin Then
                m_TextMargin = Value
                Me.Invalidate()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Setting any one of Outline, OutlineWhenPressed or OutlineWhenSelected turns on the border;
    ''' OnPaint then picks the colour and width from the current state.
    ''' </summary>
    Public Property Outline() As Boolean
        Get
            Return m_Outline
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = m_Outline Then
                m_Outline = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Property OutlineColor() As Color
        Get
            Return m_OutlineColor
        End Get
        Set(ByVal Value As Color)
            If Not Value = m_OutlineColor Then
                m_OutlineColor = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Property OutlineWidth() As Integer
        Get
            Return m_OutlineWidth
        End Get
        Set(ByVal Value As Integer)
            If Not Value = m_OutlineWidth Then
                m_OutlineWidth = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Property OutlineWhenSelected() As Boolean
        Get
            Return m_OutlineWhenSelected
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = m_OutlineWhenSelected Then
                m_OutlineWhenSelected = Value
                Me.Invalidate()
            End If
        End Set
    End Property
    Public Property OutlineColorWhenSelected() As Color
        Get
            Return m_OutlineColorWhenSelected
        End Get
        Set(ByVal Value As Color)
            If Not Value = m_OutlineColorWhenSelected Then
                m_OutlineColorWhenSelected = Value
                Me.Invalidate()
            End If
        End Set
    End Property


    Public Property OutlineWidthWhenSelected() As Integer
        Get
            Return m_OutlineWidthWhenSelected
        End Get
        Set(ByVal Value As Integer)
            If Not Value = m_OutlineWidthWhenSelected Then
                m_OutlineWidthWhenSelected = Value
                Me.Invalidate()
            End If
        End Set
    End Property


    Public Property OutlineWhenPressed() As Boolean
        Get
            Return m_OutlineWhenPressed
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = m_OutlineWhenPressed Then
                m_OutlineWhenPressed = Value
                Me.Invalidate()
            End If
        End Set
    End Property
    Public Property OutlineColorWhenPressed() As Color
        Get
            Return m_OutlineColorWhenPressed
        End Get
        Set(ByVal Value As Color)
            If Not Value = m_OutlineColorWhenPressed Then
                m_OutlineColorWhenPressed = Value
                Me.Invalidate()
            End If
        End Set
    End Property


    Public Property OutlineWidthWhenPressed() As Integer
        Get
            Return m_OutlineWidthWhenPressed
        End Get
        Set(ByVal Value As Integer)
            If Not Value = m_OutlineWidthWhenPressed Then
                m_OutlineWidthWhenPressed = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Left Empty (the default), the selected background stays BackColor; while pushed,
    ''' BackColorWhenPushed takes priority if it is set.
    ''' </summary>
    Public Property BackColorWhenSelected() As Color
        Get
            Return m_BackColorWhenSelected
        End Get
        Set(ByVal Value As Color)
            If Not Value = m_BackColorWhenSelected Then
                m_BackColorWhenSelected = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Property BackColorWhenPushed() As Color
        Get
            Return m_BackColorWhenPushed
        End Get
        Set(ByVal Value As Color)
            If Not Value = m_BackColorWhenPushed Then
                m_BackColorWhenPushed = Value
                Me.Invalidate()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Stores the colour without repainting; it is read into a brush at the start of each paint.
    ''' </summary>
    Public Property ForeColorWhenSelected() As Color
        Get
            Return m_ForeColorWhenSelected
        End Get
        Set(ByVal Value As Color)
            m_ForeColorWhenSelected = Value
        End Set
    End Property

    Public Property ForeColorWhenPushed() As Color
        Get
            Return m_ForeColorWhenPushed
        End Get
        Set(ByVal Value As Color)
            m_ForeColorWhenPushed = Value
        End Set
    End Property


    ''' <summary>
    ''' Paint copies only this font's name, size and style into a new Font and disposes that copy,
    ''' so the caller keeps ownership of the stored Font.
    ''' </summary>
    Public Property FontWhenSelected() As Font
        Get
            Return m_FontWhenSelected
        End Get
        Set(ByVal Value As Font)
            m_FontWhenSelected = Value
        End Set
    End Property


    ''' <summary>
    ''' A plain flag set by the caller. When it is on and no outline flag is set, paint draws a
    ''' dashed black border so the otherwise borderless control stays visible.
    ''' </summary>
    Public Property DesignMode() As Boolean
        Get
            Return m_DesignMode
        End Get
        Set(ByVal Value As Boolean)
            m_DesignMode = Value
        End Set
    End Property


#End Region

#Region " Properties - Read Only "

    Public ReadOnly Property Handled() As Boolean
        Get
            Handled = False
        End Get
    End Property


#End Region

#Region " Public Functions "

    Sub b()

    End Sub

#End Region

#Region " Event OnPaint "

    ''' <summary>
    ''' Builds the whole face in m_bmpOffscreen and copies it to the screen once, so the layers
    ''' never appear one by one. Every brush, pen, font and bitmap created here is disposed at the
    ''' end.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal pe As System.Windows.Forms.PaintEventArgs)

        Dim fImage As Image = Nothing
        Dim fLinkedImage As Image = Nothing

        Dim ix As Integer = Nothing
        Dim iy As Integer = Nothing
        Dim dRatio As Double = Nothing

        Dim drawX As Integer = Nothing
        Dim drawY As Integer = Nothing

        ' Created and disposed in each paint, so a colour key set in one paint doesn't carry over
        ' to the next.
        Dim iaAttributes As New System.Drawing.Imaging.ImageAttributes
        Dim drawRect As Rectangle

        'get graphic context...
        Dim grfx As Graphics = pe.Graphics

        'create the text brushes...
        Dim fore As New SolidBrush(Me.ForeColor)
        ' All three text brushes are made up front. A brush for an unset colour is never drawn
        ' with, because the text colour cases skip colours equal to Nothing.
        Dim foreSelected As New SolidBrush(Me.ForeColorWhenSelected)
        Dim forePush As New SolidBrush(m_ForeColorWhenPushed)
        Dim fntText As Font = Nothing
        Dim iTextX As Integer = 0
        Dim iTextY As Integer = 0
        Dim iTextWidth As Integer = 0
        Dim iTextHeight As Integer = 0
        Dim dimTextMetrics As System.Drawing.SizeF
        Dim pnLocalOutline As System.Drawing.Pen = Nothing

        ' Paired with ResumeLayout at the end of the method; an exception between the two would
        ' leave layout suspended.
        Me.SuspendLayout()

        'pick the image for the current state...
        Select Case True
            ' Select Case True runs the first case whose condition is True, so the order of cases
            ' sets the priority: disabled first, then not pushed, then pushed.
            Case Not Me.Enabled
                Select Case True
                    Case Not ImageDisabled Is Nothing
                        fImage = ImageDisabled
                    Case Else
                        fImage = Me.Image
                End Select
            Case Not bPushed
                Select Case True
                    ' A selected button without ImageSelected shows Image.
                    Case Not ImageSelected Is Nothing And SelectedState = True
                        fImage = ImageSelected
                    Case Else
                        fImage = Me.Image
                End Select
            Case bPushed
                Select Case True
                    ' Pressed and selected are checked together, so a pushed, selected button
                    ' without ImageSelectedPressed falls back to Image, not to ImageSelected or
                    ' ImagePressed.
                    Case Not ImagePressed Is Nothing And SelectedState = False
                        fImage = ImagePressed
                    Case Not ImageSelectedPressed Is Nothing And SelectedState = True
                        fImage = ImageSelectedPressed
                    Case Else
                        fImage = Me.Image
                End Select
        End Select
        ' A new bitmap the size of the control is made on every paint; a control with zero width
        ' or height makes this constructor throw.
        m_bmpOffscreen = New Bitmap(Me.Width, Me.Height)
        Dim fGraphics As Graphics = Graphics.FromImage(m_bmpOffscreen)

        'clear the background with the colour for the current state...
        Select Case True
            ' The pushed colour takes priority over the selected colour; each is skipped while it
            ' equals Color.Empty, the Nothing value of a Color.
            Case bPushed And BackColorWhenPushed <> Nothing
                fGraphics.Clear(BackColorWhenPushed)
            Case SelectedState And BackColorWhenSelected <> Nothing
                fGraphics.Clear(BackColorWhenSelected)
            Case Else
                fGraphics.Clear(Me.BackColor)
        End Select

        'draw linked pic..
        If Not LinkedControl Is Nothing AndAlso Not LinkedControl.Image Is Nothing Then
            fLinkedImage = LinkedControl.Image
            'where the picture box shows its image, in the picture box's own coordinates...
            Select Case LinkedControl.SizeMode
                ' Normal and AutoSize place the image at natural size at the box's top left. In
                ' every mode the whole source image is mapped and only the destination rectangle
                ' changes.
                Case PictureBoxSizeMode.AutoSize, PictureBoxSizeMode.Normal
                    drawRect = New Rectangle(0, 0, fLinkedImage.Width, fLinkedImage.Height)
                Case PictureBoxSizeMode.CenterImage
                    ' Integer division keeps the position whole, and an image larger than the box
                    ' gets negative coordinates, so it is centred and cropped. Example: a box 100
                    ' wide and an image 61 wide give (100 - 61) \ 2 = 19.
                    drawRect = New Rectangle((LinkedControl.Width - fLinkedImage.Width) \ 2, (LinkedControl.Height - fLinkedImage.Height) \ 2, fLinkedImage.Width, fLinkedImage.Height)
                Case PictureBoxSizeMode.StretchImage
                    drawRect = New Rectangle(0, 0, LinkedControl.Width, LinkedControl.Height)
                Case PictureBoxSizeMode.Zoom
                    ' Zoom scales by the smaller of the two ratios, so the whole image fits the
                    ' box with its shape kept, then centres it. Example: a 200x100 box and a
                    ' 400x100 image give ratios 0.5 and 1, so 0.5, for a 200x50 image at (0, 25).
                    dRatio = Math.Min(LinkedControl.Width / fLinkedImage.Width, LinkedControl.Height / fLinkedImage.Height)
                    drawRect.Size = New Size(fLinkedImage.Width * dRatio, fLinkedImage.Height * dRatio)
                    drawRect.Location = New Point((LinkedControl.Width - drawRect.Width) \ 2, (LinkedControl.Height - drawRect.Height) \ 2)
            End Select
            ' The image is moved by the picture box's position minus this control's, so the
            ' part of the linked image lying under the button shows through. Left and Top are
            ' relative to each control's parent, so the two only line up when they share one.
            ' Example: a button at Left 50 over a picture box at Left 20 in Normal mode shows
            ' the image from x 30. The colour key is set later, so it never applies to this
            ' image.
            drawRect.Offset(LinkedControl.Left - Me.Left, LinkedControl.Top - Me.Top)
            fGraphics.DrawImage(fLinkedImage, drawRect, 0, 0, fLinkedImage.Width, fLinkedImage.Height, Drawing.GraphicsUnit.Pixel, iaAttributes)

        End If

        ' The offsets apply only while pushed. They shift the image, icon and text but not the
        ' background, linked image or outline, so the content moves while the frame stays put.
        Select Case bPushed
            Case False
                drawX = 0
                drawY = 0
            Case True
                drawX = Me.ImagePressedOffsetX
                drawY = Me.ImagePressedOffsetY
        End Select

        If fImage Is Nothing = False Then

            ' These sizes are held as Object, so the arithmetic below is late-bound. Subtracting
            ' two Integers stays Integer, / gives a Double, and assigning a Double to an Integer
            ' rounds to the nearest whole number, with halves going to the even one.
            Dim aoth As Object = Me.Height
            Dim aotw As Object = Me.Width
            Dim aoih As Object = fImage.Height
            Dim aoiw As Object = fImage.Width
            Dim oImageXOffsets As Object = Me.m_ImageMarginRight + Me.m_ImageMarginLeft
            Dim oImageYOffsets As Object = Me.m_ImageMarginBottom + Me.m_ImageMarginTop

            Select Case Me.ImageAlign
                Case ImageAlignment.TopLeft
                    ' Left and top placements sit 1 pixel in, right placements 2 pixels in, and
                    ' bottom placements flush with the edge.
                    ix = 1
                    iy = 1
                Case ImageAlignment.TopCentre
                    ' Example: a 100-wide control and a 51-wide image give 49 / 2 = 24.5, rounded
                    ' to 24; a 102-wide control gives 25.5, rounded to 26.
                    ix = (aotw - aoiw) / 2
                    iy = 1
                Case ImageAlignment.TopRight
                    ix = aotw - aoiw - 2
                    iy = 1
                Case ImageAlignment.MiddleLeft
                    ix = 1
                    iy = (aoth - aoih) / 2
                Case ImageAlignment.MiddleCentre
                    ix = (aotw - aoiw) / 2
                    iy = (aoth - aoih) / 2
                Case ImageAlignment.MiddleRight
                    ix = aotw - aoiw - 2
                    iy = (aoth - aoih) / 2
                Case ImageAlignment.BottomLeft
                    ix = 1
                    iy = aoth - aoih
                Case ImageAlignment.BottomCentre
                    ix = (aotw - aoiw) / 2
                    iy = aoth - aoih
                Case ImageAlignment.BottomRight
                    ix = aotw - aoiw - 2
                    iy = aoth - aoih
                Case ImageAlignment.Stretch
                    ' Stretch maps the whole image onto the whole control, ignoring its shape and
                    ' the margins. The pushed offset still moves it, so while pressed its right
                    ' and bottom edges run past the bitmap.
                    ix = 0
                    iy = 0
                    aoiw = aotw
                    aoih = aoth
                Case ImageAlignment.Fit
                    ' Fit measures against the space inside the margins. Example: a 120x70 control
                    ' with margins of 10 on every side leaves 100x50.
                    aotw = Me.Width - oImageXOffsets
                    aoth = Me.Height - oImageYOffsets
                    aoih = fImage.Height
                    aoiw = fImage.Width
                    ' Only images larger than the space are scaled; a smaller one keeps its size
                    ' and is simply centred.
                    If aoih > aoth Or aoiw > aotw Then
                        ' Height over width, used so the scaled image keeps its shape. Example: a
                        ' 400x100 image gives 0.25.
                        dRatio = aoih / aoiw
                        Select Case True
                            Case aoih > aoth And aoiw > aotw
                                Select Case True
                                    ' When both sides overflow, the side that overflows most
                                    ' sets the scale, so the other side fits too.
                                    Case dRatio < aoth / aotw
                                        ' Example: in 100x50 space (ratio 0.5), a 400x100 image
                                        ' (0.25) is the relatively wider one, so its width becomes
                                        ' 100 and its height 100 x 0.25 = 25.
                                        aoiw = aotw
                                        aoih = aoiw * dRatio
                                    Case dRatio > aoth / aotw
                                        ' Example: a 100x400 image (4.0) in the same space is the
                                        ' relatively taller one, so its height becomes 50 and its
                                        ' width 50 / 4 = 12.5, which the Rectangle rounds to 12.
                                        aoih = aoth
                                        aoiw = aoih / dRatio
                                    ' With an image of the space's shape both sides are
                                    ' filled.
                                    Case Else
                                        aoiw = aotw
                                        aoih = aoth
                                End Select
                            ' Only the height overflows, so the height is clamped to the space and
                            ' the width follows the ratio. Example: an 80x200 image (2.5) in
                            ' 100x50 space becomes 20x50.
                            Case fImage.Height > aoth
                                aoih = aoth
                                aoiw = aoih / dRatio
                            ' Only the width overflows. Example: a 200x40 image (0.2) in 100x50
                            ' space becomes 100x20.
                            Case fImage.Width > aotw
                                aoiw = aotw
                                aoih = aoiw * dRatio
                        End Select
                    End If
                    ' Centres within the space inside the margins; the left and top margins are
                    ' added when the rectangle is built. Example: 100x25 in 100x50 gives (0,
                    ' 12.5), rounded to 12.
                    ix = (aotw - aoiw) / 2
                    iy = (aoth - aoih) / 2
            End Select

            'Images will be fit into the remaining space in the margins
            If ImageAlign = ImageAlignment.Fit Then
                ' Continuing the example: with margins of 10 and the button not pushed, the image
                ' lands at (10, 22) with size 100x25.
                drawRect = New Rectangle(ix + drawX + m_ImageMarginLeft, iy + drawY + m_ImageMarginTop, aoiw, aoih)
            Else
                drawRect = New Rectangle(ix + drawX, iy + drawY, aoiw, aoih)
            End If

            ' The same colour is passed as both the low and the high bound, so only that exact
            ' colour becomes transparent.
            If ImageTransparentColor <> Nothing Then
                iaAttributes.SetColorKey(ImageTransparentColor, ImageTransparentColor)
            End If
            ' The whole source image, in pixels, is mapped onto drawRect, so the rectangle's size
            ' alone decides the scaling.
            fGraphics.DrawImage(fImage, drawRect, 0, 0, fImage.Width, fImage.Height, Drawing.GraphicsUnit.Pixel, iaAttributes)

        End If

        'icon
        If Not Icon Is Nothing Then
            ' Icon placement repeats the image grid, overwriting ix and iy. Example: a 32x32 icon
            ' at MiddleCentre in a 100x40 control goes to (34, 4), plus the pushed offset.
            Dim aoth As Object = Me.Height
            Dim aotw As Object = Me.Width
            Dim aoih As Object = Icon.Height
            Dim aoiw As Object = Icon.Width

            Select Case Me.IconAlign
                Case IconAlignment.TopLeft
                    ix = 1
                    iy = 1
                Case IconAlignment.TopCentre
                    ix = (aotw - aoiw) / 2
                    iy = 1
                Case IconAlignment.TopRight
                    ix = aotw - aoiw - 2
                    iy = 1
                Case IconAlignment.MiddleLeft
                    ix = 1
                    iy = (aoth - aoih) / 2
                Case IconAlignment.MiddleCentre
                    ix = (aotw - aoiw) / 2
                    iy = (aoth - aoih) / 2
                Case IconAlignment.MiddleRight
                    ix = aotw - aoiw - 2
                    iy = (aoth - aoih) / 2
                Case IconAlignment.BottomLeft
                    ix = 1
                    iy = aoth - aoih
                Case IconAlignment.BottomCentre
                    ix = (aotw - aoiw) / 2
                    iy = aoth - aoih
                Case IconAlignment.BottomRight
                    ix = aotw - aoiw - 2
                    iy = aoth - aoih
            End Select
            ' DrawIcon draws at the icon's own size; no colour key is applied and the margins are
            ' ignored.
            fGraphics.DrawIcon(Icon, ix + drawX, iy + drawY)
        End If

        'draw outline...
        If Outline Or OutlineWhenPressed Or OutlineWhenSelected Then
            Select Case True
                ' The pressed outline takes priority over the selected one; when neither
                ' state-specific outline applies, the standard colour and width are used.
                Case bPushed And OutlineWhenPressed
                    pnLocalOutline = New Pen(OutlineColorWhenPressed, m_OutlineWidthWhenPressed)
                Case SelectedState And OutlineWhenSelected
                    pnLocalOutline = New Pen(OutlineColorWhenSelected, m_OutlineWidthWhenSelected)
                Case Else
                    pnLocalOutline = New Pen(OutlineColor, OutlineWidth)
            End Select

            ' One pixel less than the size, because DrawRectangle covers width + 1 by height + 1
            ' pixels; without this the right and bottom lines would fall outside the bitmap.
            drawRect = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
            fGraphics.DrawRectangle(pnLocalOutline, drawRect)
        Else
            If m_DesignMode = True Then
                pnLocalOutline = New Pen(Color.Black, 1)
                pnLocalOutline.DashStyle = Drawing2D.DashStyle.Dash
                fGraphics.DrawRectangle(pnLocalOutline, 0, 0, Me.Width - 1, Me.Height - 1)
            End If

        End If
        'draw text...
        If Me.Text <> "" Then
            Select Case True
                Case SelectedState And FontWhenSelected Is Nothing = False
                    ' A new Font is built from the selected font's name, size and style so it can
                    ' be disposed at the end of paint without touching the caller's Font.
                    fntText = New Font(FontWhenSelected.Name, FontWhenSelected.Size, FontWhenSelected.Style)
                Case Else
                    fntText = New Font(Me.Font.Name, Me.Font.Size, Me.Font.Style)
            End Select
            ' Measured on the screen Graphics but drawn on the bitmap's. The SizeF is rounded to
            ' whole pixels, with halves going to even.
            dimTextMetrics = grfx.MeasureString(Me.Text, fntText)
            iTextWidth = dimTextMetrics.Width
            iTextHeight = dimTextMetrics.Height

            Select Case Me.TextAlign
                Case TextAlignment.TopLeft
                    ' Edge positions sit 2 pixels plus TextMargin from the left or top, and 5
                    ' pixels plus TextMargin plus the text size from the right or bottom. Example:
                    ' a 100-wide control, 40-wide text and a margin of 0 give TopRight x = 95 - 40
                    ' = 55.
                    iTextX = 2 + TextMargin
                    iTextY = 2 + TextMargin
                Case TextAlignment.TopCentre
                    ' Centred axes ignore TextMargin. Example: a control 100 wide and text 41 wide
                    ' give 50 - 20.5 = 29.5, rounded to 30.
                    iTextX = (Me.Width / 2) - (iTextWidth / 2)
                    iTextY = 2 + TextMargin
                Case TextAlignment.TopRight
                    iTextX = (Me.Width - 2 - 3) - TextMargin - iTextWidth
                    iTextY = 2 + TextMargin
                Case TextAlignment.MiddleLeft
                    iTextX = 2 + TextMargin
                    iTextY = (Me.Height / 2) - (iTextHeight / 2)
                Case TextAlignment.MiddleCentre
                    iTextX = (Me.Width / 2) - (iTextWidth / 2)
                    iTextY = (Me.Height / 2) - (iTextHeight / 2)
                Case TextAlignment.MiddleRight
                    iTextX = (Me.Width - 2 - 3) - TextMargin - iTextWidth
                    iTextY = (Me.Height / 2) - (iTextHeight / 2)
                Case TextAlignment.BottomLeft
                    iTextX = 2 + TextMargin
                    iTextY = (Me.Height - 2 - 3) - TextMargin - iTextHeight
                Case TextAlignment.BottomCentre
                    iTextX = (Me.Width / 2) - (iTextWidth / 2)
                    iTextY = (Me.Height - 2 - 3) - TextMargin - iTextHeight
                Case TextAlignment.BottomRight
                    iTextX = (Me.Width - 2 - 3) - TextMargin - iTextWidth
                    iTextY = (Me.Height - 2 - 3) - TextMargin - iTextHeight
            End Select

            ' Text is drawn last, so it lies over the image, icon and outline. While pushed it
            ' takes ForeColorWhenPushed, while selected ForeColorWhenSelected, otherwise
            ' ForeColor. A colour left unset falls through to the next case.
            Select Case True
                Case bPushed And ForeColorWhenPushed <> Nothing
                    fGraphics.DrawString(Me.Text, fntText, forePush, iTextX + drawX, iTextY + drawY)
                Case Not SelectedState Or ForeColorWhenSelected = Nothing
                    fGraphics.DrawString(Me.Text, fntText, fore, iTextX + drawX, iTextY + drawY)
                Case Else
                    fGraphics.DrawString(Me.Text, fntText, foreSelected, iTextX + drawX, iTextY + drawY)
            End Select
        End If

        ' The finished bitmap is copied in one call; because OnPaintBackground does nothing, this
        ' is the only write to the control's surface.
        pe.Graphics.DrawImage(m_bmpOffscreen, 0, 0)
        ' Everything created in this paint is released here. m_bmpOffscreen is disposed too, so
        ' between paints the field holds a disposed bitmap and must not be used outside OnPaint.
        fGraphics.Dispose()
        m_bmpOffscreen.Dispose()
        fore.Dispose()
        foreSelected.Dispose()
        forePush.Dispose()
        iaAttributes.Dispose()
        If Not fntText Is Nothing Then fntText.Dispose()
        If Not pnLocalOutline Is Nothing Then pnLocalOutline.Dispose()

        Me.ResumeLayout()

    End Sub
#End Region

#Region " OnMouseEvents "

    ''' <summary>
    ''' Gives the button the pushed look and moves keyboard focus to it. MyBase.OnMouseDown isn't
    ''' called, so this control's MouseDown event isn't raised from here.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        bPushed = True
        Me.Focus()
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Clears the pushed look; MyBase.OnMouseUp isn't called either.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        bPushed = False
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Left empty so Windows Forms doesn't erase the surface before OnPaint, which clears its own
    ''' bitmap instead; this avoids a flash of background between the two.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        ' Reuses OnMouseDown, so entering the control gives it the pushed look at once and also
        ' takes focus; OnMouseDown never reads e, so Nothing is passed.
        OnMouseDown(Nothing)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        ' Leaving the control clears the pushed look through OnMouseUp.
        OnMouseUp(Nothing)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        'determine if we are over the object...
        Select Case True
            ' The pushed look follows the pointer: inside the bounds, edges included, it is set,
            ' and outside it is cleared. Points outside arrive while the mouse is captured, such
            ' as when dragging off after a press. Every move repaints.
            Case e.X >= 0 And e.X <= Me.Width And e.Y >= 0 And e.Y <= Me.Height
                bPushed = True
                Me.Invalidate()
            Case Else
                bPushed = False
                Me.Invalidate()
        End Select
    End Sub
#End Region

    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        ' The base call comes first so EnabledChanged subscribers run, then the repaint switches
        ' to or from ImageDisabled.
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub


End Class
