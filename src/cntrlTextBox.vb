' Wraps an inner text box in a bordered, padded user control with an optional left icon, and draws
' a grey placeholder over the inner box while it is empty. The nested class subclasses the inner
' box's window so it can repaint the placeholder after every native paint. It also repaints on
' focus, text and mouse events, reading its colour from the owning control's PlaceHolderColor. The
' outer control keeps _Text in step with the inner box and forwards its key and text events. Draw
' sizes the inner box and paints the background and icon, both on load and on every Paint.
Partial Public Class cntrlTextBox
    'Declare clsTextBoxExt named TextBox
    Public Class clsTextBoxExt
        Inherits System.Windows.Forms.NativeWindow

#Region "Variables"
        'Declare parentTextBox as TextBox
        Private WithEvents parentTextBox As TextBox
        'Declare bitmap, graphics, bufferGraphics
        Dim bitmap As Bitmap
        Dim textBoxGraphics As Graphics
        Dim bufferGraphics As Graphics
        ''' <summary>
        ''' Placeholder string drawn by CustomPaint; PlaceHolder sets it and repaints straight away,
        ''' so a change shows without waiting for a paint message.
        ''' </summary>
        Private _PlaceHolder As String = ""

#End Region

#Region "Properties"
        'Declare _PlaceHolder as string PlaceHolder
        Public Property PlaceHolder As String
            Get
                Return _PlaceHolder
            End Get
            Set(ByVal value As String)
                _PlaceHolder = value
                CustomPaint()
            End Set
        End Property
#End Region

#Region "Procedures"
        Protected Overrides Sub WndProc(ByRef m As Message)
            ' 15 is the value of the Win32 WM_PAINT message.
            Const WM_PAINT As Integer = 15
            Select Case m.Msg
                Case WM_PAINT
                    'When the control is created, the system would invoke the WM_PAINT 
                    'message. If our code call Graphics.FromHwnd() when the handle hasn't been created,
                    'then an ArgumentException would be thrown, so I just simply invoke the Invalidate method
                    'on its parent control to add WM_PAINT to the system message queue.
                    parentTextBox.Invalidate()
                    ' The native paint runs first and CustomPaint second, so the placeholder is
                    ' drawn on top of what the text box has just painted rather than being
                    ' overwritten by it.
                    Call MyBase.WndProc(m)
                    Call CustomPaint()
                Case Else
                    Call MyBase.WndProc(m)
            End Select
        End Sub

        ''' <summary>
        ''' The bitmap and graphics built here are replaced on the next CustomPaint. AssignHandle
        ''' must come last: once it runs, this window's messages pass through WndProc above, and
        ''' that needs parentTextBox to be set.
        ''' </summary>
        Public Sub New(ByVal pTextBox As TextBox, ByVal pGhostText As String)
            'Initialize parentTextBox as pTextBox
            parentTextBox = pTextBox
            _PlaceHolder = pGhostText
            'Initialize bitmap, bufferGraphics and textBoxGraphics
            bitmap = New Bitmap(pTextBox.Width, pTextBox.Height)
            bufferGraphics = Graphics.FromImage(bitmap)
            bufferGraphics.Clip = New Region(pTextBox.ClientRectangle)
            textBoxGraphics = Graphics.FromHwnd(pTextBox.Handle)
            'Assign handle to pTextBox
            AssignHandle(pTextBox.Handle)
        End Sub

        ''' <summary>
        ''' Draws only while the box is empty, so typed text is never covered. The bitmap and
        ''' graphics are rebuilt on every call so they follow the current size and handle, and are
        ''' disposed at its end. The placeholder takes the owning control's PlaceHolderColor.
        ''' </summary>
        Public Sub CustomPaint() Handles parentTextBox.Paint
            ' When the box has text, nothing is drawn, and the native paint alone decides what
            ' shows.
            If (parentTextBox.Text = "") Then
                'Initialize bitmap, bufferGraphics and textBoxGraphics
                bitmap = New Bitmap(parentTextBox.Width, parentTextBox.Height)
                bufferGraphics = Graphics.FromImage(bitmap)
                bufferGraphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                bufferGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                bufferGraphics.CompositingMode = Drawing2D.CompositingMode.SourceOver
                bufferGraphics.SetClip(parentTextBox.ClientRectangle)
                textBoxGraphics = Graphics.FromHwnd(parentTextBox.Handle)
                textBoxGraphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                textBoxGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                textBoxGraphics.CompositingMode = Drawing2D.CompositingMode.SourceOver

                ' The buffer is filled white whatever the text box's BackColor is, and the whole
                ' bitmap is then copied over the client area.
                bufferGraphics.Clear(Color.White)
                'Declare Size of stringSize and measure string
                Dim stringSize As SizeF = textBoxGraphics.MeasureString("TEST", parentTextBox.Font)
                'Draw _PlaceHolder on parentTextBox
                Using tBrush As New SolidBrush(DirectCast(parentTextBox.Parent, cntrlTextBox).PlaceHolderColor)
                    bufferGraphics.DrawString(_PlaceHolder, parentTextBox.Font, tBrush, -1, CSng(parentTextBox.Height / 2 - stringSize.Height / 2))
                End Using
                'Draw image
                textBoxGraphics.DrawImageUnscaled(bitmap, 0, 0)
                textBoxGraphics.Flush()
                bufferGraphics.Flush()
                textBoxGraphics.Dispose()
                bufferGraphics.Dispose()
                bitmap.Dispose()
            End If
        End Sub
