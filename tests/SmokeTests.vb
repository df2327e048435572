Public Class SmokeTests
    Implements IClassFixture(Of UnitFixture)
    Private ReadOnly Unit As UnitFixture

    Public Sub New(ByVal fixture As UnitFixture)
        Unit = fixture
        Unit.Restore()
    End Sub

    <Fact>
    Public Sub Starts()
        Dim tf As New Mainframe.TextFile(Unit.UnitFile("tmp/user_ram/menu/Current/slot0.txt"))
        Assert.Equal(5, tf.Variables.Count)
        Windows.Forms.Application.DoEvents()
    End Sub
End Class
