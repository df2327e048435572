Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Namespace CommunicationProtocols.EMP
    ''' <summary>
    ''' EMP client: one TCP connection per call to Host:Port; the call's timeout in ms bounds each
    ''' wait for the unit (the connection, each read). The request is one line "COMMAND TAB password
    ''' TAB privphrase TAB args TAB n" and n raw bytes; the reply is "OK TAB fields TAB n" and n raw
    ''' bytes, or "ERR TAB message", which is thrown.
    ''' Lists (users, directory entries) travel as LF-ended lines of TAB-separated fields in the bytes.
    ''' </summary>
    Public Class EmpClient
        Public Property Host As String
        Public Property Port As Integer = 5001

        Private _Password As String
        Private _Privphrase As String

        ''' <summary>
        ''' Reports the percentage of a download; State is the object handed to DownloadFileAsync.
        ''' </summary>
        Public Delegate Sub EmpClientProgressCallback(ByVal Percentage As Integer, ByVal State As Object)

        ''' <summary>
        ''' Finished turns True last, after ReturnValue or ex is set.
        ''' </summary>
        Public Class EmpClientAsyncState
            Public Finished As Boolean
            Public ex As Exception
            Public ReturnValue As Object
        End Class

        Public Sub New(ByVal password As String, ByVal privphrase As String)
            _Password = password
            _Privphrase = privphrase
        End Sub

        Public Function AreYouThere(ByVal timeout As Integer) As Boolean
            Request("AreYouThere", New String() {}, Nothing, timeout, Nothing)
            Return True
        End Function

        Public Function Snmp_GetVersion(ByVal timeout As Integer) As Integer
            Dim fields() As String = Nothing
            Request("Snmp_GetVersion", New String() {}, Nothing, timeout, fields)
            Return CInt(fields(0))
        End Function

        Public Sub Snpm_SetVersion(ByVal version As Integer, ByVal timeout As Integer)
            Request("Snpm_SetVersion", New String() {version.ToString()}, Nothing, timeout, Nothing)
        End Sub

        Public Sub Snmp_RestartAgent(ByVal timeout As Integer)
            Request("Snmp_RestartAgent", New String() {}, Nothing, timeout, Nothing)
        End Sub

        ''' <summary>
        ''' Each line of the answer is "name TAB readonly", readonly being 1 or 0.
        ''' </summary>
        Public Function UserList(ByVal timeout As Integer) As List(Of Mainframe.User)
            Dim result As New List(Of Mainframe.User)
            For Each line As String In Lines(Request("UserList", New String() {}, Nothing, timeout, Nothing))
                Dim fields() As String = line.Split(ControlChars.Tab)
                result.Add(New Mainframe.User(fields(0), fields(1) = "1"))
            Next
            Return result
        End Function

        Public Sub UserAdd(ByVal username As String, ByVal password As String, ByVal readOnlyUser As Boolean, ByVal timeout As Integer)
            Request("UserAdd", New String() {username, password, Flag(readOnlyUser)}, Nothing, timeout, Nothing)
        End Sub

        Public Sub UserDelete(ByVal username As String, ByVal timeout As Integer)
            Request("UserDelete", New String() {username}, Nothing, timeout, Nothing)
        End Sub

        Public Sub UserModify(ByVal username As String, ByVal password As String, ByVal readOnlyUser As Boolean, ByVal timeout As Integer)
            Request("UserModify", New String() {username, password, Flag(readOnlyUser)}, Nothing, timeout, Nothing)
        End Sub

        ''' <summary>
        ''' A wrong name or password is not an error: validated comes back False.
        ''' </summary>
        Public Sub UserCheck(ByVal username As String, ByVal password As String, ByRef validated As Boolean, ByRef readOnlyUser As Boolean, ByVal timeout As Integer)
            Dim fields() As String = Nothing
            Request("UserCheck", New String() {username, password}, Nothing, timeout, fields)
            validated = fields(0) = "1"
            readOnlyUser = fields(1) = "1"
        End Sub

        ''' <summary>
        ''' Path is "Main/Sub/Name" or "SlotN/Sub/Name"; the pair holds the path and the value.
        ''' </summary>
        Public Function GetVarValue(ByVal path As String, ByVal timeout As Integer) As KeyValuePair(Of String, String)
            Dim fields() As String = Nothing
            Request("GetVarValue", New String() {path}, Nothing, timeout, fields)
            Return New KeyValuePair(Of String, String)(path, fields(0))
        End Function

        Public Sub SetVarValue(ByVal path As String, ByVal value As String, ByVal timeout As Integer)
            Request("SetVarValue", New String() {path, value}, Nothing, timeout, Nothing)
        End Sub

        ''' <summary>
        ''' The number travels as text with a dot, whatever the culture.
        ''' </summary>
        Public Sub SetVarValue(ByVal path As String, ByVal value As Single, ByVal timeout As Integer)
            SetVarValue(path, value.ToString(CultureInfo.InvariantCulture), timeout)
        End Sub

        ''' <summary>
        ''' Each line of the answer is "type TAB name", type being 4 (directory), 8 (file) or 10 (link).
        ''' </summary>
        Public Function ListDirectory(ByVal path As String, ByVal timeout As Integer) As List(Of Mainframe.MainframeFile)
            Dim result As New List(Of Mainframe.MainframeFile)
            For Each line As String In Lines(Request("ListDirectory", New String() {path}, Nothing, timeout, Nothing))
                Dim tab As Integer = line.IndexOf(ControlChars.Tab)
                result.Add(New Mainframe.MainframeFile(CByte(line.Substring(0, tab)), line.Substring(tab + 1)))
            Next
            Return result
        End Function

        Public Function DownloadFile(ByVal remotePath As String, ByVal timeout As Integer) As Byte()
            Return Request("DownloadFile", New String() {remotePath}, Nothing, timeout, Nothing)
        End Function

        ''' <summary>
        ''' Writes the file to localPath; returns at once and works on another thread.
        ''' </summary>
        Public Sub DownloadFileAsync(ByVal remotePath As String, ByVal localPath As String, ByVal asyncState As EmpClientAsyncState, _
                                     ByVal callback As EmpClientProgressCallback, ByVal caller As Object, ByVal state As Object, ByVal timeout As Integer)
            StartDownload(remotePath, localPath, asyncState, callback, caller, state, timeout)
        End Sub

        ''' <summary>
        ''' Leaves the file's bytes in asyncState.ReturnValue; returns at once.
        ''' </summary>
        Public Sub DownloadFileAsync(ByVal remotePath As String, ByVal asyncState As EmpClientAsyncState, _
                                     ByVal callback As EmpClientProgressCallback, ByVal caller As Object, ByVal state As Object, ByVal timeout As Integer)
            StartDownload(remotePath, Nothing, asyncState, callback, caller, state, timeout)
        End Sub

        Public Sub UploadFile(ByVal localPath As String, ByVal remotePath As String, ByVal timeout As Integer)
            UploadData(File.ReadAllBytes(localPath), remotePath, timeout)
        End Sub

        Public Sub UploadData(ByVal data As Byte(), ByVal remotePath As String, ByVal timeout As Integer)
            Request("UploadFile", New String() {remotePath}, data, timeout, Nothing)
        End Sub

        Public Sub DeleteFile(ByVal path As String, ByVal timeout As Integer)
            Request("DeleteFile", New String() {path}, Nothing, timeout, Nothing)
        End Sub

        Public Function FileExists(ByVal path As String, ByVal timeout As Integer) As Boolean
            Dim fields() As String = Nothing
            Request("FileExists", New String() {path}, Nothing, timeout, fields)
            Return fields(0) = "1"
        End Function

        ''' <summary>
        ''' Writes the unit's backup archive to localPath.
        ''' </summary>
        Public Sub Backup(ByVal localPath As String, ByVal timeout As Integer)
            File.WriteAllBytes(localPath, Request("Backup", New String() {}, Nothing, timeout, Nothing))
        End Sub

        ''' <summary>
        ''' Returns the command's output, as the unit's shell prints it.
        ''' </summary>
        Public Function SysCommand(ByVal command As String, ByVal timeout As Integer) As String
            Return Encoding.UTF8.GetString(Request("SysCommand", New String() {command}, Nothing, timeout, Nothing))
        End Function

        ''' <summary>
        ''' Resets asyncState, then downloads on another thread: the bytes go to localPath, or to
        ''' ReturnValue when localPath is Nothing; an error goes to ex. Finished is set last.
        ''' </summary>
        Private Sub StartDownload(ByVal remotePath As String, ByVal localPath As String, ByVal asyncState As EmpClientAsyncState, _
                                  ByVal callback As EmpClientProgressCallback, ByVal caller As Object, ByVal state As Object, ByVal timeout As Integer)
            asyncState.Finished = False
            asyncState.ex = Nothing
            asyncState.ReturnValue = Nothing
            Dim progress As Action(Of Integer) = Nothing
            If callback IsNot Nothing Then
                progress = Sub(percentage As Integer)
                               If TypeOf caller Is ISynchronizeInvoke Then
                                   CType(caller, ISynchronizeInvoke).Invoke(callback, New Object() {percentage, state})
                               Else
                                   callback(percentage, state)
                               End If
                           End Sub
            End If
            Dim worker As New Threading.Thread(Sub()
                                                   Try
                                                       Dim data As Byte() = Request("DownloadFile", New String() {remotePath}, Nothing, timeout, Nothing, progress)
                                                       If localPath Is Nothing Then
                                                           asyncState.ReturnValue = data
                                                       Else
                                                           File.WriteAllBytes(localPath, data)
                                                       End If
                                                   Catch ex As Exception
                                                       asyncState.ex = ex
                                                   End Try
                                                   asyncState.Finished = True
                                               End Sub)
            worker.IsBackground = True
            worker.Start()
        End Sub

        ''' <summary>
        ''' One call on a connection of its own. Returns the reply's bytes and leaves its fields (those
        ''' between OK and n) in fields; progress gets the percentage of the bytes after each read.
        ''' </summary>
        Private Function Request(ByVal command As String, ByVal args() As String, ByVal data As Byte(), ByVal timeout As Integer, _
                                 ByRef fields() As String, Optional ByVal progress As Action(Of Integer) = Nothing) As Byte()
            If data Is Nothing Then data = New Byte() {}
            Using client As New TcpClient()
                Dim connecting As IAsyncResult = client.BeginConnect(Host, Port, Nothing, Nothing)
                If Not connecting.AsyncWaitHandle.WaitOne(timeout) Then Throw TimeoutError(command, timeout)
                client.EndConnect(connecting)
                Dim stream As NetworkStream = client.GetStream()
                stream.WriteTimeout = timeout
                Dim line As New StringBuilder(command & ControlChars.Tab & _Password & ControlChars.Tab & _Privphrase)
                For Each arg As String In args
                    line.Append(ControlChars.Tab & arg)
                Next
                line.Append(ControlChars.Tab & data.Length & ControlChars.Lf)
                Dim head As Byte() = Encoding.UTF8.GetBytes(line.ToString())
                stream.Write(head, 0, head.Length)
                stream.Write(data, 0, data.Length)

                Dim reply As New List(Of Byte)
                Dim buffer(8191) As Byte
                Do
                    ReadSome(stream, buffer, 1, timeout, command)
                    If buffer(0) = 10 Then Exit Do
                    reply.Add(buffer(0))
                Loop
                Dim parts() As String = Encoding.UTF8.GetString(reply.ToArray()).Split(ControlChars.Tab)
                If parts(0) <> "OK" Then Throw New Exception(If(parts.Length > 1, parts(1), parts(0)))
                fields = parts.Skip(1).Take(parts.Length - 2).ToArray()

                Dim result(CInt(parts(parts.Length - 1)) - 1) As Byte
                Dim received As Integer = 0
                Do While received < result.Length
                    Dim count As Integer = ReadSome(stream, buffer, Math.Min(buffer.Length, result.Length - received), timeout, command)
                    Array.Copy(buffer, 0, result, received, count)
                    received += count
                    If progress IsNot Nothing Then progress(CInt(received * 100L \ result.Length))
                Loop
                Return result
            End Using
        End Function

        ''' <summary>
        ''' Reads up to count bytes, waiting at most timeout ms for the unit.
        ''' </summary>
        Private Function ReadSome(ByVal stream As NetworkStream, ByVal buffer As Byte(), ByVal count As Integer, ByVal timeout As Integer, _
                                  ByVal command As String) As Integer
            Dim clock As Stopwatch = Stopwatch.StartNew()
            stream.ReadTimeout = timeout
            Dim read As Integer
            Try
                read = stream.Read(buffer, 0, count)
            Catch ex As IOException
                If clock.ElapsedMilliseconds >= timeout Then Throw TimeoutError(command, timeout)
                Throw
            End Try
            If read = 0 Then Throw New Exception("EMP " & command & ": the unit closed the connection")
            Return read
        End Function

        Private Function TimeoutError(ByVal command As String, ByVal timeout As Integer) As Exception
            Return New Exception("EMP " & command & ": no answer from " & Host & ":" & Port & " within " & timeout & " ms")
        End Function

        Private Shared Function Flag(ByVal value As Boolean) As String
            Return If(value, "1", "0")
        End Function

        Private Shared Function Lines(ByVal data As Byte()) As String()
            Return Encoding.UTF8.GetString(data).Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        End Function
    End Class
End Namespace
