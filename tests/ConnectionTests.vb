Public Class ConnectionTests
    <Fact>
    Sub ConnectsThroughTheDialogWithTheStoredRate()
        Reset()
        LoadSettings()
        RATRate = 3
        SaveSettings()
        Dim shown As Decimal = -1
        Dim rat As New frmRAT
        Answer(Of frmConnection)(
            Sub(f)
                shown = f.nudRefreshRate.Value
                f.txtIPAddress.Text = "127.0.0.1"
                f.AcceptButton.PerformClick()
            End Sub)
        rat.Show()
        Assert.Equal(3D, shown)
        Assert.True(bConnected And Scanning)
        Assert.Equal("SA-800 @ 127.0.0.1", rat.lblStatus.Text)
        Assert.Equal(Color.LightGreen, rat.bttnPower.AButtonBackcolor)
        CloseRat(rat)
    End Sub
End Class
