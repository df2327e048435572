Namespace CommunicationProtocols.EMP
    ''' <summary>
    ''' EMP client: one TCP connection per call to Host:Port within the call's timeout in ms. The
    ''' request is one line "COMMAND TAB password TAB privphrase TAB args TAB n" and n raw bytes; the
    ''' reply is "OK TAB fields TAB n" and n raw bytes, or "ERR TAB message", which is thrown.
    ''' </summary>
    Public Class EmpClient
        Public Property Host As String
        Public Property Port As Integer = 5001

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
            Throw New NotImplementedException
        End Sub

        Public Function AreYouThere(ByVal timeout As Integer) As Boolean
            Throw New NotImplementedException
        End Function

        Public Function Snmp_GetVersion(ByVal timeout As Integer) As Integer
            Throw New NotImplementedException
        End Function

        Public Sub Snpm_SetVersion(ByVal version As Integer, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        Public Sub Snmp_RestartAgent(ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        Public Function UserList(ByVal timeout As Integer) As List(Of Mainframe.User)
            Throw New NotImplementedException
        End Function

        Public Sub UserAdd(ByVal username As String, ByVal password As String, ByVal readOnlyUser As Boolean, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        Public Sub UserDelete(ByVal username As String, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        Public Sub UserModify(ByVal username As String, ByVal password As String, ByVal readOnlyUser As Boolean, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        Public Sub UserCheck(ByVal username As String, ByVal password As String, ByRef validated As Boolean, ByRef readOnlyUser As Boolean, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Path is "Main/Sub/Name" or "SlotN/Sub/Name"; the pair holds the path and the value.
        ''' </summary>
        Public Function GetVarValue(ByVal path As String, ByVal timeout As Integer) As KeyValuePair(Of String, String)
            Throw New NotImplementedException
        End Function

        Public Sub SetVarValue(ByVal path As String, ByVal value As String, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        Public Sub SetVarValue(ByVal path As String, ByVal value As Single, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        Public Function ListDirectory(ByVal path As String, ByVal timeout As Integer) As List(Of Mainframe.MainframeFile)
            Throw New NotImplementedException
        End Function

        Public Function DownloadFile(ByVal remotePath As String, ByVal timeout As Integer) As Byte()
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' Writes the file to localPath; returns at once and works on another thread.
        ''' </summary>
        Public Sub DownloadFileAsync(ByVal remotePath As String, ByVal localPath As String, ByVal asyncState As EmpClientAsyncState, _
                                     ByVal callback As EmpClientProgressCallback, ByVal caller As Object, ByVal state As Object, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Leaves the file's bytes in asyncState.ReturnValue; returns at once.
        ''' </summary>
        Public Sub DownloadFileAsync(ByVal remotePath As String, ByVal asyncState As EmpClientAsyncState, _
                                     ByVal callback As EmpClientProgressCallback, ByVal caller As Object, ByVal state As Object, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        Public Sub UploadFile(ByVal localPath As String, ByVal remotePath As String, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        Public Sub UploadData(ByVal data As Byte(), ByVal remotePath As String, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        Public Sub DeleteFile(ByVal path As String, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        Public Function FileExists(ByVal path As String, ByVal timeout As Integer) As Boolean
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' Writes the unit's backup archive to localPath.
        ''' </summary>
        Public Sub Backup(ByVal localPath As String, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        Public Function SysCommand(ByVal command As String, ByVal timeout As Integer) As String
            Throw New NotImplementedException
        End Function
    End Class
End Namespace
