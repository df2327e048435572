' Stand-in for an MFR mainframe (a test double): the unit's Telnet service. It offers two options
' at the start and ignores the answers, logs in an account of Unit.Users at "login: " and
' "Password: ", then runs each line with Unit.RunShell and sends back its output and "# ".
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Module TelnetService
    Private Const IAC As Byte = 255
    Private Const WILL As Byte = 251
    Private Const [DO] As Byte = 253
    Private Const ECHO As Byte = 1
    Private Const TERMINAL_TYPE As Byte = 24

    Public Sub Start(ByVal port As Integer)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accepter As New Threading.Thread(Sub()
                                                 Do
                                                     Dim client As TcpClient = listener.AcceptTcpClient()
                                                     Dim session As New Threading.Thread(Sub() Serve(client))
                                                     session.IsBackground = True
                                                     session.Start()
                                                 Loop
                                             End Sub)
        accepter.IsBackground = True
        accepter.Start()
    End Sub

    ''' <summary>
    ''' One connection: the offers, the login, then one command a line until the client leaves. A
    ''' wrong user or password is answered "Login incorrect" and the connection closes.
    ''' </summary>
    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Try
                Dim stream As NetworkStream = client.GetStream()
                stream.Write({IAC, WILL, ECHO, IAC, [DO], TERMINAL_TYPE})
                Send(stream, "login: ")
                Dim user As String = ReadLine(stream)
                Send(stream, "Password: ")
                Dim password As String = ReadLine(stream)
                Dim account As UnitUser = Nothing
                If user Is Nothing OrElse Not Unit.Users.TryGetValue(user, account) OrElse account.Password <> password Then
                    Send(stream, "Login incorrect" & vbCrLf)
                    Return
                End If
                Send(stream, "# ")
                Dim line As String = ReadLine(stream)
                Do Until line Is Nothing
                    Send(stream, Unit.RunShell(line) & "# ")
                    line = ReadLine(stream)
                Loop
            Catch ex As IOException
                ' The client went away.
            End Try
        End Using
    End Sub

    Private Sub Send(ByVal stream As NetworkStream, ByVal text As String)
        stream.Write(Encoding.UTF8.GetBytes(text))
    End Sub

    ''' <summary>
    ''' Reads one line without its CR LF, skipping the client's Telnet commands (IAC, a verb and,
    ''' for WILL/WONT/DO/DONT, an option). Nothing when the client has closed.
    ''' </summary>
    Private Function ReadLine(ByVal stream As NetworkStream) As String
        Dim bytes As New List(Of Byte)
        Do
            Dim b As Integer = stream.ReadByte()
            If b = -1 Then Return Nothing
            If b = IAC Then
                If stream.ReadByte() >= WILL Then stream.ReadByte()
            ElseIf b = 10 Then
                Return Encoding.UTF8.GetString(bytes.ToArray())
            ElseIf b <> 13 Then
                bytes.Add(CByte(b))
            End If
        Loop
    End Function
End Module
