''' <summary>
''' Tests how the program connects to the local instrument: through the connection dialog, the
''' password dialog, the power button and the settings link, and how it stays disconnected after a
''' cancel or a failure. Each test starts with Reset. It queues dialog answers with Answer before
''' the call that brings the dialog up, because the answering timer only ticks inside the modal
''' dialog's message loop. The checks look at bConnected, Scanning and the power button's colour.
''' CloseRat ends each window test, so the next test finds no open connection.
''' </summary>
Public Class ConnectionTests
    <Fact>
    Sub ConnectsThroughTheDialogWithTheStoredRate()
        Reset()
        ' Set and saved after Reset's rate of 2, so the dialog has to show 3 from RATRate rather
        ' than a default.
        RATRate = 3
        SaveSettings()
        ' Starts at -1 so that a dialog that was never answered fails the assertion.
        Dim shown As Decimal = -1
        Dim rat As New frmRAT
        ' Registered before rat.Show because the dialog comes up during Show. Unlike OpenRat, this
        ' answer leaves the refresh rate untouched.
        Answer(Of frmConnection)(
            Sub(f)
                shown = f.nudRefreshRate.Value
                f.txtIPAddress.Text = "127.0.0.1"
                f.AcceptButton.PerformClick()
            End Sub)
        rat.Show()
        Assert.Equal(3D, shown)
        Assert.True(bConnected And Scanning)
        ' The instrument's *IDN? reply names the model SA-800/B; the status label shows SA-800
        ' followed by the address.
        Assert.Equal("SA-800 @ 127.0.0.1", rat.lblStatus.Text)
        Assert.Equal(Color.LightGreen, rat.bttnPower.AButtonBackcolor)
        CloseRat(rat)
    End Sub

    <Fact>
    Sub NothingAnsweringGivesACommunicationError()
        Reset()
        ' With the listener stopped, nothing answers on port 5025. Setting it to Nothing makes the
        ' next Reset start a new listener.
        Listener.Stop()
        Listener = Nothing
        Dim message As Form = Nothing
        ' Records whichever modal form comes up first and closes it; the test only checks that one
        ' appeared.
        Answer(Of Form)(
            Sub(f)
                message = f
                f.Close()
            End Sub)
        Dim rat = OpenRat()
        Assert.NotNull(message)
        Assert.False(bConnected Or Scanning)
        Assert.Equal(Color.DarkGreen, rat.bttnPower.AButtonBackcolor)
        CloseRat(rat)
    End Sub

    <Fact>
    Sub AWrongPasswordAsksAgainAndTheRightOneConnects()
        Reset()
        Instrument.Password = "sesame"
        Dim asked As Integer = 0
        ' Counts each prompt, so the test can prove that the wrong word led to a second dialog.
        Dim enter = Sub(f As frmPassword, word As String)
                        asked += 1
                        f.txtPassword.Text = word
                        f.AcceptButton.PerformClick()
                    End Sub
        Answer(Of frmPassword)(
            Sub(f)
                ' Queued before the wrong word is accepted, since that word is what brings up the
                ' next prompt. Answered already holds f, so this answer can only take a new
                ' dialog.
                Answer(Of frmPassword)(Sub(again) enter(again, "sesame"))
                enter(f, "wrong")
            End Sub)
        Assert.True(Connect2Device())
        Assert.Equal(2, asked)
        Assert.True(bConnected)
    End Sub

    <Fact>
    Sub CancellingThePasswordLeavesTheProgramDisconnected()
        Reset()
        Instrument.Password = "sesame"
        ' Cancelling the password dialog makes Connect2Device return False.
        Answer(Of frmPassword)(Sub(f) f.CancelButton.PerformClick())
        Assert.False(Connect2Device())
        Assert.False(bConnected)
    End Sub

    <Fact>
    Sub CancelAtStartUpStaysDisconnectedUntilThePowerButton()
        Reset()
        ' ok:=False cancels the connection dialog, so the program starts without a connection.
        Dim rat = OpenRat(ok:=False)
        Assert.False(bConnected Or Scanning)
        Assert.Equal(Color.DarkGreen, rat.bttnPower.AButtonBackcolor)
        rat.SendKey(NUMERIC_KEY_1_DOWN)
        ' A condition that is never true simply pumps messages for 0.5 s, giving any stray key
        ' send time to arrive.
        Pump(Function() False, 0.5)
        Assert.Empty(Received)
        ' Calls OnClick directly, so the debounce applies; this is the button's first click, so it
        ' passes.
        Raise(rat.bttnPower, "OnClick", EventArgs.Empty)
        Assert.True(bConnected And Scanning)
        Assert.Equal(Color.LightGreen, rat.bttnPower.AButtonBackcolor)
        CloseRat(rat)
    End Sub

    <Fact>
    Sub CancelFromTheSettingsLinkKeepsRefreshing()
        Reset()
        Dim rat = OpenRat()
        Answer(Of frmConnection)(Sub(f) f.CancelButton.PerformClick())
        ' Clicking the label's first link opens the connection dialog that was answered above.
        Raise(rat.lblSettings, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(rat.lblSettings.Links(0)))
        rat.SendKey(NUMERIC_KEY_1_DOWN)
        Assert.True(Pump(Function() Received.Contains(NUMERIC_KEY_1_DOWN)))
        Assert.True(Scanning)
        CloseRat(rat)
    End Sub

    <Fact>
    Sub AFailedIdentityQueryTurnsOffAndTheSettingsLinkConnectsAgain()
        Reset()
        ' NotReady makes *IDN? return an error line, so the identity check fails.
        Instrument.NotReady = True
        Dim rat = OpenRat()
        Assert.False(bConnected Or Scanning)
        Assert.Equal(Color.DarkGreen, rat.bttnPower.AButtonBackcolor)
        Dim asked = Instrument.ScreenQueries
        ' The count must stay unchanged for 0.5 s, proving that the failed connect stopped screen
        ' refreshing.
        Pump(Function() False, 0.5)
        Assert.Equal(asked, Instrument.ScreenQueries)
        Instrument.NotReady = False
        Answer(Of frmConnection)(Sub(f) f.AcceptButton.PerformClick())
        Raise(rat.lblSettings, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(rat.lblSettings.Links(0)))
        Assert.True(bConnected And Scanning)
        CloseRat(rat)
    End Sub

    <Fact>
    Sub ThePowerButtonDisconnectsAndConnectsIgnoringABouncedClick()
        Reset()
        Dim rat = OpenRat()
        Raise(rat.bttnPower, "OnClick", EventArgs.Empty)
        Assert.False(bConnected Or Scanning)
        Assert.Equal(Color.DarkGreen, rat.bttnPower.AButtonBackcolor)
        ' This click comes within DebounceTime of the one before, so AButtonClick is not raised
        ' and the program stays off.
        Raise(rat.bttnPower, "OnClick", EventArgs.Empty)
        Assert.False(bConnected)
        ' After this sleep the elapsed time is at least DebounceTime, so the "<" check fails and
        ' the next click is accepted.
        Threading.Thread.Sleep(rat.bttnPower.DebounceTime)
        Raise(rat.bttnPower, "OnClick", EventArgs.Empty)
        Assert.True(bConnected And Scanning)
        Assert.Equal(Color.LightGreen, rat.bttnPower.AButtonBackcolor)
        CloseRat(rat)
    End Sub

    <Fact>
    Sub UsbResourcesComeFromTheSettingAndConnect()
        Reset()
        ' With VISA_RESOURCES cleared by Reset, the list holds a single Nothing element rather
        ' than being empty.
        Assert.Equal({CType(Nothing, String)}, GetUSBDeviceList())
        Const Usb = "USB0::0x1234::0x5678::SN1::INSTR"
        ' Maps the USB name to the local socket through ResourceManager's Configured table.
        Environment.SetEnvironmentVariable("VISA_RESOURCES", Usb & "=127.0.0.1:5025")
        ' Listing while connected leaves the connection working.
        Assert.True(Connect2Device())
        Assert.Equal({Usb}, GetUSBDeviceList())
        Assert.Contains("SA-800", Send2SCPI("*idn?", True, 2))
        DisconnectDevice()
        SendSCPIOverTCPIP = False
        ' With TCP switched off, Connect2Device opens sUSBDevice, which Open resolves through
        ' VISA_RESOURCES to the same socket.
        sUSBDevice = Usb
        Assert.True(Connect2Device())
        Assert.Contains("SA-800", Send2SCPI("*idn?", True, 2))
    End Sub
End Class
