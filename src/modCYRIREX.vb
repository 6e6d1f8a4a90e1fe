' Drives a remote instrument over VISA and holds the shared state of a remote-access front end:
' settings in the current user's registry, one message-based session, key-code constants and
' screen-capture helpers. LoadSettings has to run before SaveSettings, because only LoadSettings
' creates the registry key. Connect2Device opens mbsession over TCP/IP or USB, marks the link
' connected and then runs Authenticate. Authenticate's password exchange goes through the same
' send helpers, which do nothing while bConnected is False. Screen captures make the instrument
' save its display as a JPEG, pull that file back as a length-prefixed block through
' SendSCPI4Bytes, decode it and crop fixed or border-detected rectangles from it.
Imports Microsoft.Win32
Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Imports NationalInstruments.VisaNS


Module modCYRIREX
    ''' <summary>
    ''' Each value selects a fixed rectangle in CaptureScreenSection. Table and Dialog are then
    ''' narrowed further by border detection.
    ''' </summary>
    Public Enum eScreenRegions
        FullScreen
        DataRegion
        DataAndStatus
        SoftKeys
        HardKeys
        StatusRegion
        Table
        Dialog
        TitleBar

    End Enum

    'Rat APPLICATION ENCODING:
    Public Enum RatQuality
        Low = 1
        High = 0
    End Enum
    Public Enum COLORS
        MONOCHROME = 0
        COLOR = 1
    End Enum
    Public Const HARD_KEY_1_UP = 76
    Public Const HARD_KEY_2_UP = 75
    Public Const HARD_KEY_3_UP = 74
    Public Const HARD_KEY_4_UP = 73
    Public Const HARD_KEY_5_UP = 72
    Public Const HARD_KEY_6_UP = 255

    Public Const HARD_KEY_1_DOWN = 68
    Public Const HARD_KEY_2_DOWN = 67
    Public Const HARD_KEY_3_DOWN = 66
    Public Const HARD_KEY_4_DOWN = 65
    Public Const HARD_KEY_5_DOWN = 64
    Public Const HARD_KEY_6_DOWN = 254

    Public Const SOFT_KEY_1_UP = 9
    Public Const SOFT_KEY_2_UP = 10
    Public Const SOFT_KEY_3_UP = 42
    Public Const SOFT_KEY_4_UP = 41
    Public Const SOFT_KEY_5_UP = 44
    Public Const SOFT_KEY_6_UP = 40
    Public Const SOFT_KEY_7_UP = 30
    Public Const SOFT_KEY_8_UP = 62
    Public Const ESCAPE_KEY_UP = 8

    Public Const SOFT_KEY_1_DOWN = 1
    Public Const SOFT_KEY_2_DOWN = 2
    Public Const SOFT_KEY_3_DOWN = 34
    Public Const SOFT_KEY_4_DOWN = 33
    Public Const SOFT_KEY_5_DOWN = 36
    Public Const SOFT_KEY_6_DOWN = 32
    Public Const SOFT_KEY_7_DOWN = 22
    Public Const SOFT_KEY_8_DOWN = 54
    Public Const ESCAPE_KEY_DOWN = 0


    Public Const NUMERIC_KEY_0_UP = 56
    Public Const NUMERIC_KEY_1_UP = 57
    Public Const NUMERIC_KEY_2_UP = 61
    Public Const NUMERIC_KEY_3_UP = 58
    Public Const NUMERIC_KEY_4_UP = 29

    Public Const NUMERIC_KEY_5_UP = 27
    Public Const NUMERIC_KEY_6_UP = 26
    Public Const NUMERIC_KEY_7_UP = 25
    Public Const NUMERIC_KEY_8_UP = 28
    Public Const NUMERIC_KEY_9_UP = 24
    Public Const NUMERIC_KEY_SIGN_UP = 45
    Public Const NUMERIC_KEY_DECIMAL_UP = 60

    Public Const NUMERIC_KEY_0_DOWN = 48
    Public Const NUMERIC_KEY_1_DOWN = 49
    Public Const NUMERIC_KEY_2_DOWN = 53
    Public Const NUMERIC_KEY_3_DOWN = 50
    Public Const NUMERIC_KEY_4_DOWN = 21

    Public Const NUMERIC_KEY_5_DOWN = 19
    Public Const NUMERIC_KEY_6_DOWN = 18
    Public Const NUMERIC_KEY_7_DOWN = 17
    Public Const NUMERIC_KEY_8_DOWN = 20
    Public Const NUMERIC_KEY_9_DOWN = 16
    Public Const NUMERIC_KEY_SIGN_DOWN = 37
    Public Const NUMERIC_KEY_DECIMAL_DOWN = 52

    Public Const BACK_KEY_UP = 46
    Public Const BACK_KEY_DOWN = 38
    Public Const SHIFT_KEY_UP = 43
    Public Const SHIFT_KEY_DOWN = 35
    Public Const ENTER_KEY_UP = 59
    Public Const ENTER_KEY_DOWN = 51

    Public Const UP_KEY_UP = 14
    Public Const UP_KEY_DOWN = 6
    Public Const DOWN_KEY_UP = 13
    Public Const DOWN_KEY_DOWN = 5
    Public Const LEFT_KEY_UP = 11
    Public Const LEFT_KEY_DOWN = 3
    Public Const RIGHT_KEY_UP = 12
    Public Const RIGHT_KEY_DOWN = 4

    Public Const TWIDDLE_ENTER_KEY_UP = 95
    Public Const TWIDDLE_ENTER_KEY_DOWN = 87

    Public Const DEBUG_MODE_KEY = 160
    Public Const SERVICE_MODE_KEY = 161

    ''' <summary>
    ''' For every key defined here except the sixth hard key (254 and 255), adding this 8 to a down
    ''' code gives its up code. For example, SOFT_KEY_1 goes from 1 to 9 and ENTER from 51 to 59.
    ''' </summary>
    Public Const KEY_UP_MASK = 8
    ''' <summary>
    ''' At 256 this bit sits above every key code here, the largest being 255, so it can be added to
    ''' a key code without clashing with it.
    ''' </summary>
    Public Const TWIDDLE_MASK = 256

    Public Const TWIDDLE_CENTER = 50

    ''' <summary>
    ''' CaptureRemoteScreen calls this ANSI entry point with the Open verb and show command 1 to
    ''' open a saved capture in its associated program.
    ''' </summary>
    Public Declare Function ShellExecute Lib "shell32.dll" _
    Alias "ShellExecuteA" (ByVal hwnd As Integer, _
        ByVal lpOperation As String, _
        ByVal lpFile As String, _
        ByVal lpParameters As String, _
        ByVal lpDirectory As String, _
        ByVal nShowCmd As Integer) As Integer

    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" _
         (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Long, ByVal IntegerlParam As Integer) As Integer

    Public Declare Function Beep Lib "kernel32" _
             (ByVal dwFreq As Integer, ByVal dwDuration As Integer) As Integer
    Public Declare Function MessageBeep Lib "user32" _
        (ByVal BeepConstant As Integer) As Integer

    ''' <summary>
    ''' Window position and size, read by LoadSettings and written by SaveSettings.
    ''' </summary>
    Public MeLeft As Integer
    Public MeTop As Integer
    Public MeWidth As Integer
    Public MeHeight As Integer
    ''' <summary>
    ''' Starts at 1, the value of COLORS.COLOR.
    ''' </summary>
    Public RATColor As Integer = 1

    Public RATRate As Single = 2.0
    Public Product As String = ""
    Public ModelName As String = ""
    Public Scanning As Boolean = False
    ''' <summary>
    ''' IsValidIP rejects this default by exact comparison, so an address that was never loaded or
    ''' entered fails validation.
    ''' </summary>
    Public sCurrentIP As String = "0.0.0.0" ' To be updated with current IP address
    ''' <summary>
    ''' The VISA resource name that Connect2Device opens when SendSCPIOverTCPIP is False, of the
    ''' kind GetUSBDeviceList returns.
    ''' </summary>
    Public sUSBDevice As String = ""
    Public sUnitName As String = ""
    ''' <summary>
    ''' The one session shared by the send helpers. SendSCPI2USBResource swaps it out for a while,
    ''' and OnWriteComplete ends writes on whatever it holds at that moment.
    ''' </summary>
    Public mbsession As MessageBasedSession
    Public Sub LoadSettings(Optional Backup As Integer = 0)
        Dim KeyName As String = "Software\LorvivelRAT"
        Dim subKey As RegistryKey
        ' Creating the key first means OpenSubKey never returns Nothing below. It is also what
        ' lets SaveSettings open the key without creating it.
        Registry.CurrentUser.CreateSubKey(KeyName).Close()
        subKey = Registry.CurrentUser.OpenSubKey(KeyName, False)

        sCurrentIP = subKey.GetValue("CurrentIP", "0.0.0.0")
        MeLeft = subKey.GetValue("Left", MeLeft)
        MeTop = subKey.GetValue("Top", MeTop)
        MeWidth = subKey.GetValue("Width", MeWidth)
        MeHeight = subKey.GetValue("Height", MeHeight)

        ' SetValue stores a Single or a Boolean as text, so Rate and Connection come back as
        ' strings and are converted on assignment.
        RATRate = subKey.GetValue("Rate", RATRate)

        SendSCPIOverTCPIP = subKey.GetValue("Connection", SendSCPIOverTCPIP)
        subKey.Close()
        With My.Application.CommandLineArgs
            If .Count > 0 Then
                sCurrentIP = .Item(0)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Opens the key writable without creating it, so it relies on an earlier LoadSettings. If the
    ''' key is absent, OpenSubKey returns Nothing and the first SetValue throws.
    ''' </summary>
    Public Sub SaveSettings()
        Dim KeyName As String = "Software\LorvivelRAT"
        Dim subKey2 As RegistryKey
        subKey2 = Registry.CurrentUser.OpenSubKey(KeyName, True)
        subKey2.SetValue("CurrentIP", sCurrentIP)
        subKey2.SetValue("Left", MeLeft)
        subKey2.SetValue("Top", MeTop)
        subKey2.SetValue("Width", MeWidth)
        subKey2.SetValue("Height", MeHeight)
        subKey2.SetValue("Rate", RATRate)
        subKey2.SetValue("Connection", SendSCPIOverTCPIP)
        subKey2.Close()
    End Sub
    ''' <summary>
    ''' Writes only the address, to a second key that is created if missing and is separate from the
    ''' settings key above.
    ''' </summary>
    Public Sub SaveIPAddress()
        Dim subKey2 As RegistryKey
        subKey2 = Registry.CurrentUser.CreateSubKey("Software\CYRIREX\CurrentApp")
        subKey2.SetValue("CurrentIP", sCurrentIP)
        subKey2.Close()
    End Sub

    ''' <summary>
    ''' Commas are dropped first so thousands separators pass: "1,234.5" becomes 1234.5. Val then
    ''' reads up to the first character it cannot use, so "12V" gives 12.
    ''' </summary>
    Public Function rVal(Value As String) As Single
        Value = Replace(Value, ",", "")
        rVal = Val(Value)
    End Function

    ''' <summary>
    ''' Text that IsNumeric rejects gives 0 instead of the exception CSng would raise.
    ''' </summary>
    Public Function MyCSng(Value As String) As Single
        If IsNumeric(Value) Then
            MyCSng = CSng(Value)
        Else
            MyCSng = 0
        End If
    End Function
    ''' <summary>
    ''' Blocks the UI thread for the whole interval, pumping messages only before and after the
    ''' sleep. A value of 0.5 becomes a 500 ms sleep.
    ''' </summary>
    Public Sub Wait(TimeoutSeconds As Single)
        System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(1000 * TimeoutSeconds)
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Unlike Wait, this keeps pumping messages for the whole interval while it polls the clock.
    ''' Ticks are 100 ns, so dividing the difference by 10,000,000 gives seconds, and the loop ends
    ''' on the first check past TimeoutSeconds.
    ''' </summary>
    Public Sub Pause(TimeoutSeconds As Single)
        Dim StartTime As Date = Now
        Dim CurrentTime As Date
        Do
            System.Windows.Forms.Application.DoEvents()
            CurrentTime = Now
        Loop Until (CurrentTime.Ticks - StartTime.Ticks) / 10000000.0 > TimeoutSeconds
    End Sub

    ''' <summary>
    ''' Returns as soon as WaitWindow is hidden or the timeout passes, showing the remaining whole
    ''' seconds in lblStress. DateDiff counts second boundaries crossed. With a 10 second timeout
    ''' the label reads 7 sec. after three boundaries, and the strict greater-than test keeps
    ''' looping until 11 have passed.
    ''' </summary>
    Public Sub Wait4Window(TimeoutSeconds As Single, ByRef WaitWindow As Form, ByRef lblStress As ToolStripStatusLabel)
        Dim StartTime As Date = Now
        Dim SecsLeft As Integer = 0
        Do
            System.Windows.Forms.Application.DoEvents()
            If Not WaitWindow.Visible Then Exit Do
            SecsLeft = TimeoutSeconds - DateDiff(DateInterval.Second, StartTime, Now)
            lblStress.Text = Math.Max(0, SecsLeft).ToString("#0 sec.")
        Loop Until DateDiff(DateInterval.Second, StartTime, Now) > TimeoutSeconds
    End Sub

    ''' <summary>
    ''' True is returned for keys that are not to be typed as they are. A decimal point is refused
    ''' only when the text already has one and not all of the text is selected. A sign key negates
    ''' the box's value instead, so 3.5 becomes -3.5. Any other key is refused unless it is a digit
    ''' or backspace.
    ''' </summary>
    Public Function TestKey(FocusBox As TextBox, k As Char) As Boolean
        If k = "." Then
            TestKey = (FocusBox.Text.IndexOf(".") > -1) And Not FocusBox.SelectedText.Length = FocusBox.Text.Length
            Exit Function
        ElseIf k = "-" Or k = "+" Then
            Dim Temp As Single = -Val(FocusBox.Text)
            FocusBox.Text = (Temp).ToString
            TestKey = True
            Exit Function
        End If
        TestKey = Not IsNumeric(k) And Not k = ControlChars.Back
    End Function

    ''' <summary>
    ''' The thresholds are decimal while the divisors are binary: 1500 bytes gives 1500 / 1024 = 1.5
    ''' KB, and 999 stays 999 Bytes.
    ''' </summary>
    Public Function FileSize(Bytes As Long) As String
        If Bytes < 1000 Then
            FileSize = Bytes.ToString("#,##0 Bytes")
        ElseIf Bytes < 1000000 Then
            FileSize = (Bytes / 1024.0).ToString("#,##0.0 KB")
        ElseIf Bytes < 1000000000 Then
            FileSize = (Bytes / (1024 * 1024.0)).ToString("#,##0.0 MB")
        Else
            FileSize = (Bytes / (1024 * 1024 * 1024.0)).ToString("#,##0.0 GB")
        End If

    End Function

    ''' <summary>
    ''' TryParse also accepts IPv6 text and short numeric forms, so this checks syntax only.
    ''' </summary>
    Public Function IsValidIP(ByVal addr As String) As Boolean
        Dim bIPValid As Boolean = False

        If String.IsNullOrEmpty(addr) Then
            bIPValid = False
        ElseIf addr.Equals("0.0.0.0") Then
            bIPValid = False
        Else
            Dim parsed As System.Net.IPAddress = Nothing
            bIPValid = System.Net.IPAddress.TryParse(addr, parsed)
        End If
        Return bIPValid

    End Function


    ''' <summary>
    ''' Lists every VISA resource, keeps those whose name contains USB, and opens each one while
    ''' sending it *IDN?. A failed resource search gives an empty array. A search with no matching
    ''' name gives one Nothing element, because the final ReDim always keeps index 0.
    ''' </summary>
    Public Function GetUSBDeviceList() As String()
        Dim ResList() As String = {}
        Dim USBNames() As String
        Try
            ResList = ResourceManager.GetLocalManager.FindResources("?*")
        Catch ex As Exception
            Return ResList
        End Try
        ' Sized to the full resource count, then trimmed to the j matches at the end.
        ReDim USBNames(ResList.Length - 1)
        Dim j As Integer = 0
        For Each Dev In ResList
            If Dev.Contains("USB") Then

                If USBNames.Length <= j Then ReDim Preserve USBNames(j + 1)
                USBNames(j) = Dev
                j += 1
                Dim DevSession As MessageBasedSession = ResourceManager.GetLocalManager.Open(Dev)

                Dim UnitInfo As String = SendSCPI2USBResource("*IDN?", Dev)
                ' An *IDN? reply is comma-separated. The second field, shortened when it holds a
                ' slash, becomes the name, and the third and fourth fields, when present, add
                ' serial and package text, as in "X (SN: 123, Package: P)".
                Dim Fields() As String = UnitInfo.Split(",")
                If Fields.Length > 1 Then
                    If Fields(1).Contains("/") Then
                        UnitInfo = Fields(1).Substring(0, Fields(1).IndexOf("/") - 1).Trim
                    Else
                        UnitInfo = Fields(1).Trim
                    End If

                    If Fields.Length > 2 Then
                        UnitInfo += " (SN: " & Fields(2)
                        If Fields.Length > 3 Then
                            UnitInfo += ", Package: " & Fields(3)
                        End If
                        UnitInfo += ")"
                    End If
                End If
                DevSession.Dispose()
            End If
        Next
        ReDim Preserve USBNames(Math.Max(j - 1, 0))
        Return USBNames
    End Function

    ''' <summary>
    ''' Opens mbsession either to the TCP/IP resource TCPIP0::&lt;address&gt;::inst0::INSTR or to
    ''' the stored USB resource name, then authenticates. Any exception that reaches this method is
    ''' shown in a message box and gives False.
    ''' </summary>
    Public Function Connect2Device() As Boolean
        Connect2Device = False
        Try
            If SendSCPIOverTCPIP Then
                Dim strScopeID As String
                Dim rsMgr As ResourceManager = ResourceManager.GetLocalManager()
                strScopeID = "TCPIP0::" & sCurrentIP & "::inst0::INSTR"
                mbsession = rsMgr.Open(strScopeID)
            Else
                mbsession = ResourceManager.GetLocalManager.Open(sUSBDevice)
            End If
            mbsession.DefaultBufferSize = 8194
            ' The session must count as connected before Authenticate runs, because the password
            ' entry goes through Send2SCPI, which returns at once while bConnected is False.
            bConnected = True
            Connect2Device = Authenticate()
        Catch ex As Exception
            MsgBox("Communication Error:" & vbCrLf _
            & ex.Message, MsgBoxStyle.Critical)
        End Try
        ' The connection counts as open only when login succeeded. Any exception leaves it False, and
        ' a session opened for a failed login is released.
        If bConnected And Not Connect2Device Then DisconnectDevice()
        bConnected = Connect2Device
    End Function

    ''' <summary>
    ''' Always reports True. mbsession keeps the disposed session, so bConnected is what
    ''' SendSCPICommand, SendSCPIQuery and Send2SCPI check before using it.
    ''' </summary>
    Public Function DisconnectDevice() As Boolean
        mbsession.Dispose()
        bConnected = False
        DisconnectDevice = True
    End Function

    ''' <summary>
    ''' Any reply containing ERROR, in any case, becomes empty, and Authenticate treats an empty
    ''' reply as no password protection. Exceptions from the write or the read, including the
    ''' one-second timeout, are not caught here.
    ''' </summary>
    Private Function QuickSCPIQuery(command As String) As String
        mbsession.Timeout = 1000
        mbsession.Write(command)
        Dim Response As String = mbsession.ReadString()
        If Response.ToUpper.Contains("ERROR") Then Response = ""
        QuickSCPIQuery = Response

    End Function
    ''' <summary>
    ''' Starts as True, so an empty or error status reply, or a non-numeric one whose
    ''' FormatException is ignored, counts as logged in. A positive state shows the password dialog
    ''' until the device reports acceptance with a reply containing 1, ON or TRUE, and a wrong
    ''' password shows the dialog again. Cancelling disconnects and returns False. Because
    ''' DisconnectDevice clears bConnected, Connect2Device does not disconnect a second time. Any
    ''' other exception inside the Try returns False.
    ''' </summary>
    Public Function Authenticate() As Boolean
        Authenticate = True
        ' This query sits outside the Try, so a timeout here propagates to Connect2Device.
        Dim Response = QuickSCPIQuery("SYSTem:PASSword:STATus?")
        If Response.Length > 0 Then
            Try
                Dim State = Convert.ToInt32(Response)

                If State > 0 Then
                    Dim ShowDlg As Boolean = True
                    Do While ShowDlg
                        Dim f As New frmPassword
                        If f.ShowDialog = Windows.Forms.DialogResult.OK Then
                            ' The password goes between double quotes as a string parameter, and
                            ' no reply is awaited.
                            Send2SCPI("SYSTem:PASSword:ENTer " & ControlChars.Quote & f.txtPassword.Text & ControlChars.Quote, False, 1000)
                            Response = QuickSCPIQuery("SYSTem:PASSword:ENTer?")
                            If Response.Contains("1") Or Response.ToUpper.Contains("ON") Or Response.ToUpper.Contains("TRUE") Then
                                ShowDlg = False
                            End If
                        Else
                            DisconnectDevice()
                            ShowDlg = False
                            Authenticate = False
                        End If
                    Loop
                End If
            Catch FormatEx As FormatException

            Catch ex As Exception

                Return False
            End Try
        End If

    End Function

    ''' <summary>
    ''' Does nothing when not connected and discards write errors. Cmd is sent as given, with no
    ''' terminator added, unlike Send2SCPI and SendSCPI4Bytes.
    ''' </summary>
    Public Sub SendSCPICommand(Cmd As String)


        If Not bConnected Then

            Exit Sub
        End If

        Try
            mbsession.Write(Cmd)
        Catch ex As Exception


        End Try

    End Sub
    ''' <summary>
    ''' Timeout is in seconds: 5 sets a 5000 ms session timeout, which stays on the shared session
    ''' for later calls that set none of their own. An empty string comes back when not connected or
    ''' when the write or read fails.
    ''' </summary>
    Public Function SendSCPIQuery(Cmd As String, Timeout As Integer) As String
        SendSCPIQuery = ""
        If Not bConnected Then

            Exit Function
        End If
        mbsession.DefaultBufferSize = 8194
        mbsession.Timeout = 1000 * Timeout
        Try
            mbsession.Write(Cmd)
            Return mbsession.ReadString()
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Send2SCPI and SendSCPI4Bytes clear this at the start, and SendSCPI4Bytes puts an exception
    ''' message in it.
    ''' </summary>
    Public SCPIError As String = ""

    ''' <summary>
    ''' Chooses the transport in Connect2Device and is saved as Connection.
    ''' </summary>
    Public SendSCPIOverTCPIP As Boolean = True
    Public bConnected As Boolean = False

    ''' <summary>
    ''' Sends one line, optionally reads the reply, and mirrors both into Log, which is treated as a
    ''' ListView through late binding. A line feed is appended when missing. Timeout is in seconds
    ''' and is applied only when a reply is awaited.
    ''' </summary>
    Public Function Send2SCPI(Cmd As String, Wait4Reply As Boolean, Timeout As Integer, Optional Log As Object = Nothing) As String
        Dim LstView As ListViewItem

        Dim result As String = ""
        Dim resultLines() As String
        SCPIError = ""
        ' The directory-tree command always waits for its reply, whatever the caller passes.
        If Cmd.Equals("BASe:DIRectory:TREE", StringComparison.CurrentCultureIgnoreCase) Then Wait4Reply = True

        If Not Cmd.EndsWith(vbLf) Then Cmd = Cmd & vbLf

        If Not IsNothing(Log) Then


            LstView = Log.Items.Add(Cmd.Replace(vbCr, "").Replace(vbLf, ""))
            LstView.BackColor = Color.White

        End If

        ' The command is already logged at this point, so even a call made while disconnected
        ' leaves a row before returning an empty string.
        If Not bConnected Then

            Return result
        End If
        Try
            mbsession.DefaultBufferSize = 8194

            Try
                ' The write starts asynchronously and OnWriteComplete ends it on mbsession, while
                ' the read follows straight away on this thread.
                mbsession.BeginWrite(Cmd, AddressOf OnWriteComplete, Cmd.Length)
                If Wait4Reply Then
                    mbsession.Timeout = 1000 * Timeout
                    result = mbsession.ReadString()
                End If

            Catch ex As Exception
                result = ""
            End Try
            If Not IsNothing(Log) Then

                If SCPIError.Length = 0 Then
                    If result.Length > 0 Then
                        ' Splitting at carriage returns and then removing line feeds turns a reply
                        ' of A, CR, LF, B into two rows, A and B.
                        resultLines = result.Split(vbCr)
                        For Each Line As String In resultLines
                            LstView = Log.Items.Add(Line.Replace(vbLf, ""))
                            LstView.BackColor = Color.FloralWhite
                        Next

                    End If
                Else
                    LstView = Log.Items.Add(SCPIError)
                    LstView.BackColor = Color.Salmon
                End If

                Log.Items(Log.Items.Count - 1).EnsureVisible()
            End If

        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Receive buffer for block reads. SendSCPI4Bytes writes it, and so does the OnReadBytes
    ''' callback, which also sets bmpReadComplete.
    ''' </summary>
    Dim bmpBytes() As Byte
    Dim bmpReadComplete As Boolean = False

    ''' <summary>
    ''' Reads a binary block reply, such as a file from MMEMory:DATA?. Unlike Send2SCPI, it ends the
    ''' command with a carriage return, uses a 550000-byte buffer and a 5 second timeout, and waits
    ''' a quarter second before reading. Any failure, including having no session, leaves SCPIError
    ''' set and returns an empty array.
    ''' </summary>
    Public Function SendSCPI4Bytes(Cmd As String) As Byte()
        Dim DumpBytes() As Byte = {}
        Dim asciiEncoding As New System.Text.ASCIIEncoding
        SCPIError = ""

        Try
            If Not Cmd.EndsWith(vbCr) Then
                Cmd = Cmd & vbCr
            End If

            bmpReadComplete = False
            mbsession.DefaultBufferSize = 550000

            mbsession.Timeout = 5000
            mbsession.Write(Cmd)


            Pause(0.25)

            bmpBytes = mbsession.ReadByteArray

            'Skip the 8-byte header; bytes 2 to 7 hold the number of data bytes that follow.
            If bmpBytes.Length >= 8 Then
                Dim TextString As String = asciiEncoding.GetString(bmpBytes, 2, 6)
                If IsNumeric(TextString) Then
                    Dim nText As Integer = Val(TextString)
                    Console.WriteLine(nText.ToString)
                    ' The count must fit within what arrived. A header whose bytes 2 to 7 read
                    ' 001024 needs at least 1032 bytes and copies 1024 of them starting at offset
                    ' 8. A count of 0 gives an empty array, and a count larger than the data
                    ' leaves the result empty.
                    If nText >= 0 AndAlso nText <= bmpBytes.Length - 8 Then
                        ReDim DumpBytes(nText - 1)
                        Array.Copy(bmpBytes, 8, DumpBytes, 0, nText)
                    End If
                End If

            End If

            ' Drops the module's reference to the large reply so it is not held between calls.
            ReDim bmpBytes(0)

        Catch ex As Exception
            SCPIError = ex.Message
        End Try
        SendSCPI4Bytes = DumpBytes
    End Function

    ''' <summary>
    ''' Queries a resource other than the connected one through a short-lived session with a 10
    ''' second read timeout. A read failure gives an empty string.
    ''' </summary>
    Public Function SendSCPI2USBResource(Cmd As String, ThisResource As String) As String
        Dim result As String = ""
        If Not Cmd.EndsWith(vbCr) Then Cmd = Cmd & vbCr
        ' The connected session, if any, is put back at the end.
        Dim ConnectedSession As MessageBasedSession = mbsession
        ' The temporary session goes into mbsession because OnWriteComplete ends writes on
        ' mbsession. If Open throws, the assignment never happens and the connected session stays
        ' in place.
        mbsession = ResourceManager.GetLocalManager.Open(ThisResource)
        mbsession.DefaultBufferSize = 8194
        mbsession.BeginWrite(Cmd, AddressOf OnWriteComplete, Cmd.Length)
        System.Windows.Forms.Application.DoEvents()
        Try
            mbsession.Timeout = 10000
            mbsession.DefaultBufferSize = 60000
            result = mbsession.ReadString()
        Catch ex As Exception
            result = ""
        End Try
        mbsession.Dispose()
        mbsession = ConnectedSession
        Return result
    End Function


    ''' <summary>
    ''' Callback for BeginWrite. It completes the write on whatever mbsession holds when it runs and
    ''' discards any error.
    ''' </summary>
    Private Sub OnWriteComplete(result As IAsyncResult)
        Try
            mbsession.EndWrite(result)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Callback that stores a finished asynchronous byte read in bmpBytes and sets bmpReadComplete.
    ''' An error leaves both unchanged.
    ''' </summary>
    Private Sub OnReadBytes(result As IAsyncResult)

        Try
            bmpBytes = mbsession.EndReadByteArray(result)
            bmpReadComplete = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fetches the whole instrument screen and saves it to Filename, creating its folder if needed.
    ''' Optionally it opens the image and copies it to the clipboard. SetImage is tried up to three
    ''' times because it throws while another program holds the clipboard, and the first success
    ''' ends the loop.
    ''' </summary>
    Public Sub CaptureRemoteScreen(Filename As String, bOpen As Boolean, b2Clipboard As Boolean, Optional ByVal bHighQ As Boolean = True)

        Dim bmpScrap As Bitmap = CaptureScreenSection(eScreenRegions.FullScreen)
        If Not Directory.Exists(Path.GetDirectoryName(Filename)) Then
            MkDir(Path.GetDirectoryName(Filename))
        End If

        bmpScrap.Save(Filename)

        If bOpen Then
            Call ShellExecute(0, "Open", Filename, "", "", 1)
        End If
        Dim i As Integer
        If b2Clipboard Then
            For i = 0 To 2
                Try
                    Clipboard.SetImage(bmpScrap)
                Catch ex As Exception
                    Continue For
                End Try
                Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rectangles are x, y, width and height on the instrument's screen image. For example,
    ''' SoftKeys starts at x 666, where DataAndStatus ends (0 plus 666). The initial 2 by 2 bitmap
    ''' comes back only for a value outside the enum, since every member has a case.
    ''' </summary>
    Public Function CaptureScreenSection(ScreenRegion As eScreenRegions) As Bitmap
        Dim ScreenRect As Rectangle = New Rectangle(0, 0, 799, 599)
        Dim bmpScreenCap As New Bitmap(2, 2)
        Select Case ScreenRegion
            Case eScreenRegions.FullScreen
                ScreenRect = New Rectangle(0, 0, 799, 599)
                bmpScreenCap = CaptureScreenRegion(ScreenRect)
            Case eScreenRegions.DataRegion
                ' The data region spans y 28 to 572, where the hard key strip begins.
                ScreenRect = New Rectangle(108, 28, 558, 544)
                bmpScreenCap = CaptureScreenRegion(ScreenRect)
            Case eScreenRegions.SoftKeys
                ScreenRect = New Rectangle(666, 1, 134, 570)
                bmpScreenCap = CaptureScreenRegion(ScreenRect)
            Case eScreenRegions.HardKeys
                ScreenRect = New Rectangle(0, 572, 798, 28)
                bmpScreenCap = CaptureScreenRegion(ScreenRect)
            Case eScreenRegions.StatusRegion
                ScreenRect = New Rectangle(0, 28, 106, 544)
                bmpScreenCap = CaptureScreenRegion(ScreenRect)
            Case eScreenRegions.DataAndStatus
                ScreenRect = New Rectangle(0, 27, 666, 544)
                bmpScreenCap = CaptureScreenRegion(ScreenRect)

            Case eScreenRegions.Table
                ScreenRect = New Rectangle(108, 28, 558, 544)
                bmpScreenCap = CaptureScreenRegion(ScreenRect)
                ' The coordinates found here are relative to the crop, which is why the second cut
                ' is taken from bmpScreenCap and not from the full screen.
                ScreenRect = FindColorBorders(bmpScreenCap, Color.FromArgb(250, 250, 100), Color.FromArgb(160, 200, 250))
                bmpScreenCap = BitmapFromRectangle(bmpScreenCap, ScreenRect)
            Case eScreenRegions.Dialog
                ScreenRect = New Rectangle(10, 28, 558, 544)
                bmpScreenCap = CaptureScreenRegion(ScreenRect)
                ScreenRect = FindColorBorders(bmpScreenCap, Color.FromArgb(192, 192, 192), Color.FromArgb(0, 128, 128))
                bmpScreenCap = BitmapFromRectangle(bmpScreenCap, ScreenRect)
            Case eScreenRegions.TitleBar
                ScreenRect = New Rectangle(0, 0, 666, 26)
                bmpScreenCap = CaptureScreenRegion(ScreenRect)


        End Select
        Return bmpScreenCap
    End Function

    Public Function BitmapFromRectangle(bmpSource As Bitmap, bmpRegion As Rectangle) As Bitmap
        Return Copy(bmpSource, bmpRegion)
    End Function

    ''' <summary>
    ''' The output takes the section's size: (108, 28, 558, 544) gives a 558 by 544 bitmap holding
    ''' the source pixels from x 108 and y 28 onward.
    ''' </summary>
    Public Function Copy(ByVal srcBitmap As Bitmap, ByVal section As Rectangle) As Bitmap

        ' Create the new bitmap and associated graphics object
        Dim bmp = New Bitmap(section.Width, section.Height)
        Dim g As Graphics = Graphics.FromImage(bmp)

        ' Draw the specified section of the source bitmap to the new one
        g.DrawImage(srcBitmap, 0, 0, section, GraphicsUnit.Pixel)

        ' Clean up
        g.Dispose()

        ' Return the bitmap
        Return bmp

    End Function
    ''' <summary>
    ''' Finds the box outlined in Color1 or Color2 by scanning inward from each edge for the first
    ''' column or row holding more than ConsecutiveMin matching pixels in a row, so at least 26. A
    ''' pixel matches when its summed R, G and B distance to either colour is under 20
    ''' and it equals its inner neighbour. For example (245,250,110) against
    ''' (250,250,100) gives 5+0+10=15, which matches.
    ''' </summary>
    Public Function FindColorBorders(bmpSource As Bitmap, Color1 As Color, Color2 As Color) As Rectangle
        Dim FoundBorder As Boolean = False
        Dim ThisColor As Color
        Dim TestColor1 As Boolean = False
        Dim TestColor2 As Boolean = False
        Dim j As Integer = 0
        Dim FoundX1 As Boolean = False
        Dim FoundY2 As Boolean = False
        Dim X1 As Integer = 0
        Dim Y1 As Integer = 0
        Dim X2 As Integer = 0
        Dim Y2 As Integer = 0
        Dim Consecutive As Integer = 0
        Dim ConsecutiveMin As Integer = 25

        FoundBorder = False
        TestColor1 = False
        TestColor2 = False
        Consecutive = 0
        X1 = 0
        ' Left edge: columns are scanned from x 0, each pixel compared with its right neighbour.
        ' The loop stops on the first qualifying column, leaving X1 there.
        For X1 = 0 To bmpSource.Width - 2
            For Y1 = 0 To bmpSource.Height - 1
                ThisColor = bmpSource.GetPixel(X1, Y1)
                FoundBorder = ThisColor.Equals(bmpSource.GetPixel(X1 + 1, Y1))
                TestColor1 = Math.Abs(CInt(ThisColor.R) - Color1.R) + _
                        Math.Abs(CInt(ThisColor.G) - Color1.G) + _
                        Math.Abs(CInt(ThisColor.B) - Color1.B) < 20
                TestColor2 = Math.Abs(CInt(ThisColor.R) - Color2.R) + _
                            Math.Abs(CInt(ThisColor.G) - Color2.G) + _
                            Math.Abs(CInt(ThisColor.B) - Color2.B) < 20
                If (TestColor1 Or TestColor2) And FoundBorder Then
                    Consecutive += 1
                Else
                    Consecutive = 0
                End If
                If Consecutive > ConsecutiveMin Then Exit For
            Next
            If Consecutive > ConsecutiveMin Then Exit For
        Next
        Consecutive = 0
        TestColor1 = False
        TestColor2 = False
        X2 = bmpSource.Width
        ' Right edge: scanned from the last column back toward X1, comparing each pixel with its
        ' left neighbour. If the left scan found nothing, X1 ends at Width - 1, this loop never
        ' runs, and X2 equals X1.
        For X2 = bmpSource.Width - 1 To X1 + 1 Step -1
            For Y1 = 0 To bmpSource.Height - 1
                ThisColor = bmpSource.GetPixel(X2, Y1)
                FoundBorder = ThisColor.Equals(bmpSource.GetPixel(X2 - 1, Y1))
                TestColor1 = Math.Abs(CInt(ThisColor.R) - Color1.R) + _
                        Math.Abs(CInt(ThisColor.G) - Color1.G) + _
                        Math.Abs(CInt(ThisColor.B) - Color1.B) < 20
                TestColor2 = Math.Abs(CInt(ThisColor.R) - Color2.R) + _
                            Math.Abs(CInt(ThisColor.G) - Color2.G) + _
                            Math.Abs(CInt(ThisColor.B) - Color2.B) < 20
                If (TestColor1 Or TestColor2) And FoundBorder Then
                    Consecutive += 1
                Else
                    Consecutive = 0
                End If
                If Consecutive > ConsecutiveMin Then Exit For
            Next
            If Consecutive > ConsecutiveMin Then Exit For
        Next
        Consecutive = 0
        TestColor1 = False
        TestColor2 = False
        j = 0
        ' Top edge: j runs over rows, Y2 is reused as the column index, and each pixel is compared
        ' with the one below it.
        For j = 0 To bmpSource.Height - 2
            For Y2 = 0 To bmpSource.Width - 1
                ThisColor = bmpSource.GetPixel(Y2, j)
                FoundBorder = ThisColor.Equals(bmpSource.GetPixel(Y2, j + 1))
                TestColor1 = Math.Abs(CInt(ThisColor.R) - Color1.R) + _
                        Math.Abs(CInt(ThisColor.G) - Color1.G) + _
                        Math.Abs(CInt(ThisColor.B) - Color1.B) < 20
                TestColor2 = Math.Abs(CInt(ThisColor.R) - Color2.R) + _
                            Math.Abs(CInt(ThisColor.G) - Color2.G) + _
                            Math.Abs(CInt(ThisColor.B) - Color2.B) < 20
                If (TestColor1 Or TestColor2) And FoundBorder Then
                    Consecutive += 1
                Else
                    Consecutive = 0
                End If
                If Consecutive > ConsecutiveMin Then Exit For
            Next
            If Consecutive > ConsecutiveMin Then Exit For
        Next
        Consecutive = 0
        TestColor1 = False
        TestColor2 = False
        Y2 = 0
        ' Bottom edge: scanned upward as far as j + 1, with Y1 reused as the column index.
        For Y2 = bmpSource.Height - 1 To j + 1 Step -1
            For Y1 = 0 To bmpSource.Width - 1
                ThisColor = bmpSource.GetPixel(Y1, Y2)
                FoundBorder = ThisColor.Equals(bmpSource.GetPixel(Y1, Y2 - 1))
                TestColor1 = Math.Abs(CInt(ThisColor.R) - Color1.R) + _
                        Math.Abs(CInt(ThisColor.G) - Color1.G) + _
                        Math.Abs(CInt(ThisColor.B) - Color1.B) < 20
                TestColor2 = Math.Abs(CInt(ThisColor.R) - Color2.R) + _
                            Math.Abs(CInt(ThisColor.G) - Color2.G) + _
                            Math.Abs(CInt(ThisColor.B) - Color2.B) < 20
                If (TestColor1 Or TestColor2) And FoundBorder Then
                    Consecutive += 1
                Else
                    Consecutive = 0
                End If
                If Consecutive > ConsecutiveMin Then Exit For
            Next
            If Consecutive > ConsecutiveMin Then Exit For
        Next
        ' Any scan that finds nothing leaves the near and far indexes equal, as traced for X1 and
        ' X2, so the whole bitmap is returned instead. For a box found at x 10 and x 200, the
        ' width of 190 covers columns 10 to 199, leaving out the right and bottom border lines.
        If j = Y2 Or X1 = X2 Then
            X1 = 0
            X2 = bmpSource.Width
            j = 0
            Y2 = bmpSource.Height
        End If
        Return New Rectangle(X1, j, X2 - X1, Y2 - j)
    End Function
    ''' <summary>
    ''' Each call has the instrument store its screen as the JPEG file atm, waits three seconds,
    ''' reads the file back with MMEMory:DATA? and crops CapRec from the decoded image, so every
    ''' region costs a full transfer. If decoding fails, the blank 800 by 600 bitmap is cropped
    ''' instead. If no bytes arrive, that blank bitmap is returned uncropped.
    ''' </summary>
    Public Function CaptureScreenRegion(CapRec As Rectangle) As Bitmap
        Dim bmpScreenCap As New Bitmap(800, 600)

        Send2SCPI("MMEMory:STORe:JPEG ""atm""", False, 5)
        Pause(3)
        Dim RxBytes = SendSCPI4Bytes("MMEMory:DATA? ""atm.jpg""")
        ' The raw reply bytes are written to a temp file on every call, before the empty check.
        File.WriteAllBytes(Path.Combine(Path.GetTempPath, "whatever.bytes"), RxBytes)
        If RxBytes.Length > 0 Then
            Dim stream As New MemoryStream(RxBytes)
            Try
                bmpScreenCap = New Bitmap(stream)
            Catch ex As Exception

            End Try
            CaptureScreenRegion = BitmapFromRectangle(bmpScreenCap, CapRec)
            ' The cropped result is also saved as atm.jpg in the temp folder, replacing the
            ' previous one.
            CaptureScreenRegion.Save(Path.Combine(Path.GetTempPath, "atm.jpg"))
            ' The decoded bitmap reads from the stream, so it is closed only after the crop.
            stream.Close()
        Else
            CaptureScreenRegion = bmpScreenCap


        End If
    End Function
End Module
