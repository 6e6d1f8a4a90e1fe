Namespace AButton
    ''' <summary>
    ''' A key of the pad: paints itself in AButtonBackcolor with AButtonText in AButtonForecolor and
    ''' AButtonFont, and raises AButtonClick unless the click comes within DebounceTime ms of the last.
    ''' </summary>
    Public Class EButton
        Inherits Control
        ''' <summary>
        ''' Starts as the shared default font. AButtonFont replaces it, and OnPaint draws with mFont
        ''' instead of the control's Font property.
        ''' </summary>
        Private mFont As Font = DefaultFont
        ''' <summary>
        ''' Date.MinValue makes the first click always pass the debounce check, because centuries of
        ''' milliseconds exceed any Integer DebounceTime.
        ''' </summary>
        Private LastClick As Date = Date.MinValue
        Public Property DebounceTime As Integer
        Public Event AButtonClick()

        ''' <summary>
        ''' Passes through to BackColor, which OnPaintBackground fills behind the border. The tests
        ''' read it to tell LightGreen (on) from DarkGreen (off).
        ''' </summary>
        Public Property AButtonBackcolor As Color
            Get
                Return BackColor
            End Get
            Set(value As Color)
                BackColor = value
            End Set
        End Property
        Public Property AButtonForecolor As Color
            Get
                Return ForeColor
            End Get
            Set(value As Color)
                ForeColor = value
            End Set
        End Property
        ''' <summary>
        ''' Passes through to Text, which is what OnPaint draws.
        ''' </summary>
        Public Property AButtonText As String
            Get
                Return Text
            End Get
            Set(value As String)
                Text = value
            End Set
        End Property
        Public Property AButtonFont As Font
            Get
                Return mFont
            End Get
            Set(value As Font)
                mFont = value
                ' mFont is not the control's Font, so changing it triggers no repaint by itself.
                ' Without this call the new font would appear only at the next unrelated repaint.
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' MyBase.OnClick runs first, so Click handlers see every click and only AButtonClick is
        ''' debounced.
        ''' </summary>
        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            ' The window is measured from the last accepted click, not the last click. With
            ' DebounceTime 300 and clicks at 0, 200 and 350 ms, the click at 0 raises the event,
            ' 200 is dropped, and 350 raises it.
            If (Now - LastClick).TotalMilliseconds < DebounceTime Then Exit Sub
            LastClick = Now
            RaiseEvent AButtonClick()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' A raised 3D border is drawn around the whole client area. The text is then centred
            ' both ways over it.
            ControlPaint.DrawBorder3D(e.Graphics, ClientRectangle, Border3DStyle.Raised)
            TextRenderer.DrawText(e.Graphics, Text, mFont, ClientRectangle, ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End Sub
    End Class

    ''' <summary>
    ''' The knob: turning the mouse wheel up raises TwiddleUp, down TwiddleDown.
    ''' </summary>
    Public Class Twiddle
        Inherits Control
        ''' <summary>
        ''' Both events are raised from OnMouseWheel.
        ''' </summary>
        Public Event TwiddleUp()
        Public Event TwiddleDown()

        ''' <summary>
        ''' The same pass-through to BackColor as EButton's property of the same name.
        ''' </summary>
        Public Property AButtonBackcolor As Color
            Get
                Return BackColor
            End Get
            Set(value As Color)
                BackColor = value
            End Set
        End Property

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            ' Only the sign of Delta counts. A message with Delta 240 raises TwiddleUp once, and a
            ' Delta of 0 raises neither event.
            If e.Delta > 0 Then RaiseEvent TwiddleUp()
            If e.Delta < 0 Then RaiseEvent TwiddleDown()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' Antialiasing smooths the knob's rim. The ellipse leaves a 1-pixel margin at left and
            ' top and a 2-pixel margin at right and bottom; a 40 x 40 control is filled from 1 to
            ' 38.
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            e.Graphics.FillEllipse(SystemBrushes.ControlDarkDark, 1, 1, Width - 3, Height - 3)
        End Sub
    End Class
End Namespace
