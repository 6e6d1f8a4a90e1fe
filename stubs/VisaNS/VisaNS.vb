' Stand-in for the NI-VISA .NET library (NationalInstruments.VisaNS): only the members SCPI Rat
' calls, over plain TCP. "TCPIP0::host::inst0::INSTR" opens the instrument's raw SCPI socket,
' port 5025; other resources come from the setting VISA_RESOURCES, "name=host:port" pairs
' separated by ";".
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks

Public Class ResourceManager
    Private Shared ReadOnly Local As New ResourceManager

    Public Shared Function GetLocalManager() As ResourceManager
        Return Local
    End Function

    Private Shared Function Configured() As Dictionary(Of String, String)
        Dim resources As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair In If(Environment.GetEnvironmentVariable("VISA_RESOURCES"), "").Split(";"c)
            Dim parts = pair.Split("="c)
            If parts.Length = 2 Then resources(parts(0).Trim) = parts(1).Trim
        Next
        Return resources
    End Function

    ''' <summary>
    ''' A VISA expression: "?" matches any one character, "*" repeats the one before it.
    ''' </summary>
    Public Function FindResources(expression As String) As String()
        Dim pattern = "^" & Regex.Escape(expression).Replace("\?", ".").Replace("\*", "*") & "$"
        Return Configured.Keys.Where(Function(name) Regex.IsMatch(name, pattern, RegexOptions.IgnoreCase)).ToArray
    End Function

    Public Function Open(resourceName As String) As MessageBasedSession
        Dim address As String = Nothing
        If Configured.TryGetValue(resourceName, address) Then
            Dim hostPort = address.Split(":"c)
            Return New MessageBasedSession(hostPort(0), CInt(hostPort(1)))
        End If
        Dim fields = resourceName.Split({"::"}, StringSplitOptions.None)
        If fields.Length < 2 OrElse Not fields(0).StartsWith("TCPIP", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Resource not found: " & resourceName)
        End If
        Return New MessageBasedSession(fields(1), 5025)
    End Function
End Class

Public Class MessageBasedSession
    Implements IDisposable

    Private ReadOnly Client As TcpClient
    Private ReadOnly Reader As BufferedStream

    ''' <summary>Milliseconds a read waits for its reply.</summary>
    Public Property Timeout As Integer = 2000
    Public Property DefaultBufferSize As Integer = 4096

    Friend Sub New(host As String, port As Integer)
        Client = New TcpClient(host, port) With {.NoDelay = True}
        Reader = New BufferedStream(Client.GetStream)
    End Sub

    ''' <summary>
    ''' Ends the message as VISA's END does: a line feed follows unless it already ends in CR or LF.
    ''' </summary>
    Public Sub Write(command As String)
        If Not (command.EndsWith(vbLf) Or command.EndsWith(vbCr)) Then command &= vbLf
        Dim bytes = Encoding.ASCII.GetBytes(command)
        Client.GetStream.Write(bytes, 0, bytes.Length)
    End Sub

    Public Function BeginWrite(command As String, callback As AsyncCallback, state As Object) As IAsyncResult
        Dim done As New TaskCompletionSource(Of Integer)(state)
        Try
            Write(command)
            done.SetResult(command.Length)
        Catch ex As Exception
            done.SetException(ex)
        End Try
        If callback IsNot Nothing Then callback(done.Task)
        Return done.Task
    End Function

    Public Sub EndWrite(result As IAsyncResult)
        DirectCast(result, Task(Of Integer)).GetAwaiter.GetResult()
    End Sub

    Public Function EndReadByteArray(result As IAsyncResult) As Byte()
        Return DirectCast(result, Task(Of Byte())).GetAwaiter.GetResult()
    End Function

    Public Function ReadString() As String
        Return Encoding.GetEncoding(28591).GetString(ReadByteArray)
    End Function

    ''' <summary>
    ''' One reply: up to and including its line feed, or an IEEE 488.2 definite-length block
    ''' ("#", one digit n, n digits giving the length, the data) and the line feed after it.
    ''' </summary>
    Public Function ReadByteArray() As Byte()
        Client.ReceiveTimeout = Timeout
        Dim reply As New MemoryStream
        Dim b = ReadOne(reply)
        If b = AscW("#"c) Then
            Dim count As String = ""
            For i = 1 To ReadOne(reply) - AscW("0"c)
                count &= ChrW(ReadOne(reply))
            Next
            For i = 1 To CInt(count)
                ReadOne(reply)
            Next
            b = ReadOne(reply)
        End If
        Do Until b = 10
            b = ReadOne(reply)
        Loop
        Return reply.ToArray
    End Function

    Private Function ReadOne(reply As MemoryStream) As Integer
        Dim b = Reader.ReadByte
        If b < 0 Then Throw New IOException("The instrument closed the connection.")
        reply.WriteByte(CByte(b))
        Return b
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
    End Sub
End Class
