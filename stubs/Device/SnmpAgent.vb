' Stand-in for an MFR mainframe (a test double): the SNMP v1 agent on UDP. It answers GetRequest
' and SetRequest for 1.3.6.1.4.1.19222.1.<board>.<var> with the values in the menu files,
' community "public"; BER is read and written here.
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Module SnmpAgent
    Private Const Prefix As String = "1.3.6.1.4.1.19222.1."
    Private Const NoSuchName As Integer = 2
    Private Const BadValue As Integer = 3
    Private Const ReadOnlyError As Integer = 4
    Private ReadOnly Latin1 As Encoding = Encoding.Latin1
    Private _Socket As UdpClient
    Private _Port As Integer

    Public Sub Start(ByVal port As Integer)
        _Port = port
        Dim socket As New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        _Socket = socket
        Dim serving As New Threading.Thread(Sub() Serve(socket)) With {.IsBackground = True}
        serving.Start()
    End Sub

    ''' <summary>
    ''' Closes the agent's socket and opens it again on the same port (EMP Snmp_RestartAgent).
    ''' </summary>
    Public Sub Restart()
        Dim old As UdpClient = _Socket
        _Socket = Nothing
        old.Close()
        Start(_Port)
    End Sub

    ''' <summary>
    ''' Answers each datagram until Restart replaces the socket. A datagram that is not a v1 Get
    ''' or Set with community "public", or that does not parse, gets no answer, as a real agent
    ''' drops it.
    ''' </summary>
    Private Sub Serve(ByVal socket As UdpClient)
        Do While socket Is _Socket
            Dim remote As IPEndPoint = Nothing
            Try
                Dim request() As Byte = socket.Receive(remote)
                Dim reply() As Byte = Answer(request)
                If reply IsNot Nothing Then socket.Send(reply, reply.Length, remote)
            Catch ex As Exception
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' The GetResponse to the first variable of a request: noSuchName for an unknown OID,
    ''' badValue for a value of the wrong type, readOnly for a write to a read-only variable.
    ''' </summary>
    Private Function Answer(ByVal request() As Byte) As Byte()
        Dim pos As Integer = 0
        Dim tag As Byte
        Dim message() As Byte = ReadTlv(request, pos, tag)
        pos = 0
        Dim version As Integer = DecodeInteger(ReadTlv(message, pos, tag))
        Dim community As String = Latin1.GetString(ReadTlv(message, pos, tag))
        Dim pdu() As Byte = ReadTlv(message, pos, tag)
        Dim pduType As Byte = tag
        If version <> 0 OrElse community <> "public" OrElse (pduType <> &HA0 AndAlso pduType <> &HA3) Then Return Nothing
        pos = 0
        Dim requestId() As Byte = ReadTlv(pdu, pos, tag)
        ReadTlv(pdu, pos, tag)
        ReadTlv(pdu, pos, tag)
        Dim list() As Byte = ReadTlv(pdu, pos, tag)
        pos = 0
        Dim bind() As Byte = ReadTlv(list, pos, tag)
        pos = 0
        Dim oidBytes() As Byte = ReadTlv(bind, pos, tag)
        Dim valueStart As Integer = pos
        Dim value() As Byte = ReadTlv(bind, pos, tag)
        Dim valueTag As Byte = tag
        Dim replyValue() As Byte = bind.Skip(valueStart).ToArray()

        Dim errorStatus As Integer = 0
        Dim v As MenuVar = Nothing
        Dim oid As String = DecodeOid(oidBytes)
        Dim arcs() As String = oid.Split("."c)
        If oid.StartsWith(Prefix) AndAlso arcs.Length = 10 Then v = Unit.FindByNode(CInt(arcs(8)), CInt(arcs(9)))
        ' From 1.99 a continuous value travels as an integer scaled by its decimal places.
        Dim asInteger As Boolean = v IsNot Nothing AndAlso v.Decimals >= 0 AndAlso Unit.IsFrom199()
        If v Is Nothing Then
            errorStatus = NoSuchName
        ElseIf pduType = &HA0 AndAlso asInteger Then
            Dim scaled As Decimal = Decimal.Parse(v.Value.Trim, CultureInfo.InvariantCulture) * CDec(10 ^ v.Decimals)
            replyValue = Tlv(&H2, EncodeInteger(CInt(scaled)))
        ElseIf pduType = &HA0 Then
            replyValue = Tlv(&H4, Latin1.GetBytes(v.Value))
        ElseIf valueTag <> If(asInteger, &H2, &H4) Then
            errorStatus = BadValue
        Else
            Dim text As String = Latin1.GetString(value)
            If asInteger Then text = (DecodeInteger(value) / CDec(10 ^ v.Decimals)).ToString(CultureInfo.InvariantCulture)
            Try
                Unit.WriteValue(v, text)
            Catch ex As InvalidOperationException
                errorStatus = ReadOnlyError
            End Try
        End If

        Dim replyBind() As Byte = Tlv(&H30, Tlv(&H6, oidBytes), replyValue)
        Dim replyPdu() As Byte = Tlv(&HA2, Tlv(&H2, requestId), Tlv(&H2, EncodeInteger(errorStatus)), _
                                     Tlv(&H2, EncodeInteger(If(errorStatus = 0, 0, 1))), Tlv(&H30, replyBind))
        Return Tlv(&H30, Tlv(&H2, EncodeInteger(0)), Tlv(&H4, Latin1.GetBytes(community)), replyPdu)
    End Function

    ''' <summary>
    ''' Tag, length (short form below 128, else 0x81 or 0x82 and the length bytes), contents.
    ''' </summary>
    Private Function Tlv(ByVal tag As Byte, ByVal ParamArray contents()() As Byte) As Byte()
        Dim body() As Byte = contents.SelectMany(Function(part) part).ToArray()
        Dim result As New List(Of Byte) From {tag}
        If body.Length < 128 Then
            result.Add(CByte(body.Length))
        ElseIf body.Length < 256 Then
            result.AddRange(New Byte() {&H81, CByte(body.Length)})
        Else
            result.AddRange(New Byte() {&H82, CByte(body.Length >> 8), CByte(body.Length And &HFF)})
        End If
        result.AddRange(body)
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Reads the element at pos, moves pos past it, and answers its contents.
    ''' </summary>
    Private Function ReadTlv(ByVal data() As Byte, ByRef pos As Integer, ByRef tag As Byte) As Byte()
        tag = data(pos)
        Dim length As Integer = data(pos + 1)
        pos += 2
        If length > 127 Then
            Dim count As Integer = length And &H7F
            length = 0
            For a As Integer = 1 To count
                length = (length << 8) Or data(pos)
                pos += 1
            Next
        End If
        Dim result() As Byte = data.Skip(pos).Take(length).ToArray()
        pos += length
        Return result
    End Function

    Private Function EncodeInteger(ByVal value As Integer) As Byte()
        Dim bytes As List(Of Byte) = BitConverter.GetBytes(value).Reverse().ToList()
        Do While bytes.Count > 1 AndAlso ((bytes(0) = 0 AndAlso bytes(1) < &H80) OrElse (bytes(0) = &HFF AndAlso bytes(1) >= &H80))
            bytes.RemoveAt(0)
        Loop
        Return bytes.ToArray()
    End Function

    Private Function DecodeInteger(ByVal data() As Byte) As Integer
        Dim result As Integer = If(data(0) >= &H80, -1, 0)
        For Each b As Byte In data
            result = (result << 8) Or b
        Next
        Return result
    End Function

    ''' <summary>
    ''' The first byte holds the first two arcs (40 x + y); each next arc is in base 128, the top
    ''' bit set on all its bytes but the last.
    ''' </summary>
    Private Function DecodeOid(ByVal data() As Byte) As String
        Dim arcs As New List(Of Long) From {data(0) \ 40, data(0) Mod 40}
        Dim arc As Long = 0
        For a As Integer = 1 To data.Length - 1
            arc = (arc << 7) Or (data(a) And &H7F)
            If data(a) < &H80 Then
                arcs.Add(arc)
                arc = 0
            End If
        Next
        Return String.Join(".", arcs)
    End Function
End Module
