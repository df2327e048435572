Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace CommunicationProtocols
    ''' <summary>
    ''' Telnet client over TCP. It refuses every option the server offers (DO is answered WONT,
    ''' WILL is answered DONT), logs in at "login: " and "Password: ", and a response ends at the
    ''' prompt "# ". The *Async members return at once and work on another thread; what they get
    ''' is handed to the calling thread through its message loop, so it lands while the caller
    ''' pumps it with Application.DoEvents. AsyncResponse and AsyncError are set in the same step
    ''' that turns AsyncComplete True, so a caller that looks at AsyncResponse and then at
    ''' AsyncComplete after each DoEvents sees the response before it stops.
    ''' </summary>
    Public Class Telnet
        Private Const IAC As Byte = 255
        Private Const DONT As Byte = 254
        Private Const [DO] As Byte = 253
        Private Const WILL As Byte = 251
        Private Const WONT As Byte = 252
        Private Const SB As Byte = 250
        Private Const SE As Byte = 240
        Private Const Prompt As String = "# "
        ''' <summary>
        ''' How long the login waits for each of the unit's prompts, in ms.
        ''' </summary>
        Private Const LoginTimeout As Integer = 10000

        Private _Client As TcpClient
        ''' <summary>
        ''' A control made on the calling thread; the work's results are posted to it.
        ''' </summary>
        Private _Caller As Control
        ''' <summary>
        ''' The Telnet command being read (from IAC on), when a read ends inside one.
        ''' </summary>
        Private _Command As New List(Of Byte)
        Private _Decoder As Decoder = Encoding.UTF8.GetDecoder()
        Private _AsyncComplete As Boolean
        Private _AsyncResponse As String = ""
        Private _AsyncHotResponse As String = ""
        Private _AsyncError As String = ""

        Public Property ReadBufferLength As Integer = 8192
        ''' <summary>
        ''' When False, the final prompt "# " is dropped from AsyncResponse.
        ''' </summary>
        Public Property ReturnPromptOnResponse As Boolean

        ''' <summary>
        ''' True from a successful login until Close or until the unit closes the connection.
        ''' </summary>
        Public ReadOnly Property Opened As Boolean
            Get
                Return _Client IsNot Nothing AndAlso _Client.Client IsNot Nothing AndAlso _Client.Connected
            End Get
        End Property

        Public ReadOnly Property AsyncComplete As Boolean
            Get
                Return _AsyncComplete
            End Get
        End Property

        ''' <summary>
        ''' The text received so far while the call runs, and the whole response when it completes.
        ''' </summary>
        Public ReadOnly Property AsyncResponse As String
            Get
                Return _AsyncResponse
            End Get
        End Property

        ''' <summary>
        ''' The text received so far by the running call, prompt included; it grows while output
        ''' arrives.
        ''' </summary>
        Public ReadOnly Property AsyncHotResponse As String
            Get
                Return _AsyncHotResponse
            End Get
        End Property

        ''' <summary>
        ''' Why the last call failed; "" when it did not.
        ''' </summary>
        Public ReadOnly Property AsyncError As String
            Get
                Return _AsyncError
            End Get
        End Property

        ''' <summary>
        ''' Bytes received and not read yet; 0 when not opened.
        ''' </summary>
        Public ReadOnly Property AvailableBytes As Integer
            Get
                If Not Opened Then Return 0
                Return _Client.Available
            End Get
        End Property

        ''' <summary>
        ''' Connects to host:port and logs in. On a failure (the unit refuses the connection,
        ''' answers "Login incorrect" and closes, or a prompt does not come) the connection is
        ''' closed and AsyncError tells why.
        ''' </summary>
        Public Sub OpenAsync(ByVal user As String, ByVal password As String, ByVal host As String, ByVal port As Integer)
            Close()
            Start(Function()
                      Dim client As New TcpClient
                      Try
                          client.Connect(host, port)
                          _Command.Clear()
                          _Decoder = Encoding.UTF8.GetDecoder()
                          ReadUntil(client, "login: ", LoginTimeout)
                          Send(client, user)
                          ReadUntil(client, "Password: ", LoginTimeout)
                          Send(client, password)
                          ReadUntil(client, Prompt, LoginTimeout)
                      Catch
                          client.Close()
                          Throw
                      End Try
                      _Client = client
                      Return ""
                  End Function)
        End Sub

        ''' <summary>
        ''' Sends data as one line and reads until the prompt; after timeout ms without it, the
        ''' call completes with an error and the connection stays open (what comes later is left
        ''' for Read).
        ''' </summary>
        Public Sub WriteAsync(ByVal data As String, ByVal timeout As Integer)
            Dim client As TcpClient = _Client
            Start(Function()
                      If Not Opened Then Throw New InvalidOperationException("Not connected")
                      Send(client, data)
                      Dim text As String = ReadUntil(client, Prompt, timeout, AddressOf ShowHot)
                      If ReturnPromptOnResponse Then Return text
                      Return text.Substring(0, text.Length - Prompt.Length)
                  End Function)
        End Sub

        ''' <summary>
        ''' Returns at once what the unit sent and no call has read yet, such as the end of a
        ''' response that came after its timeout; "" when nothing is waiting.
        ''' </summary>
        Public Function Read() As String
            Dim text As New StringBuilder
            Dim buffer(ReadBufferLength - 1) As Byte
            Do While AvailableBytes > 0
                text.Append(Decode(_Client, buffer, _Client.GetStream().Read(buffer, 0, buffer.Length)))
            Loop
            Return text.ToString()
        End Function

        Public Sub ClearAsyncData()
            _AsyncComplete = False
            _AsyncResponse = ""
            _AsyncHotResponse = ""
            _AsyncError = ""
        End Sub

        Public Sub Close()
            If _Client IsNot Nothing Then _Client.Close()
            _Client = Nothing
        End Sub

        ''' <summary>
        ''' Clears the async state, then runs work on another thread. Its result, or the message
        ''' of what it threw, is posted to the calling thread, where AsyncComplete turns True last.
        ''' </summary>
        Private Sub Start(ByVal work As Func(Of String))
            ClearAsyncData()
            If _Caller Is Nothing OrElse _Caller.InvokeRequired Then
                _Caller = New Control
                _Caller.CreateControl()
            End If
            Dim caller As Control = _Caller
            Dim worker As New Thread(Sub()
                                         Dim response As String = ""
                                         Dim failure As String = ""
                                         Try
                                             response = work()
                                         Catch ex As Exception
                                             failure = ex.Message
                                         End Try
                                         caller.BeginInvoke(New MethodInvoker(Sub()
                                                                                  _AsyncResponse = response
                                                                                  _AsyncError = failure
                                                                                  _AsyncComplete = True
                                                                              End Sub))
                                     End Sub)
            worker.IsBackground = True
            worker.Start()
        End Sub

        ''' <summary>
        ''' While the call runs, AsyncResponse follows AsyncHotResponse, so a caller sees output as
        ''' soon as it arrives.
        ''' </summary>
        Private Sub ShowHot(ByVal text As String)
            _Caller.BeginInvoke(New MethodInvoker(Sub()
                                                      _AsyncHotResponse = text
                                                      _AsyncResponse = text
                                                  End Sub))
        End Sub

        Private Sub Send(ByVal client As TcpClient, ByVal line As String)
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(line & vbCrLf)
            client.GetStream().Write(bytes, 0, bytes.Length)
        End Sub

        ''' <summary>
        ''' Reads until the text received ends with ending and returns it; progress gets the text
        ''' so far after each read. Throws at the timeout, and when the unit closes the connection
        ''' (closing it here too, with what the unit said last, such as "Login incorrect").
        ''' </summary>
        Private Function ReadUntil(ByVal client As TcpClient, ByVal ending As String, ByVal timeout As Integer, _
                                   Optional ByVal progress As Action(Of String) = Nothing) As String
            Dim text As New StringBuilder
            Dim buffer(ReadBufferLength - 1) As Byte
            Dim deadline As Date = Now.AddMilliseconds(timeout)
            Do Until text.ToString().EndsWith(ending)
                Dim left As Double = (deadline - Now).TotalMilliseconds
                If left <= 0 Then Throw New TimeoutException("No """ & ending & """ from the unit within " & timeout & " ms")
                If client.Client.Poll(CInt(Math.Min(left, 1000)) * 1000, SelectMode.SelectRead) Then
                    Dim count As Integer = client.GetStream().Read(buffer, 0, buffer.Length)
                    If count = 0 Then
                        client.Close()
                        Dim said As String = text.ToString().Trim()
                        Throw New Exception("The unit closed the connection" & If(said.Length > 0, ": " & said, ""))
                    End If
                    text.Append(Decode(client, buffer, count))
                    If progress IsNot Nothing Then progress(text.ToString())
                End If
            Loop
            Return text.ToString()
        End Function

        ''' <summary>
        ''' Turns the bytes read into text and answers the unit's offers on the way: DO option is
        ''' refused with WONT, WILL option with DONT; other commands and subnegotiations are
        ''' dropped, and IAC IAC is a data byte 255.
        ''' </summary>
        Private Function Decode(ByVal client As TcpClient, ByVal buffer() As Byte, ByVal count As Integer) As String
            Dim data As New List(Of Byte)
            For i As Integer = 0 To count - 1
                Dim b As Byte = buffer(i)
                If _Command.Count = 0 AndAlso b <> IAC Then
                    data.Add(b)
                    Continue For
                End If
                _Command.Add(b)
                If _Command.Count = 2 AndAlso b = IAC Then
                    data.Add(b)
                    _Command.Clear()
                ElseIf _Command.Count = 2 AndAlso b < SB Then
                    _Command.Clear()
                ElseIf _Command.Count > 1 AndAlso _Command(1) = SB Then
                    If _Command.Count > 3 AndAlso b = SE AndAlso _Command(_Command.Count - 2) = IAC Then _Command.Clear()
                ElseIf _Command.Count = 3 Then
                    If _Command(1) = [DO] Then client.GetStream().Write({IAC, WONT, b}, 0, 3)
                    If _Command(1) = WILL Then client.GetStream().Write({IAC, DONT, b}, 0, 3)
                    _Command.Clear()
                End If
            Next
            Dim bytes() As Byte = data.ToArray()
            Dim chars(_Decoder.GetCharCount(bytes, 0, bytes.Length) - 1) As Char
            _Decoder.GetChars(bytes, 0, bytes.Length, chars, 0)
            Return New String(chars)
        End Function
    End Class
End Namespace
