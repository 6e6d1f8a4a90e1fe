Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The instrument stand-in, run in this process, and helpers that drive the program's windows as a
''' user would: they raise the controls' own events and answer the dialogs that come up.
''' </summary>
Module Harness
    Friend Listener As TcpListener
    Private ReadOnly Answered As New HashSet(Of Form)
    Private ReadOnly Pending As New List(Of Windows.Forms.Timer)

    ''' <summary>
    ''' Starts the stand-in once and leaves the program disconnected with its first settings stored,
    ''' whatever was stored before, the key log empty and no dialog answer pending from an earlier test.
    ''' </summary>
    Sub Reset()
        Pending.ForEach(Sub(ticker) ticker.Dispose())
        Pending.Clear()
        If Listener Is Nothing Then Listener = Instrument.Listen()
        Instrument.Password = ""
        Instrument.EmptyScreens = 0
        Instrument.NotReady = False
        SyncLock Instrument.KeyCodes
            Instrument.KeyCodes.Clear()
        End SyncLock
        If bConnected Then DisconnectDevice()
        LoadSettings()
        Scanning = False
        SendSCPIOverTCPIP = True
        sCurrentIP = "127.0.0.1"
        RATColor = COLORS.COLOR
        RATRate = 2
        ' The window's own bounds, as frmRAT_Load takes them where nothing is stored.
        Using rat As New frmRAT
            MeLeft = rat.Left
            MeTop = rat.Top
            MeWidth = rat.Width
            MeHeight = rat.Height
        End Using
        SaveSettings()
        Environment.SetEnvironmentVariable("VISA_RESOURCES", Nothing)
    End Sub

    Function Received() As Integer()
        SyncLock Instrument.KeyCodes
            Return Instrument.KeyCodes.ToArray
        End SyncLock
    End Function

    ''' <summary>Answers the next modal dialog of type T that comes up on this thread.</summary>
    Sub Answer(Of T As Form)(fill As Action(Of T))
        Dim ticker As New Windows.Forms.Timer With {.Interval = 20}
        AddHandler ticker.Tick,
            Sub()
                For Each f In Application.OpenForms.OfType(Of T).ToArray
                    If f.Modal AndAlso f.Visible AndAlso Answered.Add(f) Then
                        ticker.Dispose()
                        fill(f)
                        Exit For
                    End If
                Next
            End Sub
        Pending.Add(ticker)
        ticker.Start()
    End Sub

    ''' <summary>
    ''' Opens the program's window; the connection dialog gets the address, unless it is Nothing,
    ''' and rate 0.
    ''' </summary>
    Function OpenRat(Optional ok As Boolean = True, Optional address As String = "127.0.0.1") As frmRAT
        Dim rat As New frmRAT
        Answer(Of frmConnection)(
            Sub(f)
                If address IsNot Nothing Then f.txtIPAddress.Text = address
                f.nudRefreshRate.Value = 0
                If ok Then f.AcceptButton.PerformClick() Else f.CancelButton.PerformClick()
            End Sub)
        rat.Show()
        Return rat
    End Function

    ''' <summary>Closes the window through the program's own close.</summary>
    Sub CloseRat(rat As frmRAT)
        rat.Close()
        rat.Dispose()
        If bConnected Then DisconnectDevice()
    End Sub

    ''' <summary>Processes window messages until the condition holds or the time runs out.</summary>
    Function Pump(condition As Func(Of Boolean), Optional seconds As Double = 5) As Boolean
        Dim deadline = Now.AddSeconds(seconds)
        Do Until condition() OrElse Now > deadline
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return condition()
    End Function

    ''' <summary>Raises an event of a control through its own On... method.</summary>
    Sub Raise(target As Control, method As String, e As EventArgs)
        target.GetType.GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, {e})
    End Sub

    Sub Press(target As Control, Optional x As Integer = 0, Optional y As Integer = 0)
        Raise(target, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        Raise(target, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub
End Module
