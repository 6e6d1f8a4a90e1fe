Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class ScpiTests
    <Fact>
    Sub Send2SCPILogsTheCommandAndEachReplyLine()
        Reset()
        Assert.True(Connect2Device())
        ' Stores one.jpg and two.jpg on the instrument, so the directory listing has two names to
        ' return.
        Send2SCPI("MMEMory:STORe:JPEG ""one""", False, 2)
        Send2SCPI("MMEMory:STORe:JPEG ""two""", False, 2)
        Dim log As New ListView
        ' The listing arrives as one line with the names separated by CR. The log gets the command
        ' as its first row and then one row per name.
        Send2SCPI("BASe:DIRectory:TREE", False, 2, log)
        Dim rows = log.Items.Cast(Of ListViewItem).Select(Function(row) row.Text).ToList
        Assert.Equal("BASe:DIRectory:TREE", rows(0))
        Assert.Contains("one.jpg", rows)
        Assert.Contains("two.jpg", rows)
        DisconnectDevice()
        log.Items.Clear()
        ' Once disconnected, Send2SCPI returns "" and still logs the command, but nothing else.
        Assert.Equal("", Send2SCPI("*IDN?", True, 2, log))
        Assert.Equal({"*IDN?"}, log.Items.Cast(Of ListViewItem).Select(Function(row) row.Text))
    End Sub

    <Fact>
    Sub SendSCPIQueryAndCommandReachTheInstrumentOnlyWhileConnected()
        Reset()
        ' Before connecting, the query returns "".
        Assert.Equal("", SendSCPIQuery("*IDN?", 2))
        Assert.True(Connect2Device())
        Assert.StartsWith("Example Instruments,SA-800/B", SendSCPIQuery("*IDN?", 2))
        SendSCPICommand("BASe:KEYpress 7")
        ' The command gets no reply, so the test polls the key log for the 7 instead.
        Assert.True(Pump(Function() Received.Contains(7)))
    End Sub

    <Fact>
    Sub SendSCPI4BytesReturnsTheBlockDataOrNothingWhenTheCountIsTooLarge()
        Reset()
        ' Port 0 lets the system choose a free port.
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        Dim port = CType(server.LocalEndpoint, IPEndPoint).Port
        Dim replies = Threading.Tasks.Task.Run(
            Sub()
                Using client = server.AcceptTcpClient, stream = client.GetStream
                    ' The first reply is a proper block: "#6", a count of 000004, then four bytes.
                    ' The second starts with "X" and claims 100 bytes but carries only four.
                    ' SendSCPI4Bytes returns an empty array for it and leaves SCPIError at "".
                    For Each reply In {"#6000004abcd" & vbLf, "X6000100abcd" & vbLf}
                        ' Each reply is written only after a CR ends the command, so every reply
                        ' follows its own request.
                        Do Until stream.ReadByte = 13
                        Loop
                        stream.Write(Encoding.ASCII.GetBytes(reply), 0, reply.Length)
                    Next
                End Using
            End Sub)
        Environment.SetEnvironmentVariable("VISA_RESOURCES", "TEST0::INSTR=127.0.0.1:" & port)
        ' Setting mbsession directly sends the queries to this server without going through
        ' Connect2Device.
        mbsession = NationalInstruments.VisaNS.ResourceManager.GetLocalManager.Open("TEST0::INSTR")
        Assert.Equal(Encoding.ASCII.GetBytes("abcd"), SendSCPI4Bytes("DATA?"))
        Assert.Empty(SendSCPI4Bytes("DATA?"))
        Assert.Equal("", SCPIError)
        mbsession.Dispose()
        server.Stop()
    End Sub

    <Fact>
    Sub SaveIPAddressStoresTheAddressWhereItsKeyIsNew()
        ' The False argument means a missing key raises no error.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\CYRIREX\CurrentApp", False)
        sCurrentIP = "127.0.0.1"
        SaveIPAddress()
        Assert.Equal("127.0.0.1", Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CYRIREX\CurrentApp").GetValue("CurrentIP"))
    End Sub

    <Fact>
    Sub ClosingWhileRefreshingStopsItSavesTheSettingsAndTheNextStartLoadsThem()
        Reset()
        Dim rat = OpenRat()
        rat.Bounds = New Rectangle(30, 40, 900, 640)
        ' Closes the window inside a refresh, while it waits for the reply to its screen query.
        Dim asked = Instrument.ScreenQueries
        Dim closer As New Windows.Forms.Timer With {.Interval = 10}
        AddHandler closer.Tick,
            Sub()
                ' Waits until the first screen query after opening, so the close arrives while a
                ' refresh is in progress.
                If Instrument.ScreenQueries = asked Then Exit Sub
                closer.Dispose()
                ' Changed only after connecting, so the values stored below can come only from the
                ' close.
                RATRate = 4
                SendSCPIOverTCPIP = False
                sCurrentIP = "stored"
                rat.Close()
            End Sub
        closer.Start()
        Assert.True(Pump(Function() rat.IsDisposed))
        Assert.False(bConnected Or Scanning)
        asked = Instrument.ScreenQueries
        ' No screen queries arrive during the next 0.5 s, which shows that refreshing stopped with
        ' the close.
        Pump(Function() False, 0.5)
        Assert.Equal(asked, Instrument.ScreenQueries)
        Assert.Equal("stored", Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\LorvivelRAT").GetValue("CurrentIP"))
        RATRate = 2
        SendSCPIOverTCPIP = True
        ' Passing address Nothing leaves the dialog's text as it is, and ok:=False cancels. The
        ' window still loads the stored bounds and settings.
        rat = OpenRat(ok:=False, address:=Nothing)
        Assert.Equal(New Rectangle(30, 40, 900, 640), rat.Bounds)
        Assert.Equal(4, RATRate)
        Assert.False(SendSCPIOverTCPIP)
        Assert.Equal(Environment.GetCommandLineArgs(1), sCurrentIP)
        CloseRat(rat)
    End Sub
End Class
