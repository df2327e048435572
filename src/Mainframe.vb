' Client for one unit at an IP address. Mainframe owns the main board, the two power-supply
' boards, the ten slot boards, both user lists and the SNMP agent settings, and raises every
' board's TextfileChanged as its own. Nearly every operation has two routes chosen by UseEmp: the
' EMP client, or the Compatibility route through FTP, SNMP and Telnet. UseEmp starts True, and
' IsAlive(True) settles it by probing EMP first and SNMP second. Waiting methods block the caller
' by pumping Application.DoEvents until the work reports completion, so other window messages run
' during the wait.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports MyClasses.CommunicationProtocols.EMP
Imports MyClasses.CommunicationProtocols.FtpClient
Imports MyClasses.CommunicationProtocols.SnmpManager

Partial Public Class Mainframe
    ''' <summary>
    ''' One parsed line of the unit's alarm file: board location, variable name and alarm value.
    ''' </summary>
    Public Structure AlarmItem
        Public Location As Board.BoardLocation
        Public VarName As String
        Public AlarmValue As String

        Public Sub New(ByVal Location As Board.BoardLocation, ByVal VarName As String, ByVal AlarmValue As String)
            Me.Location = Location
            Me.VarName = VarName
            Me.AlarmValue = AlarmValue
        End Sub
    End Structure



#Region "variables"
    ''' <summary>
    ''' WithEvents lets the Handles clauses below follow these fields, so boards assigned later by
    ''' ClearSlots are forwarded too.
    ''' </summary>
    Private WithEvents _MainBoard As Board
    Private WithEvents _HpPSU As Board
    Private WithEvents _LpPSU As Board
    Friend WithEvents _Slots As BoardCollection
    Private _SnmpAgent As MainframeSnmpAgent
    ''' <summary>
    ''' Matches a dotted IPv4 address whose four parts are each 0 to 255.
    ''' </summary>
    Private pattern As String = "^(\d|[01]?\d\d|2[0-4]\d|25[0-5])\.(\d|[01]?\d\d|2[0-4]\d|25[0-5])\.(\d|[01]?\d\d|2[0-4]\d|25[0-5])\.(\d|[01]?\d\d|2[0-4]\d|25[0-5])$"
    Private mc As Match
    Private bgwComplete As Boolean
    Private bgwResult As Object
    Private bgwMessage As String
    Protected Friend EmpClient As CommunicationProtocols.EMP.EmpClient = New CommunicationProtocols.EMP.EmpClient("PASSWORD_PLACEHOLDER", "PRIVPHRASE_PLACEHOLDER")
    Protected _IpAddress As String
    ''' <summary>
    ''' Replaced as a whole by DownloadAlarmList; Board.IsAlarmed and Board.IsEmpty read it.
    ''' </summary>
    Private _AlarmList As New List(Of AlarmItem)
    Private _SshPort As Integer = 22
    Private _Username As String = "root"
    Private _Password As String = "PASSWORD_PLACEHOLDER"
    ''' <summary>
    ''' The EMP route is assumed until IsAlive(True) decides otherwise.
    ''' </summary>
    Private _UseEmp As Boolean = True
    Private _Users As UserCollection
    Private _Mfr2Compatibility As Compatibility
#End Region 'variables

