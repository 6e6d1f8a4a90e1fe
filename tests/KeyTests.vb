''' <summary>
''' Tests that pad buttons, keyboard keys and clicks on the screen picture reach the instrument as
''' BASe:KEYpress codes. It also tests that Ctrl+Up and Ctrl+Down step the refresh rate within 1 to
''' 5, and that resizing switches pad layouts. Each sending test opens a connected window and polls
''' Received until the expected number of codes has arrived.
''' </summary>
Public Class KeyTests
    <Fact>
    Sub PadKeysSendPressThenRelease()
        Reset()
        Dim rat = OpenRat()
        Press(rat.bttn1)
        Assert.True(Pump(Function() Received.Length = 2))
        ' One press sends two codes: 49 on mouse down and 57 on mouse up.
        Assert.Equal({49, 57}, Received)
        CloseRat(rat)
    End Sub

    <Fact>
    Sub KeyboardKeysSendTheirReleaseCodes()
        Reset()
        Dim rat = OpenRat()
        For Each key In {Keys.NumPad0, Keys.Up, Keys.Escape, Keys.ShiftKey, Keys.Back, Keys.Subtract, Keys.Enter, Keys.D, Keys.D Or Keys.Control Or Keys.Shift}
            Raise(rat, "OnKeyUp", New KeyEventArgs(key))
        Next
        Assert.True(Pump(Function() Received.Length = 8))
        ' Nine keys yield eight codes, so one of the keys sends nothing.
        Assert.Equal({56, 14, 8, 43, 46, 45, 59, 160}, Received)
        CloseRat(rat)
    End Sub

    <Fact>
    Sub ClicksOnTheScreenPressMenuAndSoftKeys()
        Reset()
        Dim rat = OpenRat()
        Dim screen = rat.pbUnitScreen
        ' Scales instrument coordinates on the 800 x 600 screen to the picture box. On a box 400
        ' pixels wide, x 730 becomes 365.
        Dim click = Sub(x As Integer, y As Integer) Press(screen, x * screen.ClientSize.Width \ 800, y * screen.ClientSize.Height \ 600)
        click(80, 585)
        click(730, 60)
        ' 158 falls in the gap between the first two menu boxes, which start at x 4 and x 164.
        ' Like (400, 300), it sends no code.
        click(158, 585)
        click(400, 300)
        Assert.True(Pump(Function() Received.Length = 4))
        Assert.Equal({HARD_KEY_1_DOWN, HARD_KEY_1_UP, SOFT_KEY_1_DOWN, SOFT_KEY_1_UP}, Received)
        ' The second check, after 0.5 s, proves that no late code follows.
        Pump(Function() False, 0.5)
        Assert.Equal({HARD_KEY_1_DOWN, HARD_KEY_1_UP, SOFT_KEY_1_DOWN, SOFT_KEY_1_UP}, Received)
        CloseRat(rat)
    End Sub

    <Fact>
    Sub CtrlUpAndDownKeepTheRefreshIntervalWithinOneToFive()
        Dim rat As New frmRAT
        RATRate = 5
        ' Ctrl+Down raises the rate and Ctrl+Up lowers it. From 5, Down stays at 5; five presses
        ' of Up go 4, 3, 2, 1 and then stay at 1.
        Raise(rat, "OnKeyDown", New KeyEventArgs(Keys.Down Or Keys.Control))
        Assert.Equal(5, RATRate)
        For i = 1 To 5
            Raise(rat, "OnKeyDown", New KeyEventArgs(Keys.Up Or Keys.Control))
        Next
        Assert.Equal(1, RATRate)
        Raise(rat, "OnKeyDown", New KeyEventArgs(Keys.Down Or Keys.Control))
        Assert.Equal(2, RATRate)
        rat.Dispose()
    End Sub

    <Fact>
    Sub ResizingSwitchesBetweenTheStandardAndTheSmallPad()
        Dim rat As New frmRAT
        rat.ClientSize = New Size(885, 600)
        ' A client height of 600 gives the standard pad; a height of 400 gives the small one.
        Assert.Equal(186, rat.Panel1.Width)
        Assert.Equal(46, rat.bttn1.Width)
        rat.ClientSize = New Size(885, 400)
        Assert.Equal(156, rat.Panel1.Width)
        Assert.Equal(32, rat.bttn1.Width)
        rat.Dispose()
    End Sub
End Class
