''' <summary>
''' Menu text files, the rack and the firmware rules, on boards loaded from files.
''' </summary>
Public Class FrameTests
    Implements IClassFixture(Of UnitFixture)
    Private ReadOnly Unit As UnitFixture

    Public Sub New(ByVal fixture As UnitFixture)
        Unit = fixture
        Unit.Restore()
    End Sub

    ''' <summary>
    ''' Flattens a text file into one comparable string. It starts with the board name, then adds
    ''' each variable's path, type, trimmed value, unit, read-only and hidden flags and OID part,
    ''' for example "Output\Level,Continuous,12.50,dB,False,False,11".
    ''' </summary>
    Private Shared Function Describe(ByVal tf As Mainframe.TextFile) As String
        Dim result As String = tf.BoardName
        For Each v As Mainframe.TextFile.TextFileVariable In tf.Variables
            result &= "|" & String.Join(",", v.CompletePath, v.Type, v.CurrentValue.Trim, v.Unit, v.IsReadOnly, v.IsHidden, v.OIDPart)
        Next
        Return result
    End Function

    <Fact>
    Public Sub TextFileReadsAndWritesMenus()
        Dim fromPath As New Mainframe.TextFile(Unit.MenuFile("slot0.txt"))
        ' Loading from a path, from lines or from bytes must all parse to the same result.
        Assert.Equal(Describe(fromPath), Describe(New Mainframe.TextFile(File.ReadAllLines(Unit.MenuFile("slot0.txt")))))
        Assert.Equal(Describe(fromPath), Describe(New Mainframe.TextFile(File.ReadAllBytes(Unit.MenuFile("slot0.txt")))))
        Assert.Equal("Audio Board AB-1|Label,Text,Line In,,False,False,10|Output\Level,Continuous,12.50,dB,False,False,11|" & _
                     "Output\Mode,Discrete,On,,False,False,12|Output\Network\Gateway,NetAddress,10.0.0.1,,False,False,13|Input\Gain,Continuous,0,dB,False,True,14", _
                     Describe(fromPath))
        ' "Network" is found although it sits under Output, not at the top of the menu.
        Assert.True(fromPath.ContainsSubmenu("Network"))
        Assert.False(fromPath.ContainsSubmenu("Setup"))
        ' Output holds Level and Mode directly and Gateway one level deeper, under Network; the
        ' expected count is 2.
        Assert.Equal(2, fromPath.GetSubMenu("Output").Count)

        Dim saved As String = Path.Combine(Unit.Root, "saved.txt")
        fromPath.Save(saved)
        ' Save writes the variables back as lines, and GetLines ends with the "end" terminator.
        Assert.Equal("end", fromPath.GetLines().Last())
        Dim again As New Mainframe.TextFile(saved)
        Assert.Equal(Describe(fromPath), Describe(again))
        ' LoadFromFile replaces the contents of an existing instance with another board's menu.
        again.LoadFromFile(Unit.MenuFile("ekmfr.txt"))
        Assert.Equal("MFR/2 Main Board", again.BoardName)

        ' Two submenus of one name under different parents, one of them visited again; "(", "[n]",
        ' "#" and "$" in a text value, and "#" as the mark.
        Dim lines() As String = {"B", ">Video", ">>Settings", ">>>Rate=""5(RW)", ">Audio", ">>Settings", ">>>Rate=""6(RW)", _
                                 ">Video", ">>Fps=""25(RW)", ">Label=""Cam (A) [2] #2 $3(RW)", ">Loop=""x(RW)#", "end"}
        Dim paths As New Mainframe.TextFile(lines)
        ' GetLines reproduces the input exactly, including the second ">Video" that reopens an
        ' earlier submenu.
        Assert.Equal(lines, paths.GetLines())
        ' Variables(1) is the second "Rate", so "Settings" resolves under its nearest parent,
        ' Audio, and not under Video.
        Assert.Equal("Audio\Settings\Rate", paths.Variables(1).CompletePath)
        Assert.Equal("Cam (A) [2] #2 $3", paths.Variables("Label").CurrentValue)
        ' Only the "#" after "(RW)" marks the power loop; "#" inside a text value is kept as text.
        Assert.Equal({False, True}, {paths.Variables("Label").IsForPowerLoop, paths.Variables("Loop").IsForPowerLoop})
    End Sub

    <Fact>
    Public Sub AlarmedValues()
        ' With bounds 0:10, the values 11 and -1 lie outside and are alarmed, while 10 on the edge
        ' is not. The non-numeric "n/a" is not alarmed, and the text value "fault!" is.
        Dim tf As New Mainframe.TextFile({"B", ">High=0:10:1$11&C(R)", ">Low=0:10:1$-1&C(R)", ">Bang=""fault!(R)", ">Fine=0:10:1$10&C(R)", ">Odd=0:10:1$n/a&C(R)", "end"})
        Assert.Equal({True, True, True, False, False}, tf.Variables.Cast(Of Mainframe.TextFile.TextFileVariable).Select(Function(v) v.IsAlarmed))
    End Sub

    <Fact>
    Public Sub ParseErrorNamesTheLine()
        ' The middle field "x" is not a number. The message is "Error: " followed by the offending
        ' line exactly as written.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New Mainframe.TextFile({"B", ">Ok=""x(R)", ">Bad=1:x:1$5&V(RW)", "end"}))
        Assert.Equal("Error: >Bad=1:x:1$5&V(RW)", ex.Message)
    End Sub

    <Fact>
    Public Sub BoardLoadsAndSavesLocally()
        ' A Mainframe built from a host alone is filled from local files here, without contacting
        ' any unit.
        Dim mf As New Mainframe("127.0.0.1")
        mf.Slots(0).SetFromFile(Unit.MenuFile("slot0.txt"))
        Assert.Equal("Audio Board AB-1", mf.Slots(0).BoardName)
        Assert.True(mf.Slots(0).ContainsSubmenu("Network"))
        Assert.Equal("Gateway", mf.Slots(0).GetSubMenu("Network")(0).Name)
        Dim saved As String = Path.Combine(Unit.Root, "saved.txt")
        mf.Slots(0).SaveTextFile(saved)
        ' SetFromStream takes the file's text, not a Stream. Loading slot 0's saved text into slot
        ' 1 must reproduce the original description.
        mf.Slots(1).SetFromStream(File.ReadAllText(saved))
        Assert.Equal(Describe(New Mainframe.TextFile(Unit.MenuFile("slot0.txt"))), Describe(mf.Slots(1).GetTextFile()))
    End Sub

    <Fact>
    Public Sub BoardsOfTheRack()
        Dim mf As Mainframe = Unit.Connect(True)
        Assert.Same(mf.MainBoard, mf.GetBoard(Mainframe.Board.BoardLocation.Main))
        ' GetBoard returns the same board objects that the Slots, MainBoard, HpPSU and LpPSU
        ' members expose.
        Assert.Same(mf.Slots(3), mf.GetBoard(Mainframe.Board.BoardLocation.Slot3))
        Assert.Same(mf.HpPSU, mf.GetBoard(Mainframe.Board.BoardLocation.HpPSU))
        Assert.Same(mf.LpPSU, mf.GetBoard(Mainframe.Board.BoardLocation.LpPSU))
        Dim changed As New List(Of Mainframe.Board)
        AddHandler mf.TextfileChanged, Sub(board) changed.Add(board)

        mf.Slots(0).DownloadTextFile()
        mf.HpPSU.DownloadTextFile()
        ' ClearSlots resets the slots and the PSU as well: BoardName becomes Nothing and Variables
        ' becomes empty.
        mf.ClearSlots()
        Assert.Null(mf.Slots(0).BoardName)
        Assert.Equal(0, mf.HpPSU.Variables.Count)
        mf.Slots(0).DownloadTextFile()
        mf.HpPSU.DownloadTextFile()
        mf.ClearSlot(Mainframe.Board.BoardLocation.Slot0)
        Assert.Equal(0, mf.Slots(0).Variables.Count)
        mf.Slots(0).DownloadTextFile()
        ' The 5 events are: slot 0 and the PSU (2), both again after ClearSlots (4), and slot 0
        ' after ClearSlot (5). Neither clear raises an event, but each download that follows one
        ' counts as a change.
        Assert.Equal(5, changed.Count)
        Assert.Same(mf.Slots(0), changed.Last())
    End Sub

    <Theory>
    <InlineData("MFR/1 Main", "1.150", True, "", False)>
    <InlineData("MFR/2 Main", "V1.149b", False, "1.149", False)>
    <InlineData("MFR/2 Main", "V2.03b", False, "2.03", True)>
    <InlineData("MFR/2 Main", "1.150", False, "1.150", True)>
    <InlineData("MFR/2 CTR", "1.2", False, "1.2", True)>
    Public Sub FirmwareOfTheMainBoard(ByVal name As String, ByVal swRev As String, ByVal mfr1 As Boolean, ByVal revision As String, ByVal alarmList As Boolean)
        Dim mf As New Mainframe("127.0.0.1")
        ' Builds a one-variable main board from text. In the rows, "V2.03b" yields revision 2.03
        ' and an MFR/1 name yields an empty revision. On "MFR/2 Main", 1.149 lacks the alarm list
        ' while 1.150 and 2.03 have it; the "MFR/2 CTR" row has it at 1.2.
        mf.MainBoard.SetFromStream(name & vbLf & ">Sw Rev=""" & swRev & "(R)" & vbLf & "end")
        Assert.Equal(mfr1, mf.IsMfr1)
        Assert.Equal(revision, mf.SwRev.ToString())
        Assert.Equal(alarmList, mf.IsAlarmListFeaturePresent)
    End Sub

    <Fact>
    Public Sub RevisionsCompareByIntegerParts()
        ' Revisions compare part by part as integers, so 150 beats 99 and 1.150 is at least 1.99.
        ' An extra ".0" still counts as equal, and Empty is below "0.1" but not at least "0".
        Dim rev As New Mainframe.FirmwareRevision("1.150")
        Assert.True(rev.IsGreaterOrEqualsTo("1.99"))
        Assert.False(rev.IsLowerThen("1.99"))
        Assert.True(rev.IsGreaterOrEqualsTo("1.150.0"))
        Assert.True(rev.IsLowerThen("2"))
        Assert.True(Mainframe.FirmwareRevision.Empty.IsLowerThen("0.1"))
        Assert.False(Mainframe.FirmwareRevision.Empty.IsGreaterOrEqualsTo("0"))
    End Sub

    <Fact>
    Public Sub VariablesByOidBeforeAndFrom199()
        Dim mf As New Mainframe("127.0.0.1")
        mf.MainBoard.SetFromFile(Unit.MenuFile("ekmfr.txt"))
        mf.Slots(0).SetFromFile(Unit.MenuFile("slot0.txt"))
        mf.HpPSU.SetFromFile(Unit.MenuFile("hp_psu.txt"))
        Dim level As Mainframe.Board.MenuVariable = mf.Slots(0).Variables("Output\Level")
        Dim swRev As Mainframe.Board.MenuVariable = mf.MainBoard.Variables("Sw Rev")
        ' At Sw Rev 1.150, the OID of slot 0's Level ends in its OIDPart, 11. Setting Sw Rev to
        ' 1.98 changes the ending to 4 with no reload, so OID follows the main board's current
        ' revision, and GetVarByOid resolves both forms.
        Assert.Equal("1.3.6.1.4.1.19222.1.2.11", level.OID)
        Assert.Same(level, mf.GetVarByOid(level.OID))
        Assert.Same(swRev, mf.GetVarByOid(swRev.OID))
        Assert.Same(mf.HpPSU.Variables("Voltage"), mf.GetVarByOid(mf.HpPSU.Variables("Voltage").OID))

        swRev.CurrentValue = "1.98"
        Assert.Equal("1.3.6.1.4.1.19222.1.2.4", level.OID)
        Assert.Same(level, mf.GetVarByOid(level.OID))
        Assert.Same(mf.HpPSU.Variables("Output"), mf.GetVarByOid("1.3.6.1.4.1.19222.1.13.4"))
    End Sub
End Class
