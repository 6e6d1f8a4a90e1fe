''' <summary>
''' Shows a remote view of an instrument's 800 by 600 screen and passes keypad, keyboard and screen
''' clicks to it as SCPI keypress commands. The button, key and mouse handlers only queue a key code
''' through SendKey into a 128-entry ring buffer. ScreenTimer_Tick empties that buffer with
''' SendKeyValues, then asks for the screen, decodes the run-length reply into a bitmap and restarts
''' itself with an interval taken from RATRate. The Scanning flag in modCYRIREX is the shared on/off
''' state; bttnPower_AButtonClick toggles it together with the timer and the device connection, and
''' GetConnection and the Closing handler both go through that toggle. Resizing swaps between two
''' fixed keypad layouts, and window bounds pass through modCYRIREX settings on load and close.
''' </summary>
Public Class frmRAT
    Private WithEvents ScreenTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Ring buffer of key codes waiting to be sent. SendKey writes at NextHead and SendKeyValues
    ''' reads from NextTail, and both wrap at 128. When the two indexes are equal, nothing is
    ''' pending.
    ''' </summary>
    Private NextSend(127) As Integer
    Private NextHead As Integer = 0
    Private NextTail As Integer = 0
    ''' <summary>
    ''' Records which layout is applied, so Resize switches only when the height crosses 460 in the
    ''' direction that changes it, rather than laying out again on every resize event.
    ''' </summary>
    Private RatButtonSize As Integer = 1 ' 0 = standard, 1 = small
    ''' <summary>
    ''' Identity text from the last *idn? query. It is shown in the status label whenever the module
    ''' reports no SCPI error.
    ''' </summary>
    Private UnitName As String = ""

    Private Sub frmRAT_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The current bounds are placed in the module fields before SaveSettings runs; frmRAT_Load
        ' reads the same fields back after LoadSettings.
        modCYRIREX.MeTop = Me.Top
        modCYRIREX.MeLeft = Me.Left
        modCYRIREX.MeWidth = Me.Width
        modCYRIREX.MeHeight = Me.Height
        Call modCYRIREX.SaveSettings()
    End Sub
    Private Sub frmRAT_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ScreenTimer.Enabled = False
        ' Interval is in milliseconds, so a RATRate of 2 gives 2000. The timer stays stopped until
        ' a connection is made, and GetConnection sets the interval again from the dialog's rate.
        ScreenTimer.Interval = modCYRIREX.RATRate * 1000
        ' The form's current bounds go into the module first, and whatever values LoadSettings(0)
        ' leaves there are then applied to the form.
        modCYRIREX.MeTop = Me.Top
        modCYRIREX.MeLeft = Me.Left
        modCYRIREX.MeWidth = Me.Width
        modCYRIREX.MeHeight = Me.Height
        Call modCYRIREX.LoadSettings(0)
        Me.Top = modCYRIREX.MeTop
        Me.Left = modCYRIREX.MeLeft
        Me.Width = modCYRIREX.MeWidth
        Me.Height = modCYRIREX.MeHeight
        ' attempt to connect to device
        If GetConnection() Then
            bttnPower.AButtonBackcolor = Color.LightGreen
            ScreenTimer.Start()
            modCYRIREX.Scanning = True
        End If
        Me.Show()
    End Sub
    Private Sub frmRAT_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' At exactly 460 pixels neither branch runs. Heights above it get the standard pad and
        ' heights below it get the small pad. For example, growing from 400 to 500 with the small
        ' pad set calls SetStandardPad once, and further growth calls nothing.
        If Me.ClientSize.Height > 460 And RatButtonSize = 1 Then
            SetStandardPad()
        ElseIf Me.ClientSize.Height < 460 And RatButtonSize = 0 Then
            SetSmallPad()
        End If
    End Sub

    Private Sub frmRAT_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' if the RAT was the one who started polling, make sure we stop it, as the power button does
        If modCYRIREX.Scanning Then bttnPower_AButtonClick()
    End Sub
    Private Sub frmRAT_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Only release codes are queued from the keyboard, because frmRAT_KeyDown sends no key
        ' codes. Plus and minus both map to the sign key, and Enter and Execute both map to Enter.
        Select Case e.KeyCode
            Case Keys.NumPad0
                SendKey(NUMERIC_KEY_0_UP)
            Case Keys.NumPad1
                SendKey(NUMERIC_KEY_1_UP)
            Case Keys.NumPad2
                SendKey(NUMERIC_KEY_2_UP)
            Case Keys.NumPad3
                SendKey(NUMERIC_KEY_3_UP)
            Case Keys.NumPad4
                SendKey(NUMERIC_KEY_4_UP)
            Case Keys.NumPad5
                SendKey(NUMERIC_KEY_5_UP)
            Case Keys.NumPad6
                SendKey(NUMERIC_KEY_6_UP)
            Case Keys.NumPad7
                SendKey(NUMERIC_KEY_7_UP)
            Case Keys.NumPad8
                SendKey(NUMERIC_KEY_8_UP)
            Case Keys.NumPad9
                SendKey(NUMERIC_KEY_9_UP)
            Case Keys.Up
                SendKey(UP_KEY_UP)
            Case Keys.Down
                SendKey(DOWN_KEY_UP)
            Case Keys.Left
                SendKey(LEFT_KEY_UP)
            Case Keys.Right
                SendKey(RIGHT_KEY_UP)
            Case Keys.Decimal
                SendKey(NUMERIC_KEY_DECIMAL_UP)
            Case Keys.Escape
                SendKey(ESCAPE_KEY_UP)
            Case Keys.ShiftKey
                SendKey(SHIFT_KEY_UP)
            Case Keys.Back
                SendKey(BACK_KEY_UP)
            Case Keys.Add, Keys.Subtract
                SendKey(NUMERIC_KEY_SIGN_UP)
            Case Keys.Enter, Keys.Execute
                SendKey(ENTER_KEY_UP)
            Case Keys.D
                ' Ctrl+Shift+D is the only combination that queues the debug code; a plain D
                ' queues nothing.
                If e.Control And e.Shift Then SendKey(DEBUG_MODE_KEY)
        End Select
    End Sub

    Private Sub frmRAT_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Ctrl shortcuts change display settings only and queue no key codes. Ctrl+PageUp and
        ' Ctrl+PageDown switch the decoding between monochrome and colour from the next frame.
        If e.Control Then
            If e.KeyCode = Keys.PageUp Then
                modCYRIREX.RATColor = COLORS.MONOCHROME
            ElseIf e.KeyCode = Keys.PageDown Then
                modCYRIREX.RATColor = COLORS.COLOR
            ElseIf e.KeyCode = Keys.Up Then
                ' RATRate is the refresh interval in seconds. Ctrl+Up shortens it, down to 1, and
                ' Ctrl+Down lengthens it, up to 5; from 3, Ctrl+Up gives 2. The new value takes
                ' effect when the next tick recomputes the interval.
                modCYRIREX.RATRate = Math.Max(1, modCYRIREX.RATRate - 1)
            ElseIf e.KeyCode = Keys.Down Then
                modCYRIREX.RATRate = Math.Min(5, modCYRIREX.RATRate + 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the larger fixed layout. Each control gets an absolute size and position inside the
    ''' panel, and the digit labels are centred over their buttons.
    ''' </summary>
    Private Sub SetStandardPad()
        RatButtonSize = 0
        Me.Panel1.Width = 186
        Me.bttnShift.Width = 46
        Me.bttnShift.Height = 30
        Me.bttnBack.Width = 46
        Me.bttnBack.Height = 30
        Me.bttnEnter.Width = 46
        Me.bttnEnter.Height = 30
        Me.bttnUp.Width = 40
        Me.bttnUp.Height = 22
        Me.bttnLeft.Width = 24
        Me.bttnLeft.Height = 32
        Me.bttnRight.Width = 24
        Me.bttnRight.Height = 32
        Me.bttnDown.Width = 40
        Me.bttnDown.Height = 22
        Me.bttnPower.Width = 48
        Me.bttnPower.Height = 48
        Me.bttnEsc.Width = 36
        Me.bttnEsc.Height = 36
        Me.TwiddleKnob.Width = 72
        Me.TwiddleKnob.Height = 72
        Me.bttn1.Width = 46
        Me.bttn1.Height = 30
        Me.bttn2.Width = 46
        Me.bttn2.Height = 30
        Me.bttn3.Width = 46
        Me.bttn3.Height = 30
        Me.bttn4.Width = 46
        Me.bttn4.Height = 30
        Me.bttn5.Width = 46
        Me.bttn5.Height = 30
        Me.bttn6.Width = 46
        Me.bttn6.Height = 30
        Me.bttn7.Width = 46
        Me.bttn7.Height = 30
        Me.bttn8.Width = 46
        Me.bttn8.Height = 30
        Me.bttn9.Width = 46
        Me.bttn9.Height = 30
        Me.bttn0.Width = 46
        Me.bttn0.Height = 30
        Me.bttnDot.Width = 46
        Me.bttnDot.Height = 30
        Me.bttnPlusMinus.Width = 46
        Me.bttnPlusMinus.Height = 30
        bttnPower.Left = 119
        bttnPower.Top = 16
        bttnEsc.Left = 13
        bttnEsc.Top = 22
        bttnUp.Left = 56
        bttnUp.Top = 56
        bttnLeft.Left = 32
        bttnLeft.Top = 80
        bttnRight.Left = 96
        bttnRight.Top = 80
        bttnDown.Left = 56
        bttnDown.Top = 112
        TwiddleKnob.Left = 107
        TwiddleKnob.Top = 128
        bttnShift.Left = 8
        bttnShift.Top = 144
        bttnBack.Left = 8
        bttnBack.Top = 198
        bttnPlusMinus.Left = 64
        bttnPlusMinus.Top = 198
        bttn1.Left = 8
        bttn1.Top = 360
        ' Centres the label over its button using the button width set above. With a 46-wide
        ' button at 8 and a 10-wide label, the label goes to 8 + 18 = 26, 14 pixels above the
        ' button.
        lbl1.Left = bttn1.Left + ((bttn1.Width - lbl1.Width) / 2)
        lbl1.Top = 346
        bttn2.Left = 64
        bttn2.Top = 360
        lbl2.Left = bttn2.Left + ((bttn2.Width - lbl2.Width) / 2)
        lbl2.Top = 346
        bttn3.Left = 120
        bttn3.Top = 360
        lbl3.Left = bttn3.Left + ((bttn3.Width - lbl3.Width) / 2)
        lbl3.Top = 346
        bttn4.Left = 8
        bttn4.Top = 306
        lbl4.Left = bttn4.Left + ((bttn4.Width - lbl4.Width) / 2)
        lbl4.Top = 292
        bttn5.Left = 64
        bttn5.Top = 306
        lbl5.Left = bttn5.Left + ((bttn5.Width - lbl5.Width) / 2)
        lbl5.Top = 292
        bttn6.Left = 120
        bttn6.Top = 306
        lbl6.Left = bttn6.Left + ((bttn6.Width - lbl6.Width) / 2)
        lbl6.Top = 292
        bttn7.Left = 8
        bttn7.Top = 252
        lbl7.Left = bttn7.Left + ((bttn7.Width - lbl7.Width) / 2)
        lbl7.Top = 238
        bttn8.Left = 64
        bttn8.Top = 252
        lbl8.Left = bttn8.Left + ((bttn8.Width - lbl8.Width) / 2)
        lbl8.Top = 238
        bttn9.Left = 120
        bttn9.Top = 252
        lbl9.Left = bttn9.Left + ((bttn9.Width - lbl9.Width) / 2)
        lbl9.Top = 238
        ' This layout stacks the digit rows from 7-8-9 at the top down to 1-2-3, 54 pixels apart,
        ' with 0, dot and Enter as a fourth row.
        bttn0.Left = 8
        bttn0.Top = 414
        bttnDot.Left = 64
        bttnDot.Top = 414
        bttnEnter.Left = 120
        bttnEnter.Top = 414
    End Sub
    ''' <summary>
    ''' Applies the compact fixed layout used below 460 pixels of client height. Sizes and positions
    ''' are absolute, as in SetStandardPad, so a control moved in one layout has to be moved in the
    ''' other as well.
    ''' </summary>
    Private Sub SetSmallPad()
        RatButtonSize = 1
        Me.Panel1.Width = 156
        Me.bttnShift.Width = 32
        Me.bttnShift.Height = 22
        Me.bttnBack.Width = 32
        Me.bttnBack.Height = 22
        Me.bttnEnter.Width = 32
        Me.bttnEnter.Height = 22
        Me.bttnUp.Width = 32
        Me.bttnUp.Height = 22
        Me.bttnLeft.Width = 24
        Me.bttnLeft.Height = 28
        Me.bttnRight.Width = 24
        Me.bttnRight.Height = 28
        Me.bttnDown.Width = 32
        Me.bttnDown.Height = 22
        Me.bttnPower.Width = 32
        Me.bttnPower.Height = 32
        Me.bttnEsc.Width = 24
        Me.bttnEsc.Height = 24
        Me.TwiddleKnob.Width = 50
        Me.TwiddleKnob.Height = 50
        Me.bttn1.Width = 32
        Me.bttn1.Height = 20
        Me.bttn2.Width = 32
        Me.bttn2.Height = 20
        Me.bttn3.Width = 32
        Me.bttn3.Height = 20
        Me.bttn4.Width = 32
        Me.bttn4.Height = 20
        Me.bttn5.Width = 32
        Me.bttn5.Height = 20
        Me.bttn6.Width = 32
        Me.bttn6.Height = 20
        Me.bttn7.Width = 32
        Me.bttn7.Height = 20
        Me.bttn8.Width = 32
        Me.bttn8.Height = 20
        Me.bttn9.Width = 32
        Me.bttn9.Height = 20
        Me.bttn0.Width = 32
        Me.bttn0.Height = 20
        Me.bttnDot.Width = 32
        Me.bttnDot.Height = 20
        Me.bttnPlusMinus.Width = 32
        Me.bttnPlusMinus.Height = 20
        bttnPower.Left = 108
        bttnPower.Top = 8
        bttnEsc.Left = 8
        bttnEsc.Top = 12
        bttnUp.Left = 56
        bttnUp.Top = 20
        bttnLeft.Left = 32
        bttnLeft.Top = 43
        bttnRight.Left = 88
        bttnRight.Top = 43
        bttnDown.Left = 56
        bttnDown.Top = 71
        TwiddleKnob.Left = 95
        TwiddleKnob.Top = 80
        bttnShift.Left = 8
        bttnShift.Top = 86
        bttnBack.Left = 8
        bttnBack.Top = 118
        bttnPlusMinus.Left = 56
        bttnPlusMinus.Top = 118
        ' In this layout the rows run 1-2-3 at the top, then 4-5-6, then 7-8-9, 40 pixels apart,
        ' which is the reverse of the standard order.
        bttn1.Left = 8
        bttn1.Top = 160
        ' With a 32-wide button at 8 and a 10-wide label, the label goes to 8 + 11 = 19, 15 pixels
        ' above the button.
        lbl1.Left = bttn1.Left + ((bttn1.Width - lbl1.Width) / 2)
        lbl1.Top = 145
        bttn2.Left = 56
        bttn2.Top = 160
        lbl2.Left = bttn2.Left + ((bttn2.Width - lbl2.Width) / 2)
        lbl2.Top = 145
        bttn3.Left = 104
        bttn3.Top = 160
        lbl3.Left = bttn3.Left + ((bttn3.Width - lbl3.Width) / 2)
        lbl3.Top = 145
        bttn4.Left = 8
        bttn4.Top = 200
        lbl4.Left = bttn4.Left + ((bttn4.Width - lbl4.Width) / 2)
        lbl4.Top = 185
        bttn5.Left = 56
        bttn5.Top = 200
        lbl5.Left = bttn5.Left + ((bttn5.Width - lbl5.Width) / 2)
        lbl5.Top = 185
        bttn6.Left = 104
        bttn6.Top = 200
        lbl6.Left = bttn6.Left + ((bttn6.Width - lbl6.Width) / 2)
        lbl6.Top = 185
        bttn7.Left = 8
        bttn7.Top = 240
        lbl7.Left = bttn7.Left + ((bttn7.Width - lbl7.Width) / 2)
        lbl7.Top = 225
        bttn8.Left = 56
        bttn8.Top = 240
        lbl8.Left = bttn8.Left + ((bttn8.Width - lbl8.Width) / 2)
        lbl8.Top = 225
        bttn9.Left = 104
        bttn9.Top = 240
        lbl9.Left = bttn9.Left + ((bttn9.Width - lbl9.Width) / 2)
        lbl9.Top = 225
        bttn0.Left = 8
        bttn0.Top = 275
        bttnDot.Left = 56
        bttnDot.Top = 275
        bttnEnter.Left = 104
        bttnEnter.Top = 275
    End Sub

    ''' <summary>
    ''' Only queues the code. Nothing reaches the device until the next ScreenTimer tick runs
    ''' SendKeyValues, so codes build up while polling is off. The head wraps at the array length,
    ''' for example from 127 to 0.
    ''' </summary>
    Public Sub SendKey(ByVal KeyCode As Integer)
        NextSend(NextHead) = KeyCode
        NextHead = (NextHead + 1) Mod NextSend.Length
    End Sub

    Private Sub bttnEsc_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnEsc.MouseDown
        ' Each pad button queues a down code on press and the matching up code on release, so the
        ' device sees the key held for as long as the mouse button is.
        SendKey(ESCAPE_KEY_DOWN)
    End Sub

    Private Sub bttnUp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnUp.MouseDown
        SendKey(UP_KEY_DOWN)
    End Sub
    Private Sub bttnLeft_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnLeft.MouseDown
        SendKey(LEFT_KEY_DOWN)
    End Sub
    Private Sub bttnRight_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnRight.MouseDown
        SendKey(RIGHT_KEY_DOWN)
    End Sub
    Private Sub bttnDown_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnDown.MouseDown
        SendKey(DOWN_KEY_DOWN)
    End Sub

    Private Sub bttnShift_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnShift.MouseDown
        SendKey(SHIFT_KEY_DOWN)
    End Sub
    Private Sub bttnBack_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnBack.MouseDown
        SendKey(BACK_KEY_DOWN)
    End Sub
    Private Sub bttnPlusMinus_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnPlusMinus.MouseDown
        SendKey(NUMERIC_KEY_SIGN_DOWN)
    End Sub

    Private Sub bttn7_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn7.MouseDown
        SendKey(NUMERIC_KEY_7_DOWN)
    End Sub
    Private Sub bttn8_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn8.MouseDown
        SendKey(NUMERIC_KEY_8_DOWN)
    End Sub
    Private Sub bttn9_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn9.MouseDown
        SendKey(NUMERIC_KEY_9_DOWN)
    End Sub

    Private Sub bttn4_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn4.MouseDown
        SendKey(NUMERIC_KEY_4_DOWN)
    End Sub
    Private Sub bttn5_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn5.MouseDown
        SendKey(NUMERIC_KEY_5_DOWN)
    End Sub
    Private Sub bttn6_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn6.MouseDown
        SendKey(NUMERIC_KEY_6_DOWN)
    End Sub

    Private Sub bttn1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn1.MouseDown
        SendKey(NUMERIC_KEY_1_DOWN)
    End Sub
    Private Sub bttn2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn2.MouseDown
        SendKey(NUMERIC_KEY_2_DOWN)
    End Sub
    Private Sub bttn3_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn3.MouseDown
        SendKey(NUMERIC_KEY_3_DOWN)
    End Sub
    Private Sub bttn0_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn0.MouseDown
        SendKey(NUMERIC_KEY_0_DOWN)
    End Sub
    Private Sub bttnDot_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnDot.MouseDown
        SendKey(NUMERIC_KEY_DECIMAL_DOWN)
    End Sub
    Private Sub bttnEnter_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnEnter.MouseDown
        SendKey(ENTER_KEY_DOWN)
    End Sub

    Private Sub bttnEsc_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnEsc.MouseUp
        ' These release codes mirror the MouseDown handlers above one for one. A button that is
        ' given a down handler needs a matching up handler, or the device sees the key as still
        ' held.
        SendKey(ESCAPE_KEY_UP)
    End Sub

    Private Sub bttnUp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnUp.MouseUp
        SendKey(UP_KEY_UP)
    End Sub
    Private Sub bttnLeft_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnLeft.MouseUp
        SendKey(LEFT_KEY_UP)
    End Sub
    Private Sub bttnRight_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnRight.MouseUp
        SendKey(RIGHT_KEY_UP)
    End Sub
    Private Sub bttnDown_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnDown.MouseUp
        SendKey(DOWN_KEY_UP)
    End Sub

    Private Sub bttnShift_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnShift.MouseUp
        SendKey(SHIFT_KEY_UP)
    End Sub
    Private Sub bttnBack_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnBack.MouseUp
        SendKey(BACK_KEY_UP)
    End Sub
    Private Sub bttnPlusMinus_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnPlusMinus.MouseUp
        SendKey(NUMERIC_KEY_SIGN_UP)
    End Sub

    Private Sub bttn7_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn7.MouseUp
        SendKey(NUMERIC_KEY_7_UP)
    End Sub
    Private Sub bttn8_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn8.MouseUp
        SendKey(NUMERIC_KEY_8_UP)
    End Sub
    Private Sub bttn9_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn9.MouseUp
        SendKey(NUMERIC_KEY_9_UP)
    End Sub

    Private Sub bttn4_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn4.MouseUp
        SendKey(NUMERIC_KEY_4_UP)
    End Sub
    Private Sub bttn5_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn5.MouseUp
        SendKey(NUMERIC_KEY_5_UP)
    End Sub
    Private Sub bttn6_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn6.MouseUp
        SendKey(NUMERIC_KEY_6_UP)
    End Sub

    Private Sub bttn1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn1.MouseUp
        SendKey(NUMERIC_KEY_1_UP)
    End Sub
    Private Sub bttn2_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn2.MouseUp
        SendKey(NUMERIC_KEY_2_UP)
    End Sub
    Private Sub bttn3_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn3.MouseUp
        SendKey(NUMERIC_KEY_3_UP)
    End Sub
    Private Sub bttn0_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttn0.MouseUp
        SendKey(NUMERIC_KEY_0_UP)
    End Sub
    Private Sub bttnDot_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnDot.MouseUp
        SendKey(NUMERIC_KEY_DECIMAL_UP)
    End Sub
    Private Sub bttnEnter_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bttnEnter.MouseUp
        SendKey(ENTER_KEY_UP)
    End Sub

    Private Sub TwiddleKnob_TwiddleUp() Handles TwiddleKnob.TwiddleUp
        ' Knob rotation queues a single code for each TwiddleUp or TwiddleDown event, with no
        ' down/up pair.
        SendKey(307)
    End Sub
    Private Sub TwiddleKnob_TwiddleDown() Handles TwiddleKnob.TwiddleDown
        SendKey(305)
    End Sub
    Private Sub TwiddleKnob_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TwiddleKnob.MouseDown
        ' Pressing the knob itself queues its own down/up pair, separate from the Enter button's
        ' codes.
        SendKey(TWIDDLE_ENTER_KEY_DOWN)
    End Sub
    Private Sub TwiddleKnob_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TwiddleKnob.MouseUp
        SendKey(TWIDDLE_ENTER_KEY_UP)
    End Sub


    ''' <summary>
    ''' Scanning decides the direction, so every caller toggles. When polling, it stops the timer
    ''' before disconnecting and clears the flag last. Otherwise it starts the timer only if
    ''' Connect2Device returns True; on failure the button colour and the flag stay as they were.
    ''' </summary>
    Private Sub bttnPower_AButtonClick() Handles bttnPower.AButtonClick
        ' User pressed the ON/OFF button
        If modCYRIREX.Scanning Then
            ScreenTimer.Stop()
            bttnPower.AButtonBackcolor = Color.DarkGreen
            Call modCYRIREX.DisconnectDevice()
            modCYRIREX.Scanning = False
        Else
            If modCYRIREX.Connect2Device() Then
                bttnPower.AButtonBackcolor = Color.LightGreen
                ScreenTimer.Start()
                modCYRIREX.Scanning = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps a menu column from 0 to 4, taken from a screen click, to the five hard keys; any other
    ''' value queues nothing.
    ''' </summary>
    Private Sub RAT_MenuButtonDown(ByVal Button As Integer)
        Select Case Button
            Case 0 : SendKey(HARD_KEY_1_DOWN)
            Case 1 : SendKey(HARD_KEY_2_DOWN)
            Case 2 : SendKey(HARD_KEY_3_DOWN)
            Case 3 : SendKey(HARD_KEY_4_DOWN)
            Case 4 : SendKey(HARD_KEY_5_DOWN)
        End Select
    End Sub
    Private Sub RAT_MenuButtonUp(ByVal Button As Integer)
        Select Case Button
            Case 0 : SendKey(HARD_KEY_1_UP)
            Case 1 : SendKey(HARD_KEY_2_UP)
            Case 2 : SendKey(HARD_KEY_3_UP)
            Case 3 : SendKey(HARD_KEY_4_UP)
            Case 4 : SendKey(HARD_KEY_5_UP)
        End Select
    End Sub
    ''' <summary>
    ''' Maps softkey rows 0 to 7 to the eight soft keys. The mouse handlers already limit the row to
    ''' that range.
    ''' </summary>
    Private Sub RAT_SoftButtonDown(ByVal Button As Integer)
        Select Case Button
            Case 0 : SendKey(SOFT_KEY_1_DOWN)
            Case 1 : SendKey(SOFT_KEY_2_DOWN)
            Case 2 : SendKey(SOFT_KEY_3_DOWN)
            Case 3 : SendKey(SOFT_KEY_4_DOWN)
            Case 4 : SendKey(SOFT_KEY_5_DOWN)
            Case 5 : SendKey(SOFT_KEY_6_DOWN)
            Case 6 : SendKey(SOFT_KEY_7_DOWN)
            Case 7 : SendKey(SOFT_KEY_8_DOWN)
        End Select
    End Sub
    Private Sub RAT_SoftButtonUp(ByVal Button As Integer)
        Select Case Button
            Case 0 : SendKey(SOFT_KEY_1_UP)
            Case 1 : SendKey(SOFT_KEY_2_UP)
            Case 2 : SendKey(SOFT_KEY_3_UP)
            Case 3 : SendKey(SOFT_KEY_4_UP)
            Case 4 : SendKey(SOFT_KEY_5_UP)
            Case 5 : SendKey(SOFT_KEY_6_UP)
            Case 6 : SendKey(SOFT_KEY_7_UP)
            Case 7 : SendKey(SOFT_KEY_8_UP)
        End Select
    End Sub
    ''' <summary>
    ''' Sends pending codes oldest first, one keypress command each, moving NextTail forward after
    ''' each send until it meets NextHead.
    ''' </summary>
    Private Sub SendKeyValues()
        Do While NextTail <> NextHead
            modCYRIREX.Send2SCPI("BASe:KEYpress " & NextSend(NextTail).ToString, False, 5, Nothing)
            NextTail = (NextTail + 1) Mod NextSend.Length
        Loop
    End Sub
    Private Sub ScreenTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScreenTimer.Tick
        ' At rate 0 the timer is turned off for the length of this tick and switched on again at
        ' the end.
        If modCYRIREX.RATRate = 0 Then
            ScreenTimer.Enabled = False
        End If
        ' Queued keys go out before the screen request, so this frame is fetched after they are
        ' sent.
        Call SendKeyValues()
        ' Ticks are 100-nanosecond units; they are used below to show how long the fetch and
        ' decode took.
        Dim StartTicks As Long = Now.Ticks
        Dim CompressedData() As Byte = modCYRIREX.SendSCPI4Bytes("SYSTem:SCREen?")
        ' Leaving here skips the re-enable at the end, so it is done here: at rate 0 polling goes
        ' on after an empty reply while refreshing is on.
        If CompressedData.Length = 0 Then ' an error occurred that should have been trapped in modCYRIREX
            ScreenTimer.Enabled = modCYRIREX.Scanning
            Exit Sub
        End If
        ' A fresh 800 by 600 bitmap is made for each frame and filled left to right, top to
        ' bottom.
        Dim b As Bitmap = New Bitmap(800, 600)
        Dim StartX As Integer = 0
        Dim StartY As Integer = 0
        Dim data As FastPixel = New FastPixel(b)
        data.Lock()
        Try
            ' The first four bytes are skipped. Each later byte packs a run: bits 7-6 hold the run
            ' length, and bits 5-4, 3-2 and 1-0 hold the red, green and blue levels. A length
            ' field of 0 means the next byte holds the length instead, from 0 to 255.
            For I As Integer = 4 To CompressedData.Length - 1
                Dim Compressed As Integer = CompressedData(I)
                Dim Length As Integer = Compressed >> 6
                ' The loop index itself moves past the length byte. If the reply ends right after
                ' a zero length field, the read throws and the Catch below keeps the old frame.
                If Length = 0 Then
                    I += 1
                    Length = CompressedData(I)
                End If
                ' Each two-bit level moves to the top of its byte, and any non-zero level gets its
                ' low six bits filled, giving 0, 127, 191 or 255. For example, &H9C decodes to
                ' length 2, red 01 becoming 127, green 11 becoming 255 and blue 0.
                Dim RedByte As Short = (Compressed And &H30) << 2
                Dim GreenByte As Short = (Compressed And &HC) << 4
                Dim BlueByte As Short = (Compressed And &H3) << 6
                If RedByte > 0 Then RedByte = RedByte Or &H3F
                If GreenByte > 0 Then GreenByte = GreenByte Or &H3F
                If BlueByte > 0 Then BlueByte = BlueByte Or &H3F
                ' In monochrome each pixel is grey at the level of its brightest channel.
                If modCYRIREX.RATColor = COLORS.MONOCHROME Then
                    ' For example, red 127, green 255 and blue 0 all become 255.
                    RedByte = Math.Max(RedByte, Math.Max(GreenByte, BlueByte))
                    GreenByte = RedByte
                    BlueByte = RedByte
                End If
                ' Pixels are written in raster order, moving to the next row at 800 and back to
                ' row 0 after 600 rows. A reply with too many pixels therefore overwrites the top
                ' of the image instead of failing, and a run length of 0 draws nothing.
                For J As Integer = 0 To Length - 1
                    data.SetPixel(StartX, StartY, Color.FromArgb(RedByte, GreenByte, BlueByte))
                    StartX = (StartX + 1) Mod 800
                    If StartX = 0 Then StartY = (StartY + 1) Mod 600
                Next
            Next
            ' Only reached when the whole reply decoded; a decoding exception leaves the previous
            ' frame on screen. The frame it replaces is released.
            If pbUnitScreen.BackgroundImage IsNot Nothing Then pbUnitScreen.BackgroundImage.Dispose()
            pbUnitScreen.BackgroundImage = b
        Catch ex As Exception
        End Try
        ' Outside the Try so the bitmap is unlocked whether or not decoding threw; a bitmap that
        ' is not shown is then released.
        data.Unlock(True)
        If pbUnitScreen.BackgroundImage IsNot b Then b.Dispose()
        ' A non-empty SCPIError from the module replaces the unit name in the status line for this
        ' frame.
        If modCYRIREX.SCPIError.Length > 0 Then
            lblStatus.Text = modCYRIREX.SCPIError
        Else
            lblStatus.Text = UnitName
        End If
        ' For example, 25,000,000 ticks are shown as 2.50 s.
        lblTimer.Text = ((Now.Ticks - StartTicks) / 10000000).ToString("0.00 s")
        ' Shows the reply length as a share of 1,440,000 bytes; a 144,000-byte reply shows 10.0%.
        lblCompression.Text = (CompressedData.Length / 1440000).ToString("#0.0%")
        ' In Visual Basic, True converts to -1. So at rate 0 this gives 0 + 50 = 50 ms, and at
        ' rate 3 it gives 3000 ms.
        ScreenTimer.Interval = modCYRIREX.RATRate * 1000 - (modCYRIREX.RATRate = 0) * 50
        ' The timer is re-enabled even if it was turned off at the top, so polling resumes after
        ' every tick that decodes a reply.
        ScreenTimer.Enabled = True
    End Sub

    Private Sub RAT_RATError(ByVal ErrDesc As String)
        Me.Text = ErrDesc
    End Sub

    Private Sub pbUnitScreen_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbUnitScreen.MouseDown
        ' we allow user to press MENU buttons or SOFTKEYS via mouse
        Dim X As Integer = (e.X * 800) / pbUnitScreen.ClientSize.Width
        Dim Y As Integer = (e.Y * 600) / pbUnitScreen.ClientSize.Height
        ' Rows 570 to 598 are the menu bar. They are tested before the softkey column, so a click
        ' there in the right-hand corner counts as a menu button.
        If Y > 569 And Y < 599 Then
            ' they clicked in menu button area, column X \ 160
            Dim A As Integer = X Mod 160
            ' Column X \ 160 gives 0 to 4 across 800 pixels. A, the offset inside the column, must
            ' be 2 to 153, so clicks in the gaps between buttons are ignored. X = 500 gives column
            ' 3 and offset 20, which queues the fourth hard key.
            Dim Which As Integer = X \ 160
            If A > 1 And A < 154 Then RAT_MenuButtonDown(Which)
        ElseIf X > 666 And Y > 22 Then
            ' they clicked in softkey area, 8 buttons in 68-pixel steps from 22-566
            Dim Which As Integer = (Y - 22) \ 68
            ' Valid rows cover Y from 23 to 565. Y = 100 gives (100 - 22) \ 68 = 1, the second
            ' soft key, while Y = 566 gives 8 and fails the range check.
            If Which >= 0 And Which < 8 Then RAT_SoftButtonDown(Which)
        End If
    End Sub
    Private Sub pbUnitScreen_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbUnitScreen.MouseMove
        Dim X As Integer
        Dim Y As Integer
        ' we allow user to press MENU buttons or SOFTKEYS via mouse
        Dim crs As Cursor = Cursors.Default
        ' Uses the same scaling and regions as the click handlers but without the gap and row
        ' checks, so the hand cursor also shows between buttons. The cursor is set on the form,
        ' not on the picture box.
        X = (e.X * 800) / pbUnitScreen.ClientSize.Width
        Y = (e.Y * 600) / pbUnitScreen.ClientSize.Height
        If Y > 569 And Y < 599 Then
            crs = Cursors.Hand
        ElseIf X > 666 And Y > 22 Then
            crs = Cursors.Hand
        End If
        Me.Cursor = crs
    End Sub
    Private Sub pbUnitScreen_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbUnitScreen.MouseUp
        ' we allow user to press MENU buttons or SOFTKEYS via mouse
        Dim X As Integer = (e.X * 800) / pbUnitScreen.ClientSize.Width
        Dim Y As Integer = (e.Y * 600) / pbUnitScreen.ClientSize.Height
        ' The release is mapped from where the mouse is let go, which can differ from where it was
        ' pressed, so the up code may go to another button or to none.
        If Y > 569 And Y < 599 Then
            ' they clicked in menu button area, column X \ 160
            Dim A As Integer = X Mod 160
            Dim Which As Integer = X \ 160
            If A > 1 And A < 154 Then RAT_MenuButtonUp(Which)
        ElseIf X > 666 And Y > 22 Then
            ' they clicked in softkey area, 8 buttons in 68-pixel steps from 22-566
            Dim Which As Integer = (Y - 22) \ 68
            If Which >= 0 And Which < 8 Then RAT_SoftButtonUp(Which)
        End If
    End Sub

    Private Sub lblSettings_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblSettings.LinkClicked
        ' Reopens the connection dialog. The result is ignored because GetConnection has already
        ' updated the status line and the polling state.
        Call GetConnection()
    End Sub
    ''' <summary>
    ''' Returns False when the dialog is cancelled or the identity query fails. Cancel leaves things
    ''' as they were: the timer stopped here runs again if refreshing was on.
    ''' </summary>
    Private Function GetConnection() As Boolean
        ' Starts as True and is cleared only by a failed identity query.
        Dim bConnectSuccess As Boolean = True
        ' Stopped while the modal dialog is open, since the dialog's message loop would otherwise
        ' let ticks run behind it.
        ScreenTimer.Stop()
        Dim CF As New frmConnection
        CF.txtIPAddress.Text = modCYRIREX.sCurrentIP
        CF.ShowDialog()
        ' The edited address is kept even when the dialog is cancelled.
        modCYRIREX.sCurrentIP = CF.txtIPAddress.Text
        If CF.DialogResult <> Windows.Forms.DialogResult.OK Then
            If modCYRIREX.Scanning Then ScreenTimer.Start()
            Return False
        End If
        ' The power handler toggles on Scanning, so when running it first disconnects; the call
        ' after the rate is set connects again.
        If modCYRIREX.Scanning Then bttnPower_AButtonClick() ' turn off in case the result is that we can't connect
        ' The dialog's numeric value is converted to the Integer rate before the power toggle
        ' below reconnects.
        modCYRIREX.RATRate = CF.nudRefreshRate.Value
        bttnPower_AButtonClick() ' turn it back on
        ' Identity reply. An empty reply, or one containing "error", marks the connection as
        ' failed, but parsing still runs to fill the status line.
        UnitName = modCYRIREX.Send2SCPI("*idn?", True, 2, Nothing)
        If UnitName.Length = 0 Or UnitName.Contains("error") Then bConnectSuccess = False
        ' Keeps the text after the first comma, or all of it when there is no comma, since IndexOf
        ' then returns -1. A reply of Maker,ModelA/2,SN becomes ModelA/2,SN, then ModelA, then
        ' ModelA @ followed by the current address.
        UnitName = UnitName.Substring(UnitName.IndexOf(",") + 1)
        If UnitName.IndexOf("/") > 1 Then
            UnitName = UnitName.Substring(0, UnitName.IndexOf("/"))
            UnitName = UnitName & " @ " & modCYRIREX.sCurrentIP
        End If
        lblStatus.Text = UnitName
        If Not bConnectSuccess Then
            ' Turned off as the power button does: timer stopped and session released.
            If modCYRIREX.Scanning Then bttnPower_AButtonClick()
        ElseIf modCYRIREX.Scanning Then
            ' The interval is one millisecond over the whole seconds, so rate 2 gives 2001 and
            ' rate 0 gives 1; the first tick then sets the usual interval.
            ScreenTimer.Interval = 1000 * modCYRIREX.RATRate + 1
            ScreenTimer.Start()
        End If
        Return bConnectSuccess
    End Function
End Class
