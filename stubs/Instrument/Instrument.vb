' Stand-in for the SCPI instrument that SCPI Rat controls: it listens on 127.0.0.1:5025, the raw
' SCPI socket, serves each connection on its own thread, prints every command it receives and
' answers the commands the program sends. Start: mono Instrument.exe [--password WORD]
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module Instrument
    ''' <summary>The word SYSTem:PASSword:ENTer must give; empty when none is needed.</summary>
    Public Password As String = ""
    ''' <summary>The key codes received by BASe:KEYpress, oldest first.</summary>
    Public ReadOnly KeyCodes As New List(Of Integer)
    ''' <summary>The number of SYSTem:SCREen? received.</summary>
    Public ScreenQueries As Integer
    ''' <summary>How many SYSTem:SCREen? get an empty block, as from a busy instrument.</summary>
    Public EmptyScreens As Integer
    ''' <summary>While set, *IDN? gets an error reply, as from an instrument still starting up.</summary>
    Public NotReady As Boolean
    Private ReadOnly Files As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)

    Sub Main(args As String())
        If args.Length > 1 AndAlso args(0) = "--password" Then Password = args(1)
        Listen()
        Console.WriteLine("Instrument stand-in listening on 127.0.0.1:5025")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Accepts connections until the returned listener is stopped.</summary>
    Public Function Listen() As TcpListener
        Dim listener As New TcpListener(IPAddress.Loopback, 5025)
        listener.Start()
        Dim accept As New Thread(
            Sub()
                Try
                    Do
                        Dim client = listener.AcceptTcpClient()
                        Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                        worker.Start()
                    Loop
                Catch ex As Exception When TypeOf ex Is SocketException Or TypeOf ex Is ObjectDisposedException
                End Try
            End Sub) With {.IsBackground = True}
        accept.Start()
        Return listener
    End Function

    ''' <summary>A command ends at a line feed or a carriage return.</summary>
    Private Sub Serve(client As TcpClient)
        Dim stream = client.GetStream()
        Dim entered As Boolean = False
        Dim line As New StringBuilder
        Try
            Do
                Dim b = stream.ReadByte()
                If b < 0 Then Exit Do
                If b <> 10 And b <> 13 Then
                    line.Append(ChrW(b))
                    Continue Do
                End If
                Dim command = line.ToString.Trim
                line.Clear()
                If command = "" Then Continue Do
                Console.WriteLine(command)
                Dim reply = Answer(command, entered)
                If reply IsNot Nothing Then stream.Write(reply, 0, reply.Length)
            Loop
        Catch ex As IOException
        End Try
        client.Close()
    End Sub

    ''' <summary>The reply to one command, or Nothing for a command that has none.</summary>
    Private Function Answer(command As String, ByRef entered As Boolean) As Byte()
        Dim header = command.Split(" "c)(0).ToUpperInvariant
        Dim argument = command.Substring(header.Length).Trim.Trim(""""c)
        Select Case header
            Case "*IDN?"
                If NotReady Then Return Line("error: not ready")
                Return Line("Example Instruments,SA-800/B,000123,1.0.2")
            Case "SYSTEM:PASSWORD:STATUS?"
                Return Line(If(Password <> "" And Not entered, "1", "0"))
            Case "SYSTEM:PASSWORD:ENTER"
                entered = entered Or (Password <> "" And argument = Password)
                Return Nothing
            Case "SYSTEM:PASSWORD:ENTER?"
                Return Line(If(entered, "1", "0"))
            Case "BASE:KEYPRESS"
                SyncLock KeyCodes
                    KeyCodes.Add(CInt(argument))
                End SyncLock
                Return Nothing
            Case "SYSTEM:SCREEN?"
                Interlocked.Increment(ScreenQueries)
                If EmptyScreens > 0 Then
                    EmptyScreens -= 1
                    Return Block({})
                End If
                Return Block(Encode(DrawScreen()))
            Case "MMEMORY:STORE:JPEG"
                Dim jpeg As New MemoryStream
                DrawScreen().Save(jpeg, ImageFormat.Jpeg)
                SyncLock Files
                    Files(argument & ".jpg") = jpeg.ToArray
                End SyncLock
                Return Nothing
            Case "MMEMORY:DATA?"
                SyncLock Files
                    If Files.ContainsKey(argument) Then Return Block(Files(argument))
                End SyncLock
            Case "BASE:DIRECTORY:TREE"
                SyncLock Files
                    Return Line(String.Join(vbCr, Files.Keys))
                End SyncLock
        End Select
        If header.EndsWith("?") Then Return Line("ERROR: " & command)
        Return Nothing
    End Function

    Private Function Line(text As String) As Byte()
        Return Encoding.ASCII.GetBytes(text & vbLf)
    End Function

    ''' <summary>A binary reply: "#6", a six-digit byte count, the bytes, then a line feed.</summary>
    Private Function Block(data As Byte()) As Byte()
        Dim reply As New MemoryStream
        reply.Write(Encoding.ASCII.GetBytes("#6" & data.Length.ToString("000000")), 0, 8)
        reply.Write(data, 0, data.Length)
        reply.WriteByte(10)
        Return reply.ToArray
    End Function

    ''' <summary>
    ''' The 800 x 600 screen: soft key boxes right of x 666, five menu boxes in the band y 570-598
    ''' and the last key codes received. Its colours use only the levels 0, 127, 191 and 255, which
    ''' the program's decoding gives back exactly.
    ''' </summary>
    Public Function DrawScreen() As Bitmap
        Dim screen As New Bitmap(800, 600)
        Using g = Graphics.FromImage(screen), font As New Font(FontFamily.GenericMonospace, 14)
            g.TextRenderingHint = Text.TextRenderingHint.SingleBitPerPixelGridFit
            g.Clear(Color.FromArgb(0, 0, 127))
            For i = 0 To 7
                g.FillRectangle(New SolidBrush(Color.FromArgb(191, 191, 191)), 670, 26 + i * 68, 126, 60)
            Next
            For i = 0 To 4
                g.FillRectangle(New SolidBrush(Color.FromArgb(255, 255, 127)), i * 160 + 4, 572, 148, 24)
            Next
            SyncLock KeyCodes
                g.DrawString("Keys: " & String.Join(" ", KeyCodes.Skip(Math.Max(0, KeyCodes.Count - 20))), font, Brushes.White, 20, 40)
            End SyncLock
        End Using
        Return screen
    End Function

    ''' <summary>
    ''' A 4-byte header (width and height), then runs of one colour: bits 6-7 a length of 1-3, or 0
    ''' with the length in the next byte; bits 4-5 the red level, 2-3 green, 0-1 blue.
    ''' </summary>
    Private Function Encode(screen As Bitmap) As Byte()
        Dim data As New MemoryStream
        data.Write({3, 32, 2, 88}, 0, 4)
        Dim run As Integer = 0
        Dim level As Integer = -1
        For y = 0 To 599
            For x = 0 To 799
                Dim c = screen.GetPixel(x, y)
                Dim this = (c.R >> 6) << 4 Or (c.G >> 6) << 2 Or c.B >> 6
                If this <> level Or run = 255 Then
                    WriteRun(data, run, level)
                    level = this
                    run = 0
                End If
                run += 1
            Next
        Next
        WriteRun(data, run, level)
        Return data.ToArray
    End Function

    Private Sub WriteRun(data As MemoryStream, run As Integer, level As Integer)
        If run = 0 Then Exit Sub
        If run <= 3 Then
            data.WriteByte(CByte(run << 6 Or level))
        Else
            data.WriteByte(CByte(level))
            data.WriteByte(CByte(run))
        End If
    End Sub
End Module