#End Region

#Region "Sub"
        ''' <summary>
        ''' Each handler below repaints the placeholder after an event that can make the native
        ''' control redraw over it or change whether the box is empty.
        ''' </summary>
        Private Sub parentTextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles parentTextBox.TextChanged
            Call CustomPaint()
        End Sub

        Private Sub parentTextBox_MouseDown(ByVal sender As Object, ByVal e As EventArgs) Handles parentTextBox.MouseDown
            Call CustomPaint()
        End Sub

        Private Sub parentTextBox_HandleCreated(sender As Object, e As EventArgs) Handles parentTextBox.HandleCreated
            Call CustomPaint()
        End Sub

        Private Sub parentTextBox_LostFocus(sender As Object, e As EventArgs) Handles parentTextBox.LostFocus
            Call CustomPaint()
        End Sub

        Private Sub parentTextBox_Invalidated(sender As Object, e As System.Windows.Forms.InvalidateEventArgs) Handles parentTextBox.Invalidated
            Call CustomPaint()
        End Sub

        Private Sub parentTextBox_Validated(sender As Object, e As EventArgs) Handles parentTextBox.Validated
            Call CustomPaint()
        End Sub

        Private Sub parentTextBox_GotFocus(sender As Object, e As EventArgs) Handles parentTextBox.GotFocus
            CustomPaint()
        End Sub

#End Region
    End Class


#Region "Declarations"
    Public Delegate Sub KeyUpEventHandler(ByVal sender As Object, e As KeyEventArgs)
    Public Event KeyUp As KeyUpEventHandler
    Public Delegate Sub TextHasChangedEventHandler()
    Public Event TextHasChanged As TextHasChangedEventHandler

#End Region


