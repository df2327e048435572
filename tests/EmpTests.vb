Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports MyClasses.CommunicationProtocols.EMP

''' <summary>
''' The jobs over EMP against the stand-in, and the error paths they rest on.
''' </summary>
Public Class EmpTests
    Implements IClassFixture(Of UnitFixture)
    Private ReadOnly Unit As UnitFixture
    ''' <summary>
    ''' Path of slot 0's menu file as the unit sees it; Unit.UnitFile turns it into the local file
    ''' the unit serves, so a test can edit that file or read it back.
    ''' </summary>
    Private Const Slot0 As String = "/tmp/user_ram/menu/Current/slot0.txt"

    ''' <summary>
    ''' xUnit builds a new EmpTests for each test but shares one UnitFixture across the class, so
    ''' calling Restore here runs it before every test.
    ''' </summary>
    Public Sub New(ByVal fixture As UnitFixture)
        Unit = fixture
        Unit.Restore()
    End Sub

    ''' <summary>
    ''' Builds an EmpClient directly instead of going through a Mainframe, so a test can pick the
    ''' password and the port. The host is always loopback.
    ''' </summary>
    Private Function Client(ByVal password As String, ByVal port As Integer) As EmpClient
        Return New EmpClient(password, "PRIVPHRASE_PLACEHOLDER") With {.Host = "127.0.0.1", .Port = port}
    End Function

    ''' <summary>
    ''' Binding to port 0 makes the OS pick a free port. Stopping the listener at once leaves that
    ''' port closed, so a connection to it is refused unless something else takes the port in the
    ''' meantime.
    ''' </summary>
    Private Shared Function ClosedPort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ClosedPort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    <Fact>
    Public Sub IsAliveTellsWhetherEmpAnswers()
        ' Connect(True) gives a Mainframe that uses EMP; FtpTests and SnmpTests pass False for a
        ' unit without it.
        Dim mf As Mainframe = Unit.Connect(True)
        Assert.True(mf.IsAlive(False))
        ' Once EmpPort points at a closed port, IsAlive must report False.
        mf.EmpPort = ClosedPort()
        Assert.False(mf.IsAlive(False))
    End Sub

    <Fact>
    Public Sub DownloadTextFileLoadsMainBoardAndSlot()
        Dim mf As Mainframe = Unit.Connect(True)
        mf.MainBoard.DownloadTextFile()
        mf.Slots(0).DownloadTextFile()
        Assert.Equal("MFR/2 Main Board", mf.MainBoard.BoardName)
        Assert.True(mf.IsAlarmListFeaturePresent)
        Assert.Equal("Audio Board AB-1", mf.Slots(0).BoardName)
        Assert.Equal(5, mf.Slots(0).Variables.Count)
        ' The test does not rely on the order in which ListRamConfigFiles returns names, so it
        ' sorts them before comparing.
        Assert.Equal(New String() {"ekmfr.txt", "hp_psu.txt", "slot0.txt"}, mf.ListRamConfigFiles().OrderBy(Function(n) n).ToArray())
    End Sub

    <Fact>
    Public Sub GetReadsTheUnitsCurrentValue()
        Dim mf As Mainframe = Unit.Connect(True)
        mf.MainBoard.DownloadTextFile()
        mf.Slots(0).DownloadTextFile()
        ' The unit's file is edited after the download. Reading back 13.25 rather than 12.50 shows
        ' that Get asks the unit instead of returning the downloaded value.
        File.WriteAllText(Unit.UnitFile(Slot0), File.ReadAllText(Unit.UnitFile(Slot0)).Replace(" 12.50", " 13.25"))
        Assert.Equal("192.168.0.10", mf.MainBoard.Variables("Status\Ip Address").Get())
        Assert.Equal("13.25", mf.Slots(0).Variables("Output\Level").Get())
    End Sub

    <Fact>
    Public Sub SetWritesTheUnitsValue()
        Dim mf As Mainframe = Unit.Connect(True)
        mf.MainBoard.DownloadTextFile()
        mf.Slots(0).DownloadTextFile()
        mf.MainBoard.Variables("Status\Ip Address").Set("10.1.1.1")
        mf.Slots(0).Variables("Output\Network\Gateway").Set("10.0.0.9")
        ' A Double is formatted to the menu's style: 7.5 reads back as "7.50", and the file holds
        ' "$  7.50&dB", padded to the field's width.
        mf.Slots(0).Variables("Output\Level").Set(7.5)
        Assert.Equal("10.1.1.1", mf.MainBoard.Variables("Status\Ip Address").Get())
        Assert.Equal("7.50", mf.Slots(0).Variables("Output\Level").Get())
        Dim slotFile As String = File.ReadAllText(Unit.UnitFile(Slot0))
        Assert.Contains("$  7.50&dB", slotFile)
        Assert.Contains("Gateway=@10.0.0.9(RW)", slotFile)
        ' Sw Rev is a read-only variable, so Set on it must throw.
        Assert.Throws(Of Exception)(Sub() mf.MainBoard.Variables("Sw Rev").Set("2.0"))
    End Sub

    <Fact>
    Public Sub AlarmListMarksBoards()
        Dim mf As Mainframe = Unit.Connect(True)
        ' DownloadAlarmList fills AlarmList with 4 entries. It also sets each board's IsAlarmed
        ' and IsEmpty, which the asserts below check for the main board and slots 0, 1 and 3.
        mf.DownloadAlarmList()
        Assert.Equal(4, mf.AlarmList.Count)
        Assert.True(mf.MainBoard.IsAlarmed)
        Assert.True(mf.Slots(0).IsAlarmed)
        Assert.False(mf.Slots(1).IsAlarmed)
        Assert.True(mf.Slots(3).IsEmpty)
        Assert.False(mf.Slots(0).IsEmpty)
    End Sub

    <Fact>
    Public Sub UsersAreManagedOnTheUnit()
        Dim mf As Mainframe = Unit.Connect(True)
        mf.DownloadUserList()
        Assert.False(mf.Users("root").ReadOnlyUser)
        Dim before As Integer = mf.Users.Count
        ' Add creates the user on the unit. ValidateUser then checks the name and password there
        ' and returns its results through the two ByRef flags.
        mf.Users.Add("op2", "pw2", False)
        Dim validated, readOnlyUser As Boolean
        mf.ValidateUser("op2", "pw2", validated, readOnlyUser)
        Assert.True(validated)
        Assert.False(readOnlyUser)
        mf.ValidateUser("op2", "wrong", validated, readOnlyUser)
        Assert.False(validated)

        ' Modify rewrites the password and the read-only right together. The old password pw2 no
        ' longer applies, so the check uses pw3.
        mf.Users("op2").Modify("op2", "pw3", True)
        Assert.True(mf.Users("op2").ReadOnlyUser)
        mf.ValidateUser("op2", "pw3", validated, readOnlyUser)
        Assert.True(validated AndAlso readOnlyUser)

        mf.Users.Remove("op2")
        Assert.Null(mf.Users("op2"))
        ' A user on the unit that a list never downloaded does not hold is removed all the same.
        mf.Users.Add("op3", "pw3", False)
        ' A second, fresh Mainframe performs the removal, so its user list was never downloaded.
        ' The re-download into mf then shows both op2 and op3 gone, with the count back to its
        ' starting value.
        Unit.Connect(True).Users.Remove("op3")
        mf.Users.Download()
        Assert.Equal(before, mf.Users.Count)
        Assert.Null(mf.Users("op2"))
    End Sub

    <Fact>
    Public Sub AddingAnExistingUserLeavesTheListUnchanged()
        Dim mf As Mainframe = Unit.Connect(True)
        mf.Users.Download()
        Dim before As Integer = mf.Users.Count
        ' Adding a name that already exists throws. The local count is unchanged, and after a
        ' re-download root is still not read-only, so the True passed here was never applied.
        Assert.Throws(Of Exception)(Sub() mf.Users.Add("root", "x", True))
        Assert.Equal(before, mf.Users.Count)
        mf.Users.Download()
        Assert.False(mf.Users("root").ReadOnlyUser)
    End Sub

    <Fact>
    Public Sub FilesTravelBothWays()
        Dim mf As Mainframe = Unit.Connect(True)
        ' The array holds 100000 bytes (indexes 0 to 99999). The seeded Random fills it the same
        ' way on every run, so any byte lost or reordered in transit shows.
        Dim data(99999) As Byte
        Call New Random(1).NextBytes(data)
        mf.UploadData(data, "/tmp/user_ram/blob.bin")
        Assert.Equal(data, File.ReadAllBytes(Unit.UnitFile("/tmp/user_ram/blob.bin")))
        Assert.Equal(New String() {"blob.bin", "data", "menu"}, mf.ListDirectory("/tmp/user_ram").OrderBy(Function(n) n).ToArray())
        ' The EmpClient overload of ListDirectory takes a timeout in milliseconds and returns
        ' entries with a type. The dictionary maps each entry name to that type.
        Dim types = Client("PASSWORD_PLACEHOLDER", Unit.EmpPort).ListDirectory("/tmp/user_ram", 2000).ToDictionary(Function(f) f.Name, Function(f) f.Type)
        Assert.Equal(Mainframe.MainframeFile.MainframeFileType.Directory, types("data"))
        Assert.Equal(Mainframe.MainframeFile.MainframeFileType.Regular, types("blob.bin"))

        Dim local As String = Path.GetTempFileName()
        mf.DownloadFile("/tmp/user_ram/blob.bin", local)
        Assert.Equal(data, File.ReadAllBytes(local))
        ' Without a local path, DownloadFile returns the bytes themselves.
        Assert.Equal(data, mf.DownloadFile("/tmp/user_ram/blob.bin"))

        Dim progress As New List(Of Integer)
        Dim threads As New List(Of Integer)
        ' The callback records each percentage together with the thread it ran on, for the
        ' ordering and thread checks below.
        Dim onProgress As Mainframe.AsyncProgress = Sub(p As Integer)
                                                        progress.Add(p)
                                                        threads.Add(Threading.Thread.CurrentThread.ManagedThreadId)
                                                    End Sub
        ' Passing Nothing as the control leaves the callback's thread unchecked; only the final
        ' 100 and the file content are asserted.
        mf.DownloadFile(Slot0, local, onProgress, Nothing)
        Assert.Equal(100, progress.Last())
        Assert.Equal(File.ReadAllBytes(Unit.UnitFile(Slot0)), File.ReadAllBytes(local))
        progress.Clear()
        threads.Clear()
        ' CreateControl gives the control a handle on the test thread. Every recorded thread id
        ' must then equal the test thread's, and the percentages must never decrease.
        Using form As New Windows.Forms.Control
            form.CreateControl()
            Assert.Equal(data, mf.DownloadFile("/tmp/user_ram/blob.bin", onProgress, form))
        End Using
        Assert.True(progress.Count > 1 AndAlso progress.Last() = 100)
        Assert.Equal(progress.OrderBy(Function(p) p), progress)
        Assert.All(threads, Sub(id) Assert.Equal(Threading.Thread.CurrentThread.ManagedThreadId, id))
        ' The call's 2000 ms bounds each wait for the unit, not the whole transfer.
        Dim waited As Boolean = False
        ' Only the first callback sleeps, 100 ms longer than 2000 ms; setting waited to True makes
        ' every later callback return at once. The download must still return all the bytes.
        Assert.Equal(data, mf.DownloadFile("/tmp/user_ram/blob.bin", Sub(p As Integer)
                                                                          If Not waited Then Threading.Thread.Sleep(2100)
                                                                          waited = True
                                                                      End Sub, Nothing))

        ' The temp file is reused for the upload round trip. FileExists and DeleteFile both act on
        ' the unit, as the local check of up.txt confirms.
        File.WriteAllText(local, "uploaded")
        mf.UploadFile(local, "/tmp/user_ram/up.txt")
        Assert.True(mf.FileExists("/tmp/user_ram/up.txt"))
        Assert.Equal("uploaded", File.ReadAllText(Unit.UnitFile("/tmp/user_ram/up.txt")))
        mf.DeleteFile("/tmp/user_ram/up.txt")
        Assert.False(mf.FileExists("/tmp/user_ram/up.txt"))
        File.Delete(local)
    End Sub

    <Fact>
    Public Sub MissingFileThrows()
        Dim mf As Mainframe = Unit.Connect(True)
        ' Both a download and a delete of a missing path must carry the unit's "no such file" text
        ' in the exception message.
        Assert.Contains("no such file", Assert.Throws(Of Exception)(Function() mf.DownloadFile("/tmp/none.txt")).Message)
        Assert.Contains("no such file", Assert.Throws(Of Exception)(Sub() mf.DeleteFile("/tmp/none.txt")).Message)
    End Sub

    <Fact>
    Public Sub BackupHoldsTheMenuFiles()
        Dim mf As Mainframe = Unit.Connect(True)
        Dim local As String = Path.GetTempFileName()
        ' Backup writes a zip archive. Its ekmfr.txt entry must match the menu file's text
        ' exactly, and slot0.txt must also be present.
        mf.Backup(local)
        Using archive As ZipArchive = ZipFile.OpenRead(local)
            Dim entry As ZipArchiveEntry = archive.GetEntry("ekmfr.txt")
            Using reader As New StreamReader(entry.Open())
                Assert.Equal(File.ReadAllText(Unit.MenuFile("ekmfr.txt")), reader.ReadToEnd())
            End Using
            Assert.NotNull(archive.GetEntry("slot0.txt"))
        End Using
        File.Delete(local)
    End Sub

    <Fact>
    Public Sub SystemCommandReturnsItsOutput()
        Dim mf As Mainframe = Unit.Connect(True)
        ' The command runs on the unit, and its raw output, including the trailing LF, comes back
        ' as the result.
        Assert.Equal("error_list.txt" & vbLf, mf.SendSystemCommand("ls tmp/user_ram/data"))
        ' A command past its timeout is an error; the unit still answers the next call.
        Assert.Contains("within 300 ms", Assert.Throws(Of Exception)(Function() mf.SendSystemCommand("sleep 1; echo late", 300)).Message)
        ' The wait outlasts the abandoned command's 1 s sleep. The next call must then return only
        ' its own output, "next".
        Threading.Thread.Sleep(1500)
        Assert.Equal("next" & vbLf, mf.SendSystemCommand("echo next"))
    End Sub

    <Fact>
    Public Sub SnmpAgentVersionAndRestart()
        Dim mf As Mainframe = Unit.Connect(True)
        ' The agent starts at version 1. Setting it back to 1 before the restart lets the SNMP Get
        ' at board 1, variable 1 read the main board name afterwards.
        Assert.Equal(1, mf.SnmpAgent.GetSnmpVersion())
        mf.SnmpAgent.SetSnmpVersion(2)
        Assert.Equal(2, mf.SnmpAgent.GetSnmpVersion())
        mf.SnmpAgent.SetSnmpVersion(1)
        mf.SnmpAgent.RestartAgent()
        Assert.Equal("MFR/2 Main Board", mf.Mfr2Compatibility.SNMP.Get(1, 1, False).Value)
    End Sub

    <Fact>
    Public Sub WrongPasswordAndSilentUnitAreErrors()
        ' A wrong password yields a message of exactly "access denied".
        Assert.Equal("access denied", Assert.Throws(Of Exception)(Function() Client("wrong", Unit.EmpPort).AreYouThere(2000)).Message)
        ' This listener is started but never accepts or answers. Connects still complete through
        ' the backlog, so AreYouThere(500) must time out on its own, within the 5 s bound.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Try
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Assert.Throws(Of Exception)(Function() Client("PASSWORD_PLACEHOLDER", CType(silent.LocalEndpoint, IPEndPoint).Port).AreYouThere(500))
            Assert.True(clock.ElapsedMilliseconds < 5000)
        Finally
            silent.Stop()
        End Try
    End Sub
End Class
