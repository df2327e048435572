Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' SNMP v1 without EMP against the stand-in: reads and writes, the liveness probe, live variables
''' and the error paths they rest on.
''' The sample main board says Sw Rev 1.150, which is from 1.99 on.
''' </summary>
Public Class SnmpTests
    Implements IClassFixture(Of UnitFixture)
    Private ReadOnly Unit As UnitFixture

    Public Sub New(ByVal fixture As UnitFixture)
        Unit = fixture
        Unit.Restore()
    End Sub

    ''' <summary>
    ''' A Mainframe without EMP, with its main board and slot 0 downloaded from the unit.
    ''' </summary>
    Private Function Loaded() As Mainframe
        ' Downloading the main board first also sets the Sw Rev, which decides how later Get and
        ' Set calls encode values.
        Dim mf As Mainframe = Unit.Connect(False)
        mf.MainBoard.DownloadTextFile()
        mf.Slots(0).DownloadTextFile()
        Return mf
    End Function

    <Fact>
    Public Sub SnmpGetsAndSetsTextAndIntegers()
        Dim snmp As Mainframe.Compatibility.SnmpInterface = Unit.Connect(False).Mfr2Compatibility.SNMP
        ' Board 2, variable 10 is slot 0's Label, and variable 11 is its Level. The integer 725 is
        ' stored as "$  7.25&", which is scaled by 100.
        snmp.Set(2, 10, "Line Out")
        Assert.Equal("Line Out", snmp.Get(2, 10).Value)
        snmp.Set(2, 11, 725)
        Assert.Equal(725, snmp.Get(2, 11).Value)
        Assert.Contains("$  7.25&", File.ReadAllText(Unit.MenuFile("slot0.txt")))
    End Sub

    <Fact>
    Public Sub IsAliveFallsBackToSnmpAndSeesTheUnitGo()
        Dim mf As Mainframe = Unit.Connect(False)
        Assert.True(mf.IsAlive(False))
        Using nobody As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            ' A bound UDP socket that never answers stands behind the SNMP port. Once the Using
            ' block ends, that port has no socket at all, and IsAlive must report False.
            mf.Mfr2Compatibility.SNMP.Port = CType(nobody.Client.LocalEndPoint, IPEndPoint).Port
        End Using
        Assert.False(mf.IsAlive(False))
    End Sub

    <Fact>
    Public Sub MenuVariableGetReadsTextAndScaledIntegers()
        Dim mf As Mainframe = Loaded()
        Dim slot0 As String = Unit.MenuFile("slot0.txt")
        ' The file is edited after the download, so the new values only show if Get reads them
        ' from the unit.
        File.WriteAllText(slot0, File.ReadAllText(slot0).Replace("Line In", "Line Out").Replace(" 12.50", "  7.25"))
        Assert.Equal("Line Out", mf.Slots(0).Variables("Label").Get())
        Assert.Equal("7.25", mf.Slots(0).Variables("Output\Level").Get())
    End Sub

    <Fact>
    Public Sub MenuVariableSetBelow199SendsText()
        Dim main As String = Unit.MenuFile("ekmfr.txt")
        ' Lowering Sw Rev to 1.98 before loading makes Set send text instead of integers.
        File.WriteAllText(main, File.ReadAllText(main).Replace("1.150", "1.98"))
        Dim mf As Mainframe = Loaded()
        mf.Slots(0).Variables("Label").Set("Line Out")
        Dim clock As Stopwatch = Stopwatch.StartNew()
        mf.Slots(0).Variables("Output\Level").Set(3.5)
        Assert.True(clock.ElapsedMilliseconds < 5000, "a padded write is verified as soon as the unit holds it")
        mf.Slots(0).DownloadTextFile()
        Assert.Equal("Line Out", mf.Slots(0).Variables("Label").CurrentValue)
        ' The value is padded to six characters, as "  3.50".
        Assert.Equal("  3.50", mf.Slots(0).Variables("Output\Level").CurrentValue)
    End Sub

    <Fact>
    Public Sub MenuVariableSetFrom199SendsIntegers()
        Dim mf As Mainframe = Loaded()
        Dim level As Mainframe.Board.MenuVariable = mf.Slots(0).Variables("Output\Level")
        ' From 1.99 on, 3.5 is sent as the integer 350 and stored as "$  3.50&". The text "1000"
        ' is sent as the integer 1000 and reads back as " 10.00". The text "3.5" is not an integer
        ' and is rejected.
        level.Set(3.5)
        Assert.Contains("$  3.50&", File.ReadAllText(Unit.MenuFile("slot0.txt")))
        level.Set("1000")
        mf.Slots(0).DownloadTextFile()
        Assert.Equal(" 10.00", level.CurrentValue)
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() level.Set("3.5"))
        Assert.Equal("trying to set INTEGER field with an OCTET STRING value.", ex.Message)
    End Sub

    <Fact>
    Public Sub AgentErrorStatusThrows()
        Dim snmp As Mainframe.Compatibility.SnmpInterface = Unit.Connect(False).Mfr2Compatibility.SNMP
        ' Agent error statuses surface by name in the exception message.
        Assert.Contains("noSuchName", Assert.Throws(Of Exception)(Function() snmp.Get(2, 99)).Message)
        Assert.Contains("readOnly", Assert.Throws(Of Exception)(Sub() snmp.Set(1, 3, "9.99", False)).Message)
        ' The refused write leaves Sw Rev unchanged in the file.
        Assert.Contains("Sw Rev=""1.150(R)", File.ReadAllText(Unit.MenuFile("ekmfr.txt")))
    End Sub

    ''' <summary>
    ''' A socket that takes the requests and never answers counts how often each was sent.
    ''' </summary>
    <Fact>
    Public Sub NoAnswerThrowsAfterOneRetryAtMost()
        Dim mf As Mainframe = Unit.Connect(False)
        Using silent As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            mf.Mfr2Compatibility.SNMP.Port = CType(silent.Client.LocalEndPoint, IPEndPoint).Port
            ' A Get with False sends the request once. Because Received empties the socket, the 2
            ' counted after the Get with True mean that call sent its request twice.
            Assert.Throws(Of Exception)(Function() mf.Mfr2Compatibility.SNMP.Get(1, 1, False))
            Assert.Equal(1, Received(silent))
            Assert.Throws(Of Exception)(Function() mf.Mfr2Compatibility.SNMP.Get(1, 1, True))
            Assert.Equal(2, Received(silent))
        End Using
    End Sub

    ''' <summary>
    ''' Reads every datagram already queued, without blocking, and returns how many there were,
    ''' leaving the socket empty for the next count.
    ''' </summary>
    Private Function Received(ByVal socket As UdpClient) As Integer
        Dim remote As IPEndPoint = Nothing
        Dim count As Integer = 0
        Do While socket.Available > 0
            socket.Receive(remote)
            count += 1
        Loop
        Return count
    End Function
End Class
