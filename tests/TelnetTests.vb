''' <summary>
''' Telnet sessions and system commands over Telnet against the stand-in.
''' </summary>
Public Class TelnetTests
    Implements IClassFixture(Of UnitFixture)
    ''' <summary>
    ''' One fixture instance is shared by every test in this class, so all tests talk to the same
    ''' device process and the same root folder.
    ''' </summary>
    Private ReadOnly Unit As UnitFixture

    Public Sub New(ByVal fixture As UnitFixture)
        Unit = fixture
        ' xUnit builds a new TelnetTests for each test, so this runs before every test and undoes
        ' files an earlier test may have changed.
        Unit.Restore()
    End Sub

    <Fact>
    Public Sub SessionsLogInWriteAndLogInAgain()
        Dim m As Mainframe = Unit.Connect(False)
        Dim telnet As Mainframe.Compatibility.TelnetSessionCollection = m.Mfr2Compatibility.Telnet
        Dim primary As Mainframe.Compatibility.TelnetSession = telnet.PrimarySession
        Assert.Equal(Unit.TelnetPort, CInt(telnet.Port))
        primary.Connect("root", m.Password)
        ' Write returns the command's output plus the "# " prompt, with lines ended by LF.
        Assert.Equal("hi" & vbLf & "# ", primary.Write("echo hi"))

        Dim other As Mainframe.Compatibility.TelnetSession = telnet.OpenNewSession("root", m.Password)
        ' The count is the primary session plus the one just opened.
        Assert.Equal(2, telnet.Count)
        ' With this off, AsyncResponse can be compared with the raw file text, because no trailing
        ' prompt is appended.
        other.ReturnPromptOnResponse = False
        other.WriteAsync("cat etc/passwd")
        Assert.False(other.AsyncComplete)
        Do
            Windows.Forms.Application.DoEvents()
        Loop Until other.AsyncComplete
        Assert.Equal(File.ReadAllText(Unit.UnitFile("etc/passwd")), other.AsyncResponse)
        Assert.Equal("", other.AsyncErrorMessage)

        ' WriteAsync starts from an empty state, whatever the last call left.
        primary.WriteAsync("echo again")
        Assert.False(primary.AsyncComplete)
        Assert.Equal("", primary.AsyncResponse & primary.AsyncHotResponse & primary.AsyncErrorMessage)
        Do
            Windows.Forms.Application.DoEvents()
        Loop Until primary.AsyncComplete
        Assert.Equal("again" & vbLf & "# ", primary.AsyncHotResponse)

        ' Write logs in again after Disconnect, unless AutoLogin is off.
        primary.Disconnect()
        Assert.False(primary.Connected)
        ' AutoLogin is never set on primary, and Write logs it in again on its own.
        Assert.Equal("x" & vbLf & "# ", primary.Write("echo x"))
        Assert.True(primary.Connected)
        other.AutoLogin = False
        other.Disconnect()
        ' With AutoLogin off, Write on a disconnected session throws instead of reconnecting.
        Assert.Throws(Of Exception)(Function() other.Write("echo x"))
        Assert.False(other.Connected)
    End Sub

    <Fact>
    Public Sub SystemCommandAnswersItsOutputAndTheCallbackGetsItWithoutThePrompt()
        Dim m As Mainframe = Unit.Connect(False)
        Dim seen As New List(Of String)
        Dim result As String = m.SendSystemCommand("echo hi; echo there", 5000, Sub(response) seen.Add(response))
        Assert.Equal("hi" & vbLf & "there" & vbLf & "# ", result)
        ' The callback's last value is the output without the trailing "# " that the return value
        ' carries.
        Assert.Equal("hi" & vbLf & "there" & vbLf, seen.Last())
    End Sub

    <Fact>
    Public Sub WrongLoginIsRefusedAndAddsNoSession()
        Dim m As Mainframe = Unit.Connect(False)
        Dim telnet As Mainframe.Compatibility.TelnetSessionCollection = m.Mfr2Compatibility.Telnet
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() telnet.OpenNewSession("root", "wrong"))
        Assert.Contains("Login incorrect", ex.Message)
        ' A refused login leaves only the primary session in the collection.
        Assert.Equal(1, telnet.Count)
    End Sub

    <Fact>
    Public Sub CommandPastItsTimeoutThrowsAndItsEndIsLeftForRead()
        Dim m As Mainframe = Unit.Connect(False)
        ' "sleep 2" outlasts the 500 ms limit, and the exception message names that limit.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() m.SendSystemCommand("sleep 2; echo late", 500))
        Assert.Contains("500 ms", ex.Message)
        Dim session As Mainframe.Compatibility.TelnetSession = m.Mfr2Compatibility.Telnet.PrimarySession
        Assert.True(session.Connected)
        Dim deadline As Date = Now.AddSeconds(30)
        ' Seven bytes is "late" (4), LF (1) and "# " (2). The loop polls every 50 ms and gives up
        ' after 30 s.
        Do Until session.AvailableBytes >= 7 OrElse Now > deadline
            Threading.Thread.Sleep(50)
        Loop
        Assert.Equal("late" & vbLf & "# ", session.Read())
    End Sub
End Class