#Region "Properties"
    ''' <summary>
    ''' Stores the text locally and passes it to the window extender, whose setter repaints at once.
    ''' </summary>
    Public Shadows Property PlaceHolder As String
        Get
            Return _PlaceHolder
        End Get
        Set(ByVal value As String)
            _PlaceHolder = value
            TextBox.PlaceHolder = value
        End Set
    End Property

    ''' <summary>
    ''' Reading Text gives "" when the stored text equals the placeholder, so callers never get the
    ''' placeholder back as if it were input.
    ''' </summary>
    Public Overrides Property [Text] As String
        Get
            If _Text = _PlaceHolder Then Return ""
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
            ' Setting TextBox1.Text fires TextBox1_TextChanged, which copies the text back into
            ' _Text and raises TextHasChanged. The direct call after it then writes _Text to
            ' TextBox1 once more.
            TextBox1.Text = value
            cntrlTextBox_TextChanged(Nothing, Nothing)
        End Set
    End Property

    Public Shadows Property [ReadOnly] As Boolean
        Get
            Return _ReadOnly
        End Get
        Set(ByVal value As Boolean)
            _ReadOnly = value
            ' Read-only is done by disabling the inner box, so it also stops the box taking focus
            ' and selection.
            TextBox1.Enabled = Not value
        End Set
    End Property

    Public Shadows Property PasswordChar As String
        Get
            Return _PasswordChar
        End Get
        Set(ByVal value As String)
            _PasswordChar = value
            ' Only the first character of the string is used as the mask character.
            TextBox1.PasswordChar = CChar(value)
        End Set
    End Property
    Public Shadows Property MaxLength As Integer
        Get
            Return TextBox1.MaxLength
        End Get
        Set(ByVal value As Integer)
            TextBox1.MaxLength = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' The extender has to be made after InitializeComponent, because it needs TextBox1 and its
    ''' window handle to exist.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        BorderPen = New Pen(BorderColor)
        DoubleBuffered = True
        TextBox1.ForeColor = Me.ForeColor
        TextBox = New clsTextBoxExt(TextBox1, _PlaceHolder)
        Draw()
    End Sub

    Private Sub cntrlTextBox_Load(sender As Object, e As EventArgs) Handles Me.Load
        IsLoaded = True
        Draw()
    End Sub
    Private Sub cntrlTextBox_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Draw(e.Graphics)
    End Sub
    ''' <summary>
    ''' With no Graphics passed in, Draw makes its own from the control and disposes it at the end.
    ''' A Graphics from a Paint event belongs to the caller and is left alone, which is what
    ''' tCreated tracks.
    ''' </summary>
    Private Sub Draw(Optional g As Graphics = Nothing)
        Dim Rect As New Rectangle
        Dim tCreated As Boolean = g Is Nothing

        If g Is Nothing Then
            g = Me.CreateGraphics()
        End If

        ' Anchoring is turned off while the box is moved and resized, then put back, so that
        ' changing Me.Height does not also stretch TextBox1.
        TextBox1.Anchor = AnchorStyles.None
        TextBox1.Font = Me.Font
        TextBox1.BorderStyle = BorderStyle.None
        TextBox1.Top = BorderSize + InternalPadding
        If Icon Is Nothing Then
            TextBox1.Left = BorderSize + InternalPadding
            TextBox1.Width = Me.Width - (BorderSize * 2) - (InternalPadding * 2)
        Else
            ' Room is left for a square icon as wide as the box is tall. With BorderSize 1,
            ' InternalPadding 4, IconSpacing 10, a box height of 20 and a width of 200, Left =
            ' 1+4+20+10 = 35 and Width = 200-2-8-20-10 = 160.
            TextBox1.Left = (BorderSize) + InternalPadding + TextBox1.Height + IconSpacing
            TextBox1.Width = Me.Width - (BorderSize * 2) - (InternalPadding * 2) - TextBox1.Height - IconSpacing
        End If
        ' The control's height follows the inner box's font height: 20 + 2 + 8 = 30 in the same
        ' example.
        Me.Height = TextBox1.Height + (BorderSize * 2) + (InternalPadding * 2)

        TextBox1.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom

        Rect.X = BorderSize
        Rect.Y = BorderSize
        Rect.Width = Me.Width - BorderSize * 2
        Rect.Height = Me.Height - BorderSize * 2

        ' A grey BackColor is replaced by the system window colour when filling the inside of the
        ' border.
        If Me.BackColor.Equals(Color.Gray) Then
            g.FillRectangle(SystemBrushes.Window, Rect)
        Else
            Using tBrush As New SolidBrush(Me.BackColor)
                g.FillRectangle(tBrush, Rect)
            End Using
        End If

        ' Draw the icon
        If Icon IsNot Nothing Then

            Rect.X = BorderSize + InternalPadding
            Rect.Y = BorderSize + InternalPadding
            ' The icon square is the control height less borders and padding, 30 - 2 - 8 = 20 in
            ' the example, which matches the text box height.
            Rect.Width = Me.Height - (BorderSize * 2) - (InternalPadding * 2)
            Rect.Height = Me.Height - (BorderSize * 2) - (InternalPadding * 2)

            g.DrawImage(Icon, Rect)

        End If
        If tCreated Then g.Dispose()
    End Sub

#Region "Declarations"
#Region "ColorPropertyPage"
    Public BorderColor As Color = Me.BackColor
    Public BorderSize As Integer = 1
    Public Icon As Image
    Public IconSpacing As Integer = 10
    Public InternalPadding As Integer = 4
    ''' <summary>
    ''' Read by the nested extender through the text box's Parent when it draws the placeholder.
    ''' </summary>
    Public PlaceHolderColor As Color = Color.FromArgb(105, 109, 111)
