' Stand-in for an MFR mainframe (a test double, not the unit's software): the EMP service. One
' request a connection: "COMMAND TAB password TAB privphrase TAB args TAB n" and n bytes; the
' answer is "OK TAB fields TAB n" and n bytes, or "ERR TAB message". Lists go as lines in the bytes.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Module EmpService
    ''' <summary>
    ''' The only password and privphrase accepted: those that the library gives its EMP client.
    ''' </summary>
    Private Const Password As String = "PASSWORD_PLACEHOLDER"
    Private Const Privphrase As String = "PRIVPHRASE_PLACEHOLDER"

    Public Sub Start(ByVal port As Integer)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptor As New Threading.Thread(Sub()
                                                 Do
                                                     Dim client As TcpClient = listener.AcceptTcpClient()
                                                     Threading.ThreadPool.QueueUserWorkItem(Sub(o) Serve(client))
                                                 Loop
                                             End Sub)
        acceptor.IsBackground = True
        acceptor.Start()
    End Sub

    ''' <summary>
    ''' Reads one request, runs it and answers; any exception is answered as ERR with its message.
    ''' </summary>
    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim answer As String
            Dim data As Byte() = New Byte() {}
            Try
                Dim parts() As String = ReadLine(stream).Split(ControlChars.Tab)
                Dim input(CInt(parts(parts.Length - 1)) - 1) As Byte
                stream.ReadExactly(input)
                If parts(1) <> Password OrElse parts(2) <> Privphrase Then Throw New Exception("access denied")
                Dim fields As New List(Of String) From {"OK"}
                data = Run(parts(0), parts.Skip(3).Take(parts.Length - 4).ToArray(), input, fields)
                fields.Add(data.Length.ToString())
                answer = String.Join(ControlChars.Tab, fields)
            Catch ex As Exception
                answer = "ERR" & ControlChars.Tab & ex.Message.Replace(ControlChars.Lf, " ")
                data = New Byte() {}
            End Try
            Dim head As Byte() = Encoding.UTF8.GetBytes(answer & ControlChars.Lf)
            ' A client that has given up ends this connection only.
            Try
                stream.Write(head, 0, head.Length)
                stream.Write(data, 0, data.Length)
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Private Function ReadLine(ByVal stream As NetworkStream) As String
        Dim line As New List(Of Byte)
        Do
            Dim b As Integer = stream.ReadByte()
            If b = -1 Then Throw New EndOfStreamException("request cut short")
            If b = 10 Then Return Encoding.UTF8.GetString(line.ToArray())
            line.Add(CByte(b))
        Loop
    End Function

    ''' <summary>
    ''' Runs one command; adds its answer's fields to fields and returns its answer's bytes.
    ''' </summary>
    Private Function Run(ByVal command As String, ByVal args() As String, ByVal input As Byte(), ByVal fields As List(Of String)) As Byte()
        Select Case command
            Case "AreYouThere"
            Case "Snmp_GetVersion"
                fields.Add(Unit.SnmpVersion.ToString())
            Case "Snpm_SetVersion"
                Unit.SnmpVersion = CInt(args(0))
            Case "Snmp_RestartAgent"
                SnmpAgent.Restart()
            Case "UserList"
                Return Encoding.UTF8.GetBytes(String.Concat(Unit.Users.Select(Function(u) u.Key & ControlChars.Tab & Flag(u.Value.ReadOnlyUser) & ControlChars.Lf)))
            Case "UserAdd"
                If Unit.Users.ContainsKey(args(0)) Then Throw New Exception("user " & args(0) & " exists")
                Unit.Users(args(0)) = New UnitUser With {.Password = args(1), .ReadOnlyUser = args(2) = "1"}
            Case "UserDelete"
                If Not Unit.Users.Remove(args(0)) Then Throw New Exception("no user " & args(0))
            Case "UserModify"
                If Not Unit.Users.ContainsKey(args(0)) Then Throw New Exception("no user " & args(0))
                Unit.Users(args(0)).Password = args(1)
                Unit.Users(args(0)).ReadOnlyUser = args(2) = "1"
            Case "UserCheck"
                Dim user As UnitUser = Nothing
                Dim validated As Boolean = Unit.Users.TryGetValue(args(0), user) AndAlso user.Password = args(1)
                fields.Add(Flag(validated))
                fields.Add(Flag(validated AndAlso user.ReadOnlyUser))
            Case "GetVarValue"
                fields.Add(FindVar(args(0)).Value.Trim())
            Case "SetVarValue"
                Unit.WriteValue(FindVar(args(0)), args(1))
            Case "ListDirectory"
                Dim dir As String = Unit.LocalPath(args(0))
                If Not Directory.Exists(dir) Then Throw New Exception("no such directory: " & args(0))
                Dim list As New StringBuilder
                For Each entry As FileSystemInfo In New DirectoryInfo(dir).GetFileSystemInfos()
                    Dim type As Integer = If(entry.LinkTarget IsNot Nothing, 10, If(TypeOf entry Is DirectoryInfo, 4, 8))
                    list.Append(type & ControlChars.Tab & entry.Name & ControlChars.Lf)
                Next
                Return Encoding.UTF8.GetBytes(list.ToString())
            Case "DownloadFile"
                Return File.ReadAllBytes(ExistingFile(args(0)))
            Case "UploadFile"
                File.WriteAllBytes(Unit.LocalPath(args(0)), input)
            Case "DeleteFile"
                File.Delete(ExistingFile(args(0)))
            Case "FileExists"
                fields.Add(Flag(File.Exists(Unit.LocalPath(args(0)))))
            Case "Backup"
                Using archive As New MemoryStream
                    ZipFile.CreateFromDirectory(Unit.LocalPath("tmp/user_ram/menu/Current"), archive)
                    Return archive.ToArray()
                End Using
            Case "SysCommand"
                Return Encoding.UTF8.GetBytes(Unit.RunShell(args(0)))
            Case Else
                Throw New Exception("unknown command " & command)
        End Select
        Return New Byte() {}
    End Function

    Private Function FindVar(ByVal empPath As String) As MenuVar
        Dim v As MenuVar = Unit.FindByPath(empPath)
        If v Is Nothing Then Throw New Exception("no variable " & empPath)
        Return v
    End Function

    Private Function ExistingFile(ByVal unitPath As String) As String
        Dim local As String = Unit.LocalPath(unitPath)
        If Not File.Exists(local) Then Throw New FileNotFoundException("no such file: " & unitPath)
        Return local
    End Function

    Private Function Flag(ByVal value As Boolean) As String
        Return If(value, "1", "0")
    End Function
End Module