#Region "properties"
    Public ReadOnly Property IpAddress() As String
        Get
            Return _IpAddress
        End Get
    End Property

    Public Property EmpPort() As Integer
        Get
            Return EmpClient.Port
        End Get
        Set(value As Integer)
            EmpClient.Port = value
        End Set
    End Property

    Public Property SshPort() As Integer
        Get
            Return _SshPort
        End Get
        Set(value As Integer)
            _SshPort = value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return _Username
        End Get
        Set(value As String)
            _Username = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

    Public Property UseEmp() As Boolean
        Get
            Return _UseEmp
        End Get
        Set(value As Boolean)
            _UseEmp = value
        End Set
    End Property

    Public ReadOnly Property MainBoard() As Board
        Get
            Return _MainBoard
        End Get
    End Property
    Public ReadOnly Property HpPSU() As Board
        Get
            Return _HpPSU
        End Get
    End Property
    Public ReadOnly Property LpPSU() As Board
        Get
            Return _LpPSU
        End Get
    End Property
    Public ReadOnly Property SnmpAgent() As MainframeSnmpAgent
        Get
            Return _SnmpAgent
        End Get
    End Property

    ''' <summary>
    ''' Needs the main board's text file loaded, since BoardName is Nothing before that.
    ''' </summary>
    Public ReadOnly Property IsMfr1() As Boolean
        Get
            Return _MainBoard.BoardName.Contains("MFR/1")
        End Get
    End Property

    Public ReadOnly Property Slots() As BoardCollection
        Get
            Return _Slots
        End Get
    End Property

    Public ReadOnly Property Users As UserCollection
        Get
            Return _Users
        End Get
    End Property

    Public ReadOnly Property AlarmList As List(Of AlarmItem)
        Get
            Return _AlarmList
        End Get
    End Property

    Public ReadOnly Property Mfr2Compatibility As Compatibility
        Get
            Return _Mfr2Compatibility
        End Get
    End Property
#End Region 'properties

#Region "methods"
    ''' <summary>
    ''' Empty when the main board has no name yet, is an "MFR/1" board, or has no "Sw Rev" variable;
    ''' otherwise only the digits and dots of its value are kept, so " V1.99b" becomes "1.99".
    ''' </summary>
    Public ReadOnly Property SwRev() As FirmwareRevision
        Get
            If _MainBoard Is Nothing OrElse _MainBoard.BoardName Is Nothing Then
                Return FirmwareRevision.Empty
            End If

            If IsMfr1() Then
                Return FirmwareRevision.Empty
            End If

            If _MainBoard.Variables("Sw Rev") Is Nothing Then
                Return FirmwareRevision.Empty
            End If

            Dim swRevStr As String = _MainBoard.Variables("Sw Rev").CurrentValue.Trim()
            Dim strRes As String = ""
            'eliminate all characters not 0-9
            For Each c As Char In swRevStr
                Dim ascii As Int32 = Strings.Asc(c)
                'end of sw rev
                If ascii >= 48 And ascii <= 57 _
                OrElse c = "." Then
                    strRes &= c
                End If
            Next
            Return New FirmwareRevision(strRes)
        End Get
    End Property

    ''' <summary>
    ''' Indicates wheter mainframe sw supports "alarm list file" or not
    ''' this feature is present from sw rev. 1.150 except archer and controller sw rev
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsAlarmListFeaturePresent() As Boolean
        Get
            ' An empty revision, which every "MFR/1" board has, means no; boards whose name
            ' contains "CTR" say yes at any known revision, others need 1.150 or later.
            Dim currentRev As FirmwareRevision = Me.SwRev()
            If currentRev.IsEmpty Then
                Return False

            ElseIf _MainBoard.BoardName.Contains("MFR/1") Then
                Return False

            ElseIf Not _MainBoard.BoardName.Contains("CTR") Then
                Return currentRev.IsGreaterOrEqualsTo("1.150")

            Else
                Return True
            End If
        End Get
    End Property



    ''' <summary>
    ''' Node numbers 1, 13 and 14 here must agree with ClearSlots, BoardCollection and the node
    ''' arithmetic in GetVarByOid.
    ''' </summary>
    Public Sub New(ByVal IpAddress As String)
        _IpAddress = IpAddress
        _MainBoard = New Board(Board.BoardLocation.Main, 1, Me)
        _HpPSU = New Board(Board.BoardLocation.HpPSU, 13, Me)
        _LpPSU = New Board(Board.BoardLocation.LpPSU, 14, Me)
        _SnmpAgent = New MainframeSnmpAgent(Me)
        EmpClient.Host = IpAddress

        _Slots = New BoardCollection(Me)
        _Users = New UserCollection(Me)
        _Mfr2Compatibility = New Compatibility(Me)
    End Sub

    ''' <summary>
    ''' With FirstTime it chooses the route: an EMP reply within 2000 ms selects EMP, else a single
    ''' SNMP read of node 1, variable 1 selects the Compatibility route, and if both fail the unit
    ''' is not alive. Later calls probe only the chosen route; any exception counts as not alive.
    ''' </summary>
    Public Function IsAlive(ByVal FirstTime As Boolean) As Boolean
        If FirstTime Then
            Dim isAliveSuccess As Boolean = False
            Try
                isAliveSuccess = EmpClient.AreYouThere(2000)
            Catch ex As Exception

            End Try

            If isAliveSuccess Then
                UseEmp = True
                Return True

            Else
                Try
                    'se non riesce qui vuol dire che non può connettersi tramite snmp
                    'però qui può connettersi tramite EMP, quindi fa fallire ugualmente
                    Mfr2Compatibility.SNMP.Get(1, 1, False)
                    UseEmp = False
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End If

        Else
            If UseEmp Then
                Try
                    Return EmpClient.AreYouThere(2000)
                Catch ex As Exception
                    Return False
                End Try

            Else
                Try
                    Mfr2Compatibility.SNMP.Get(1, 1, False)
                Catch ex As Exception
                    Return False
                End Try
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Always asks the EMP client, whatever UseEmp says; the results come back through the ByRef
    ''' arguments.
    ''' </summary>
    Public Sub ValidateUser(ByVal Username As String, ByVal Password As String, ByRef Validated As Boolean, ByRef ReadOnlyUser As Boolean)
        EmpClient.UserCheck(Username, Password, Validated, ReadOnlyUser, 2000)
    End Sub

    ''' <summary>
    ''' The two routes fill different collections: Users holds EMP accounts, Mfr2Compatibility.Users
    ''' the passwd entries.
    ''' </summary>
    Public Sub DownloadUserList()
        If UseEmp Then
            Users.Download()
        Else
            Mfr2Compatibility.Users.Download()
        End If
    End Sub

    ''' <summary>
    ''' EMP entries of every type are reduced to their names; the FTP route connects the primary
    ''' session on demand.
    ''' </summary>
    Public Function ListDirectory(ByVal dirPath As String) As String()
        If UseEmp Then
            Dim result As New List(Of String)
            For Each item As MainframeFile In EmpClient.ListDirectory(dirPath, 2000)
                result.Add(item.Name)
            Next
            Return result.ToArray

        Else
            If Not Mfr2Compatibility.FTP.PrimarySession.IsConnected Then Mfr2Compatibility.FTP.PrimarySession.Connect()
            Return Mfr2Compatibility.FTP.PrimarySession.GetNameList(dirPath)
        End If
    End Function

    ''' <summary>
    ''' Directory holding the boards' text files, the same one Board.DoDownload reads from.
    ''' </summary>
    Public Function ListRamConfigFiles() As String()
        If UseEmp Then
            Dim result As New List(Of String)
            For Each item As MainframeFile In EmpClient.ListDirectory("/tmp/user_ram/menu/Current", 2000)
                result.Add(item.Name)
            Next
            Return result.ToArray

        Else
            If Not Mfr2Compatibility.FTP.PrimarySession.IsConnected Then Mfr2Compatibility.FTP.PrimarySession.Connect()
            Return Mfr2Compatibility.FTP.PrimarySession.GetNameList("/tmp/user_ram/menu/Current")
        End If
    End Function

    ''' <summary>
    ''' Blocks until the transfer ends: EMP when its async state is finished, FTP when progress
    ''' reaches 100 or an exception is set; that exception is then thrown.
    ''' </summary>
    Public Sub DownloadFile(ByVal RemoteFilePath As String, ByVal LocalFilePath As String)
        If UseEmp Then
            Dim asyncState As New CommunicationProtocols.EMP.EmpClient.EmpClientAsyncState
            EmpClient.DownloadFileAsync(RemoteFilePath, LocalFilePath, asyncState, Nothing, Nothing, Nothing, 2000)
            Do
                Application.DoEvents()
            Loop Until asyncState.Finished
            If Not asyncState.ex Is Nothing Then
                Throw asyncState.ex
            End If

        Else
            If Not Mfr2Compatibility.FTP.PrimarySession.IsConnected Then Mfr2Compatibility.FTP.PrimarySession.Connect()
            Mfr2Compatibility.FTP.PrimarySession.DownloadFileAsync(RemoteFilePath, LocalFilePath)
            Do
                Application.DoEvents()
            Loop Until Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage = 100 OrElse Not Mfr2Compatibility.FTP.PrimarySession.AsyncException Is Nothing
            If Not Mfr2Compatibility.FTP.PrimarySession.AsyncException Is Nothing Then
                Throw Mfr2Compatibility.FTP.PrimarySession.AsyncException
            End If
        End If
    End Sub

    ''' <summary>
    ''' On the FTP route the callback fires only when the percentage rises, so each value is
    ''' reported once and 0 never; on the EMP route the client reports through
    ''' DownloadFile_Callback, which expects its State to be the AsyncProgress.
    ''' </summary>
    Public Sub DownloadFile(ByVal RemoteFilePath As String, ByVal LocalFilePath As String, ByVal ProgressCallback As AsyncProgress, ByVal Caller As Object)
        Dim progressPerc As Integer = 0

        If UseEmp Then
            Dim asyncState As New CommunicationProtocols.EMP.EmpClient.EmpClientAsyncState
            Dim c As New CommunicationProtocols.EMP.EmpClient.EmpClientProgressCallback(AddressOf DownloadFile_Callback)
            EmpClient.DownloadFileAsync(RemoteFilePath, LocalFilePath, asyncState, c, Caller, ProgressCallback, 2000)
            Do
                Application.DoEvents()
            Loop Until asyncState.Finished
            If Not asyncState.ex Is Nothing Then
                Throw asyncState.ex
            End If

        Else
            If Not Mfr2Compatibility.FTP.PrimarySession.IsConnected Then Mfr2Compatibility.FTP.PrimarySession.Connect()
            Mfr2Compatibility.FTP.PrimarySession.DownloadFileAsync(RemoteFilePath, LocalFilePath)
            Do
                Application.DoEvents()
                If Not ProgressCallback Is Nothing AndAlso Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage > progressPerc Then
                    progressPerc = Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage
                    ProgressCallback.Invoke(progressPerc)
                End If
            Loop Until Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage = 100 OrElse Not Mfr2Compatibility.FTP.PrimarySession.AsyncException Is Nothing
            If Not Mfr2Compatibility.FTP.PrimarySession.AsyncException Is Nothing Then
                Throw Mfr2Compatibility.FTP.PrimarySession.AsyncException
            End If
        End If
    End Sub

    ''' <summary>
    ''' Casts State back to the caller's AsyncProgress and passes the percentage on.
    ''' </summary>
    Private Sub DownloadFile_Callback(ByVal Percentage As Integer, ByVal State As Object)
        Dim progressCallback As AsyncProgress = State
        progressCallback.Invoke(Percentage)
    End Sub

    ''' <summary>
    ''' Returns the file's bytes, an empty array for an empty file on the EMP route. The FTP route
    ''' retries once: the first error clears RetryFlag and the loop downloads again, the second is
    ''' thrown. EMP errors are thrown at once.
    ''' </summary>
    Public Function DownloadFile(ByVal RemoteFilePath As String) As Byte()
        Dim RetryFlag As Boolean = True
        Do
            If UseEmp Then
                Dim asyncState As New CommunicationProtocols.EMP.EmpClient.EmpClientAsyncState
                EmpClient.DownloadFileAsync(RemoteFilePath, asyncState, Nothing, Nothing, Nothing, 2000)
                Do
                    Application.DoEvents()
                Loop Until asyncState.Finished
                If Not asyncState.ex Is Nothing Then
                    Throw asyncState.ex
                End If
                If asyncState.ReturnValue.Length = 0 Then
                    Return New Byte() {}
                End If
                Return CType(asyncState.ReturnValue, Byte())

            Else
                If Not Mfr2Compatibility.FTP.PrimarySession.IsConnected Then Mfr2Compatibility.FTP.PrimarySession.Connect()
                Mfr2Compatibility.FTP.PrimarySession.DownloadStreamAsync(RemoteFilePath)
                Do
                    Application.DoEvents()
                Loop Until Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage = 100 OrElse Not Mfr2Compatibility.FTP.PrimarySession.AsyncException Is Nothing
                If Not Mfr2Compatibility.FTP.PrimarySession.AsyncException Is Nothing Then
                    If RetryFlag Then
                        'se si verifica questo errore la prima volta (es. dopo 3-5 minuti di sessione FTP aperta)
                        'si ritenta il download una volta
                        RetryFlag = False
                    Else
                        Throw Mfr2Compatibility.FTP.PrimarySession.AsyncException
                    End If
                Else
                    Return Mfr2Compatibility.FTP.PrimarySession.StreamAsync
                End If
            End If
        Loop
    End Function

    ''' <summary>
    ''' Same as the byte-returning DownloadFile, with progress reported as in the overload that
    ''' writes to a local file.
    ''' </summary>
    Public Function DownloadFile(ByVal RemoteFilePath As String, ByVal ProgressCallback As AsyncProgress, ByVal Caller As Object) As Byte()
        Dim progressPerc As Integer = 0
        Dim RetryFlag As Boolean = True

        Do
            If UseEmp Then
                Dim asyncState As New CommunicationProtocols.EMP.EmpClient.EmpClientAsyncState
                Dim c As New CommunicationProtocols.EMP.EmpClient.EmpClientProgressCallback(AddressOf DownloadFile_Callback)
                EmpClient.DownloadFileAsync(RemoteFilePath, asyncState, c, Caller, ProgressCallback, 2000)
                Do
                    Application.DoEvents()
                Loop Until asyncState.Finished
                If Not asyncState.ex Is Nothing Then
                    Throw asyncState.ex
                End If
                If asyncState.ReturnValue.Length = 0 Then
                    Application.DoEvents()
                End If
                Return CType(asyncState.ReturnValue, Byte())

            Else
                If Not Mfr2Compatibility.FTP.PrimarySession.IsConnected Then Mfr2Compatibility.FTP.PrimarySession.Connect()
                Mfr2Compatibility.FTP.PrimarySession.DownloadStreamAsync(RemoteFilePath)
                Do
                    Application.DoEvents()
                    If Not ProgressCallback Is Nothing AndAlso Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage > progressPerc Then
                        progressPerc = Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage
                        ProgressCallback.Invoke(progressPerc)
                    End If
                Loop Until Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage = 100 OrElse Not Mfr2Compatibility.FTP.PrimarySession.AsyncException Is Nothing
                If Not Mfr2Compatibility.FTP.PrimarySession.AsyncException Is Nothing Then
                    If RetryFlag Then
                        'se si verifica questo errore la prima volta si ritenta il download una volta
                        RetryFlag = False
                    Else
                        Throw Mfr2Compatibility.FTP.PrimarySession.AsyncException
                    End If
                Else
                    Return Mfr2Compatibility.FTP.PrimarySession.StreamAsync
                End If
            End If
        Loop
    End Function

    ''' <summary>
    ''' EMP uploads synchronously and never calls ProgressCallback; FTP reports each rise in
    ''' percentage and throws the session's async exception.
    ''' </summary>
    Public Sub UploadFile(ByVal LocalFilePath As String, ByVal RemoteFilePath As String, Optional ByVal ProgressCallback As AsyncProgress = Nothing)
        Dim progressPerc As Integer = 0

        If UseEmp Then
            EmpClient.UploadFile(LocalFilePath, RemoteFilePath, 2000)

        Else
            If Not Mfr2Compatibility.FTP.PrimarySession.IsConnected Then Mfr2Compatibility.FTP.PrimarySession.Connect()
            Mfr2Compatibility.FTP.PrimarySession.UploadFileAsync(LocalFilePath, RemoteFilePath)
            Do
                Application.DoEvents()
                If Not ProgressCallback Is Nothing AndAlso Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage > progressPerc Then
                    progressPerc = Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage
                    ProgressCallback.Invoke(progressPerc)
                End If
            Loop Until Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage = 100 OrElse Not Mfr2Compatibility.FTP.PrimarySession.AsyncException Is Nothing
            If Not Mfr2Compatibility.FTP.PrimarySession.AsyncException Is Nothing Then
                Throw Mfr2Compatibility.FTP.PrimarySession.AsyncException
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same routes as UploadFile, with the bytes taken from memory.
    ''' </summary>
    Public Sub UploadData(ByVal Data As Byte(), ByVal RemoteFilePath As String, Optional ByVal ProgressCallback As AsyncProgress = Nothing)
        Dim progressPerc As Integer = 0

        If UseEmp Then
            EmpClient.UploadData(Data, RemoteFilePath, 2000)

        Else
            If Not Mfr2Compatibility.FTP.PrimarySession.IsConnected Then Mfr2Compatibility.FTP.PrimarySession.Connect()
            Mfr2Compatibility.FTP.PrimarySession.UploadStreamAsync(Data, RemoteFilePath)
            Do
                Application.DoEvents()
                If Not ProgressCallback Is Nothing AndAlso Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage > progressPerc Then
                    progressPerc = Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage
                    ProgressCallback.Invoke(progressPerc)
                End If
            Loop Until Mfr2Compatibility.FTP.PrimarySession.ProgressPercentage = 100 OrElse Not Mfr2Compatibility.FTP.PrimarySession.AsyncException Is Nothing
            If Not Mfr2Compatibility.FTP.PrimarySession.AsyncException Is Nothing Then
                Throw Mfr2Compatibility.FTP.PrimarySession.AsyncException
            End If
        End If
    End Sub

    ''' <summary>
    ''' On EMP a failure is retried once when RetryOnError is set, and the second failure is thrown;
    ''' on FTP the flag is handed to the session's DeleteFile.
    ''' </summary>
    Public Sub DeleteFile(ByVal FilePath As String, Optional ByVal RetryOnError As Boolean = True)
        If UseEmp Then
            Dim Retry As Boolean = RetryOnError
            Do
                Try
                    EmpClient.DeleteFile(FilePath, 2000)
                    Exit Do
                Catch ex As Exception
                    If Retry Then
                        Retry = False
                    Else
                        Throw
                    End If
                End Try
            Loop

        Else
            If Not Mfr2Compatibility.FTP.PrimarySession.IsConnected Then Mfr2Compatibility.FTP.PrimarySession.Connect()
            Mfr2Compatibility.FTP.PrimarySession.DeleteFile(FilePath, RetryOnError)
        End If
    End Sub

    Public Function FileExists(ByVal FilePath As String) As Boolean
        If UseEmp Then
            Return EmpClient.FileExists(FilePath, 2000)

        Else
            If Not Mfr2Compatibility.FTP.PrimarySession.IsConnected Then Mfr2Compatibility.FTP.PrimarySession.Connect()
            Return Mfr2Compatibility.FTP.PrimarySession.FileExists(FilePath)
        End If
    End Function

    ''' <summary>
    ''' EMP only, with a 10 s timeout.
    ''' </summary>
    Public Sub Backup(ByVal BackupFilePath As String)
        EmpClient.Backup(BackupFilePath, 10000)
    End Sub

    ''' <summary>
    ''' EMP runs the command synchronously. Telnet logs in with this mainframe's Username and
    ''' Password when needed, starts the write and pumps messages until it completes or errors; the
    ''' error text is thrown.
    ''' </summary>
    Public Function SendSystemCommand(ByVal Command As String, Optional ByVal Timeout As Int32 = 5000, _
                                      Optional ByVal ResponseCallback As AsyncResponse = Nothing) As String
        If UseEmp Then
            Return EmpClient.SysCommand(Command, Timeout)

        Else
            If Not Mfr2Compatibility.Telnet.PrimarySession.Connected Then
                Mfr2Compatibility.Telnet.PrimarySession.Connect(Me.Username, Me.Password)
            End If
            Mfr2Compatibility.Telnet.PrimarySession.WriteAsync(Command, Timeout)
            Dim response As String
            Do
                Application.DoEvents()
                ' While any response exists, each pump passes the callback the whole text received
                ' so far, not the new part, so the same text can arrive many times; every "# " in
                ' it is removed.
                If Not ResponseCallback Is Nothing AndAlso Mfr2Compatibility.Telnet.PrimarySession.AsyncResponse.Length > 0 Then
                    response = Mfr2Compatibility.Telnet.PrimarySession.AsyncHotResponse.Replace("# ", "")
                    ResponseCallback.Invoke(response)
                End If
            Loop Until Mfr2Compatibility.Telnet.PrimarySession.AsyncComplete OrElse Mfr2Compatibility.Telnet.PrimarySession.AsyncErrorMessage.Length > 0
            If Mfr2Compatibility.Telnet.PrimarySession.AsyncErrorMessage.Length > 0 Then
                Throw New Exception(Mfr2Compatibility.Telnet.PrimarySession.AsyncErrorMessage)
            End If
            ' The prompt stays on the returned text when the session's ReturnPromptOnResponse is
            ' True, its default.
            Return Mfr2Compatibility.Telnet.PrimarySession.AsyncResponse
        End If
    End Function

    ''' <summary>
    ''' The +8 skips the seven characters of "19222.1" and the dot after them.
    ''' </summary>
    Public Function GetVarByOid(ByVal Oid As String) As Board.MenuVariable
        'es. 1.3.6.1.4.1.19222.1.2.5
        'restituisce 2.5
        Dim VarPartOid As String = Oid.Substring(Oid.IndexOf("19222.1") + 8)
        ' The board node minus 2 is the board's location: node 1 is the main board (-1), node 2
        ' slot 0, and nodes 13 and 14 the PSUs (11 and 12).
        Dim SlotNode As Integer = CType(VarPartOid.Split(".")(0), Integer) - 2
        ' Only the first two numbers after the prefix are used, so a trailing instance part such
        ' as ".0" is ignored.
        Dim VarOidNode As Integer = VarPartOid.Split(".")(1)

        ' Returns Nothing when no variable of that board has the OID part; a node outside the
        ' known locations fails in GetBoard.
        Return GetBoard(CType(SlotNode, Board.BoardLocation)).Variables.GetItemByOIDPart(VarOidNode)

    End Function

    ''' <summary>
    ''' Any location other than Main and the power supplies indexes the slot collection by its
    ''' number, so only 0 to 9 are valid there.
    ''' </summary>
    Public Function GetBoard(ByVal Location As Board.BoardLocation) As Board
        If Location = Board.BoardLocation.Main Then
            Return _MainBoard
        ElseIf Location = Board.BoardLocation.HpPSU Then
            Return _HpPSU
        ElseIf Location = Board.BoardLocation.LpPSU Then
            Return _LpPSU
        Else
            Return _Slots(Location)
        End If
    End Function

    ''' <summary>
    ''' Replaces the power-supply and slot boards with empty ones on the same nodes, keeping the
    ''' main board; WithEvents and the slot setter hook the new boards' events.
    ''' </summary>
    Public Sub ClearSlots()
        _HpPSU = New Board(Board.BoardLocation.HpPSU, 13, Me)
        _LpPSU = New Board(Board.BoardLocation.LpPSU, 14, Me)
        For a As Integer = 0 To _Slots.Count - 1
            _Slots(a) = New Board(CType(a, Board.BoardLocation), a + 2, Me)
        Next
    End Sub

    ''' <summary>
    ''' Only slot locations 0 to 9 are valid; the node is the slot + 2, as at construction.
    ''' </summary>
    Public Sub ClearSlot(ByVal slot As Board.BoardLocation)
        _Slots(slot) = New Board(slot, slot + 2, Me)
    End Sub

    ''' <summary>
    ''' Reads error_list.txt: each LF-terminated line is "&lt;location&gt;
    ''' &lt;variable&gt;=&lt;value&gt;", and a "no error" line ends the list. An empty file leaves
    ''' the current list.
    ''' </summary>
    Public Sub DownloadAlarmList()
        Dim localAlarmList As New List(Of AlarmItem)

        'file contents
        Dim rawData As Byte()
        If UseEmp Then
            rawData = EmpClient.DownloadFile("/tmp/user_ram/data/error_list.txt", 2000)

            If rawData.Length = 0 Then
                Exit Sub
            End If

        Else
            rawData = Mfr2Compatibility.FTP.PrimarySession.DownloadStream("/tmp/user_ram/data/error_list.txt")
            If rawData.Length = 0 Then
                Exit Sub
            End If
        End If
        Dim rawDataString As String = ""
        For Each c As Byte In rawData
            rawDataString &= Chr(c)
        Next

        'read lines
        Dim line As String
        Dim CharIndex As Integer = 0
        Dim newLine As Integer

        ' A line not followed by LF, or an empty line, ends the method before _AlarmList is
        ' replaced, dropping what was parsed so far and keeping the old list.
        While CharIndex < rawDataString.Length
            newLine = rawDataString.IndexOf(vbLf, CharIndex)
            If newLine <> -1 AndAlso newLine > CharIndex Then
                line = rawDataString.Substring(CharIndex, newLine - CharIndex)
                ' Alarms parsed before "no error" are kept; with "no error" first the list becomes
                ' empty.
                If line = "no error" Then
                    Exit While
                End If

                ' A line without a space or "=" makes Substring throw. "Main Temp=High" gives
                ' location Main, name "Temp", value "High".
                Dim spacePos As Integer = line.IndexOf(" ")
                Dim equalsPos As Integer = line.IndexOf("=")
                Dim sLocation As String = line.Substring(0, spacePos)
                Dim varName As String = line.Substring(spacePos + 1, equalsPos - spacePos - 1)
                Dim alarmValue As String = line.Substring(equalsPos + 1)

                Dim location As Board.BoardLocation
                If sLocation = "Main" Then
                    location = Board.BoardLocation.Main
                ElseIf sLocation = "LpPws" Then
                    location = Board.BoardLocation.LpPSU
                ElseIf sLocation = "HpPws" Then
                    location = Board.BoardLocation.HpPSU
                Else
                    ' Any other token loses its first character and the rest is read as the slot
                    ' number, so a token "x3" means slot 3.
                    location = CType(sLocation.Substring(1), Integer)
                End If

                localAlarmList.Add(New AlarmItem(location, varName, alarmValue))

                ' Moves past the line and its LF.
                CharIndex += line.Length + 1
            Else
                Exit Sub
            End If
        End While

        ' Swapped in only after a full parse, so readers never see a partly filled list.
        _AlarmList = localAlarmList


    End Sub

#Region "events"
    ''' <summary>
    ''' Raised again for every board; the WithEvents fields keep these handlers attached after
    ''' ClearSlots reassigns them.
    ''' </summary>
    Public Event TextfileChanged(ByVal sender As Board)
    Private Sub _MainBoard_TextfileChanged(ByVal sender As Board) Handles _MainBoard.TextfileChanged
        RaiseEvent TextfileChanged(sender)
    End Sub
    Private Sub _HpPSU_TextfileChanged(ByVal sender As Board) Handles _HpPSU.TextfileChanged
        RaiseEvent TextfileChanged(sender)
    End Sub
    Private Sub _LpPSU_TextfileChanged(ByVal sender As Board) Handles _LpPSU.TextfileChanged
        RaiseEvent TextfileChanged(sender)
    End Sub
    Private Sub _Slots_TextfileChanged(ByVal sender As Board) Handles _Slots.TextfileChanged
        RaiseEvent TextfileChanged(sender)
    End Sub
#End Region 'events
#End Region 'methods

End Class
