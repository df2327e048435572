Imports System.Text
Imports MyClasses.CommunicationProtocols.FtpClient

''' <summary>
''' The jobs that go over FTP (a unit without EMP), against the stand-in's FTP server.
''' </summary>
Public Class FtpTests
    Implements IClassFixture(Of UnitFixture)
    Private ReadOnly Unit As UnitFixture
    ''' <summary>
    ''' Folder on the unit that holds the current menu files.
    ''' </summary>
    Private Const Current As String = "/tmp/user_ram/menu/Current/"

    Public Sub New(ByVal fixture As UnitFixture)
        Unit = fixture
        Unit.Restore()
    End Sub

    Private Function Connect() As Mainframe
        ' Connect(False) gives a Mainframe without EMP, so every job in this class goes over FTP.
        Return Unit.Connect(False)
    End Function

    ''' <summary>
    ''' The unit's main board made MFR/1 in the copy of the root.
    ''' </summary>
    Private Sub MakeMfr1()
        Dim main As String = Unit.UnitFile(Current & "ekmfr.txt")
        ' Swapping every "MFR/2" for "MFR/1" in the main board's file makes a later download of
        ' that board see an MFR/1 unit.
        File.WriteAllText(main, File.ReadAllText(main).Replace("MFR/2", "MFR/1"))
    End Sub

    <Fact>
    Public Sub SessionsOpenOnThePortAndRetryAfterAFailedLogin()
        ' The collection starts with one session, the primary. A failed OpenNewSession adds
        ' nothing, so the count stays at 1.
        Dim ftp As Mainframe.Compatibility.FtpSessionCollection = Connect().Mfr2Compatibility.FTP
        Assert.Equal(Unit.FtpPort, CInt(ftp.Port))
        Assert.ThrowsAny(Of Exception)(Function() ftp.OpenNewSession("root", "wrong"))
        Assert.Equal(1, ftp.Count)

        ' A successful OpenNewSession adds a connected session that uses the collection's port,
        ' bringing the count to 2.
        Dim s As Mainframe.Compatibility.FtpSession = ftp.OpenNewSession("root", "FTP_PASSWORD_PLACEHOLDER")
        Assert.Equal(2, ftp.Count)
        Assert.True(s.IsConnected)
        Assert.Equal(ftp.Port, s.ControlPort)
        ' Switches the following transfers to active mode.
        s.UsePassive = False
        Dim local As String = Path.GetTempFileName()
        File.WriteAllText(local, "from a file")
        s.MakeDirectory("/d")
        s.UploadStream(Encoding.ASCII.GetBytes("from memory"), "/d/a.txt")
        s.UploadFile(local, "/d/b.txt")
        Assert.Equal({"a.txt", "b.txt"}, s.GetNameList("/d").OrderBy(Function(n) n))
        Assert.Equal("from memory", Encoding.ASCII.GetString(s.DownloadStream("/d/a.txt")))
        s.DownloadFile("/d/a.txt", local)
        Assert.Equal("from memory", File.ReadAllText(local))
        ' GetList without a path lists the root, where "etc" must appear as a directory.
        Assert.Contains(s.GetList(), Function(i) i.Name = "etc" AndAlso i.Type = FluentFTP.FtpObjectType.Directory)
        Assert.Equal(2, s.GetList("/d").Length)
        Assert.Contains(s.GetList("/d", FtpListOption.Auto), Function(i) i.Name = "b.txt" AndAlso i.Type = FluentFTP.FtpObjectType.File)
        s.DeleteFile("/d/a.txt")
        s.DeleteFile("/d/b.txt")
        s.RemoveDirectory("/d")
        ' The directory must be gone from the unit's disk, not just from the listing.
        Assert.False(Directory.Exists(Unit.UnitFile("d")))
        s.Disconnect()
        Assert.False(s.IsConnected)
        ' Calling Disconnect on a session that is already disconnected must not throw.
        s.Disconnect()

        ' An operation of a session not connected connects first.
        Assert.False(ftp.PrimarySession.IsConnected)
        Assert.Contains("root:", Encoding.ASCII.GetString(ftp.PrimarySession.DownloadStream("/etc/passwd")))
        Assert.True(ftp.PrimarySession.IsConnected)

        ' A failed login leaves the session not connected, so the next call logs in anew.
        ftp.PrimarySession.Disconnect()
        ' With a wrong password the call fails. Restoring the right one must work on the very next
        ' call, with no reconnect needed in between.
        ftp.PrimarySession.Credentials = New Net.NetworkCredential("root", "wrong")
        Assert.ThrowsAny(Of Exception)(Function() ftp.PrimarySession.GetNameList("/etc"))
        ftp.PrimarySession.Credentials = New Net.NetworkCredential("root", "FTP_PASSWORD_PLACEHOLDER")
        Assert.Equal({"passwd"}, ftp.PrimarySession.GetNameList("/etc"))
        File.Delete(local)

        ' A busy unit answers 421 and closes: the retry connects anew instead of waiting out a read.
        Dim busy As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        busy.Start()
        ' The thread accepts exactly two connections, a first try and one retry. On each it writes
        ' the 10 bytes "421 busy" plus CRLF, then closes it.
        Dim refuse As New Threading.Thread(Sub()
                                               For a As Integer = 1 To 2
                                                   Using c As Net.Sockets.TcpClient = busy.AcceptTcpClient()
                                                       c.GetStream().Write(Encoding.ASCII.GetBytes("421 busy" & vbCrLf), 0, 10)
                                                   End Using
                                               Next
                                           End Sub)
        refuse.Start()
        ' Port is a UShort, hence the CUShort. The Disconnect that follows makes the next call
        ' connect to the busy listener.
        ftp.Port = CUShort(CType(busy.LocalEndpoint, Net.IPEndPoint).Port)
        ftp.PrimarySession.Disconnect()
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Assert.Contains("421", Assert.ThrowsAny(Of Exception)(Function() ftp.PrimarySession.GetNameList("/etc")).Message)
        ' Both the refusing thread and the failed call must finish within 5 s, so neither attempt
        ' waits out a read timeout.
        Assert.True(refuse.Join(5000) AndAlso clock.ElapsedMilliseconds < 5000)
        busy.Stop()
    End Sub

    <Fact>
    Public Sub FilesTravelBothWaysWithProgress()
        Dim m As Mainframe = Connect()
        ' Over FTP, ListRamConfigFiles must give the same three names as over EMP.
        Assert.Equal({"ekmfr.txt", "hp_psu.txt", "slot0.txt"}, m.ListRamConfigFiles().OrderBy(Function(n) n))
        Assert.Equal({"passwd"}, m.ListDirectory("/etc"))

        ' Big enough for the progress to be seen below 100 while it runs.
        Dim data(3000000) As Byte
        Call New Random(1).NextBytes(data)
        Dim seen As New List(Of Integer)
        ' The same delegate is used for the upload and for each download overload below. Only seen
        ' being non-empty is checked, not a final 100.
        Dim progress As New Mainframe.AsyncProgress(Sub(p) seen.Add(p))
        Dim local As String = Path.GetTempFileName()
        m.UploadData(data, "/tmp/big.bin", progress)
        Assert.NotEmpty(seen)
        Assert.Equal(data, File.ReadAllBytes(Unit.UnitFile("tmp/big.bin")))
        Assert.Equal(data, m.DownloadFile("/tmp/big.bin"))
        seen.Clear()
        Assert.Equal(data, m.DownloadFile("/tmp/big.bin", progress, Nothing))
        Assert.NotEmpty(seen)
        m.DownloadFile("/tmp/big.bin", local)
        Assert.Equal(data, File.ReadAllBytes(local))
        File.Delete(local)
        seen.Clear()
        m.DownloadFile("/tmp/big.bin", local, progress, Nothing)
        Assert.NotEmpty(seen)
        Assert.Equal(data, File.ReadAllBytes(local))

        ' Uploads from a local path and checks the copy on disk, through FileExists and after
        ' DeleteFile.
        m.UploadFile(local, "/tmp/copy.bin")
        Assert.Equal(data, File.ReadAllBytes(Unit.UnitFile("tmp/copy.bin")))
        Assert.True(m.FileExists("/tmp/copy.bin"))
        m.DeleteFile("/tmp/copy.bin")
        Assert.False(File.Exists(Unit.UnitFile("tmp/copy.bin")))
        Assert.False(m.FileExists("/tmp/copy.bin"))
        File.Delete(local)
    End Sub

    <Fact>
    Public Sub DownloadTextFileRaisesTextfileChangedOnAChange()
        Dim m As Mainframe = Connect()
        m.MainBoard.DownloadTextFile()
        Assert.Equal("MFR/2 Main Board", m.MainBoard.BoardName)
        Assert.Equal("1.150", m.SwRev.ToString())
        ' Once the MFR/2 main board is downloaded, the primary session stays connected between
        ' jobs.
        Assert.True(m.Mfr2Compatibility.FTP.PrimarySession.StayConnected)
        m.Slots(0).DownloadTextFile()
        Assert.Equal("12.50", m.Slots(0).Variables("Level").CurrentValue.Trim())

        Dim boardRaised, mainframeRaised As Integer
        ' Handlers on the board and on the Mainframe count their events separately.
        AddHandler m.Slots(0).TextfileChanged, Sub(b) boardRaised += 1
        AddHandler m.TextfileChanged, Sub(b) mainframeRaised += 1
        ' Downloading an unchanged file raises neither event.
        m.Slots(0).DownloadTextFile()
        Assert.Equal(0, boardRaised + mainframeRaised)
        Dim text As String = File.ReadAllText(Unit.UnitFile(Current & "slot0.txt"))
        ' After 12.50 is changed to 13.00 on the unit, the next download raises exactly one event
        ' at each level.
        m.UploadData(Encoding.ASCII.GetBytes(text.Replace("12.50", "13.00")), Current & "slot0.txt")
        m.Slots(0).DownloadTextFile()
        Assert.Equal(1, boardRaised)
        Assert.Equal(1, mainframeRaised)
        Assert.Equal("13.00", m.Slots(0).Variables("Level").CurrentValue.Trim())
    End Sub

    <Fact>
    Public Sub AlarmListMarksBoards()
        Dim m As Mainframe = Connect()
        m.DownloadAlarmList()
        Assert.Equal(4, m.AlarmList.Count)
        ' The first alarm's value is "High", and the PSU is marked alarmed as well as the main
        ' board and slot 0.
        Assert.Equal("High", m.AlarmList(0).AlarmValue)
        Assert.True(m.MainBoard.IsAlarmed)
        Assert.True(m.Slots(0).IsAlarmed)
        Assert.False(m.Slots(0).IsEmpty)
        Assert.True(m.Slots(3).IsEmpty)
        Assert.False(m.Slots(1).IsAlarmed)
        Assert.True(m.HpPSU.IsAlarmed)
    End Sub

    <Fact>
    Public Sub PasswdUsersAreDownloadedAndUploaded()
        Dim m As Mainframe = Connect()
        m.MainBoard.DownloadTextFile()
        Dim users As Mainframe.Compatibility.UserCollection = m.Mfr2Compatibility.Users
        users.Download()
        ' Download reads the passwd entries in file order: root, then op1.
        Assert.Equal({"root", "op1"}, users.Cast(Of Mainframe.Compatibility.User).Select(Function(u) u.Username))
        ' op1 holds uid 501, so GetFirstFreeUid(5) gives 502, as the check after the re-download
        ' confirms.
        users.Add(New Mainframe.Compatibility.User("op2", "$1$p$p", users.GetFirstFreeUid(5), 5, "", "/home/op2", "/bin/sh"))
        users.Remove("root")
        users.Upload()
        ' Upload writes one line per user, in list order, each ended by LF. root is gone, and
        ' op2's empty comment field stays as "::".
        Assert.Equal("op1:$1$o$o:501:5:Operator:/home/op1:/bin/sh" & vbLf & "op2:$1$p$p:502:5::/home/op2:/bin/sh" & vbLf, _
                     File.ReadAllText(Unit.UnitFile("etc/passwd")))
        users.Download()
        Assert.Equal(2, users.Count)
        Assert.Equal(502, users("op2").Uid)
    End Sub

    ''' <summary>
    ''' An MFR/1 main board: the primary session stops staying connected, and the users are read
    ''' from /usr/etc/passwd.
    ''' </summary>
    <Fact>
    Public Sub Mfr1Unit()
        MakeMfr1()
        Directory.CreateDirectory(Unit.UnitFile("usr/etc"))
        ' The user "old" appears only in usr/etc/passwd, so it must come back from the users
        ' download.
        File.WriteAllText(Unit.UnitFile("usr/etc/passwd"), "old:$1$x$x:601:6::/:/bin/sh" & vbLf)
        Dim m As Mainframe = Connect()
        m.MainBoard.DownloadTextFile()
        Dim session As Mainframe.Compatibility.FtpSession = m.Mfr2Compatibility.FTP.PrimarySession
        Assert.False(session.StayConnected)
        ' The session stays disconnected after the main board download, after the users download
        ' and after the slot download.
        Assert.False(session.IsConnected)
        m.Mfr2Compatibility.Users.Download()
        Assert.False(session.IsConnected)
        Assert.Equal("old", m.Mfr2Compatibility.Users(0).Username)
        m.Slots(0).DownloadTextFile()
        Assert.False(session.IsConnected)
        Assert.Equal(5, m.Slots(0).Variables.Count)
    End Sub

    ''' <summary>
    ''' A download that fails on its retry too throws, and leaves no stale failure behind.
    ''' </summary>
    <Fact>
    Public Sub FailedDownloads()
        Dim m As Mainframe = Connect()
        ' Both download overloads must throw for a missing file.
        Assert.ThrowsAny(Of Exception)(Function() m.DownloadFile("/tmp/absent.txt"))
        Dim local As String = Path.GetTempFileName()
        Assert.ThrowsAny(Of Exception)(Sub() m.DownloadFile("/tmp/absent.txt", local))
        File.Delete(local)
        ' A download of an existing file right after the failures must succeed and return its
        ' content.
        Assert.Contains("no error", Encoding.ASCII.GetString(m.DownloadFile("/tmp/user_ram/data/error_list.txt")))
    End Sub

    <Fact>
    Public Sub TruncatedMenuFileIsCorrupted()
        Dim slot As String = Unit.UnitFile(Current & "slot0.txt")
        ' Every "end" is removed, including the terminator line, so the download must throw with
        ' exactly "file is corrupted.".
        File.WriteAllText(slot, File.ReadAllText(slot).Replace("end", ""))
        Dim m As Mainframe = Connect()
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() m.Slots(0).DownloadTextFile())
        Assert.Equal("file is corrupted.", ex.Message)
    End Sub
End Class