#End Region

    Private BorderPen As Pen
    Private IsLoaded As Boolean = False
    Private TextBox As clsTextBoxExt

#End Region

#Region "Blink"
    ''' <summary>
    ''' The current back colour is saved so the last tick can restore it.
    ''' </summary>
    Public Sub Blink(ByVal pColor As Color)
        BlinkColor = pColor 'What color do you want to blink?
        SavedBackColor = TextBox1.BackColor
        BlinkCount = 0
        timBlink.Start()
    End Sub
    Dim BlinkColor As Color
    Dim SavedBackColor As Color
    Dim BlinkCount As Integer
    Private Sub timBlink_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timBlink.Tick
        ' A trace from BlinkCount 0: ticks one to three set the blink colour, then the saved
        ' colour, then the blink colour again. The fourth tick stops the timer and restores the
        ' saved colour.
        If BlinkCount = 3 Then 'Number of times to flash.
            timBlink.Stop()
            TextBox1.BackColor = SavedBackColor
        Else
            If TextBox1.BackColor.Equals(SavedBackColor) Then
                TextBox1.BackColor = BlinkColor
            Else
                TextBox1.BackColor = SavedBackColor
            End If
            BlinkCount += 1
        End If
    End Sub

#End Region

#Region "Procedures"
    Private _PlaceHolder As String
    Private _Text As String
    Private _ReadOnly As Boolean
    Private _PasswordChar As String

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged
        _Text = TextBox1.Text
        RaiseEvent TextHasChanged()
    End Sub

    ''' <summary>
    ''' Pushes the stored text into the inner box when the control's own TextChanged fires.
    ''' </summary>
    Private Sub cntrlTextBox_TextChanged(sender As Object, e As EventArgs) Handles Me.TextChanged
        TextBox1.Text = _Text
    End Sub

    Private Sub TextBox1_KeyUp(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyUp
        RaiseEvent KeyUp(sender, e)
    End Sub

    Private Sub cntrlTextBox_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        TextBox.CustomPaint()
    End Sub
    Private Sub TextBox1_GotFocus(sender As Object, e As EventArgs) Handles TextBox1.GotFocus
        TextBox.CustomPaint()
    End Sub
    Private Sub TextBox1_Paint(sender As Object, e As PaintEventArgs) Handles TextBox1.Paint
        TextBox.CustomPaint()
    End Sub
    Private Sub TextBox1_Invalidated(sender As Object, e As InvalidateEventArgs) Handles TextBox1.Invalidated
        TextBox.CustomPaint()
    End Sub

    Public Sub CustomPaint()
        TextBox.CustomPaint()
    End Sub
    ''' <summary>
    ''' A second handler for the control's GotFocus, which passes focus on to the inner box so that
    ''' typing goes there.
    ''' </summary>
    Private Sub cntrlTextBox_GotFocus() Handles Me.GotFocus
        TextBox1.Focus()
    End Sub
    Private Sub TextBox1_LostFocus(sender As Object, e As EventArgs) Handles TextBox1.LostFocus
        TextBox.CustomPaint()
    End Sub

    Public Sub [Select](ByVal pStart As Integer, ByVal pLength As Integer)
        TextBox1.Select(pStart, pLength)
    End Sub

#End Region

End Class
