''' <summary>
''' Lock file: write, read, freshness, holder and notice. Inherits LockController only to see this
''' process's Guid.
''' </summary>
Public Class LockControllerTests
  Inherits LockController

  ''' <summary>
  ''' Each test gets its own temporary log, so the warning that an unparseable timestamp produces
  ''' can be looked up on its own.
  ''' </summary>
  Private ReadOnly Log As String = Path.GetTempFileName()

  ''' <summary>
  ''' The lock file name and freshness span are set through the base class and shared with every
  ''' other user of it, so each test resets them before it runs.
  ''' </summary>
  Public Sub New()
    ' Without this call My.User.Name may be empty, and the user-name comparisons below would not
    ' be checked against a real value.
    My.User.InitializeWithWindowsUser()
    FileName = Path.GetTempFileName()
    Logger.LogFilePath = Log
    Logger.LogOutLevel = Logger.LEVEL.DEBUG
    Logger.AllowLogOut = True
    ArraivalTimeSpan = 60
  End Sub

  <Fact>
  Public Sub WriteReadCheckRelease()
    Assert.True(Write("更新のお知らせ"))
    Dim expected As String() = File.ReadAllLines(FileName, Encoding.GetEncoding("shift_jis"))
    Dim buf As String() = Read()
    Assert.Equal(expected, buf)
    ' The five lines are the timestamp, computer name, user name, this process's Guid and the
    ' notice, in that order.
    Assert.Equal(5, buf.Length)
    ' The timestamp is written as text, so reading it back may land slightly ahead of or behind
    ' Date.Now; the range allows for that.
    Assert.InRange((Date.Now - CDate(buf(0))).TotalSeconds, -1, 5)
    Assert.Equal({My.Computer.Name, My.User.Name, Guid.ToString, "更新のお知らせ"}, buf.Skip(1))
    Assert.NotEqual("", buf(2))
    Assert.Equal("更新のお知らせ", Notify())
    Assert.True(Check())
    Release()
    Assert.False(Check())
  End Sub

  <Fact>
  Public Sub NotifyNeedsExactlyFiveLines()
    ' A write without a notice gives four lines, and a two-line notice gives six, so Notify
    ' returns a notice only when there are exactly five lines.
    Write()
    Assert.Equal(4, Read().Length)
    Assert.Equal("", Notify())
    Write("一行目" & vbCrLf & "二行目")
    Assert.Equal(6, Read().Length)
    Assert.Equal("", Notify())
    File.WriteAllText(FileName, "")
    ' An empty lock file reads as Nothing, and Arraival, Reserved and Notify then return False,
    ' False and "" instead of throwing.
    Assert.Null(Read())
    Assert.False(Arraival())
    Assert.False(Reserved())
    Assert.Equal("", Notify())
  End Sub

  <Fact>
  Public Sub ArraivalCountsArraivalTimeSpanSeconds()
    ' With a span of 60 seconds, a lock 50 s old is fresh and one 120 s old is stale; a timestamp
    ' in the future also counts as fresh.
    Assert.True(Arraival({Date.Now.AddSeconds(-50).ToString}))
    Assert.False(Arraival({Date.Now.AddSeconds(-120).ToString}))
    ArraivalTimeSpan = 600
    Assert.True(Arraival({Date.Now.AddSeconds(-540).ToString}))
    Assert.False(Arraival({Date.Now.AddSeconds(-700).ToString}))
    Assert.True(Arraival({Date.Now.AddSeconds(300).ToString}))
    Assert.False(Arraival({"not a date"}))
    Assert.Matches("^""[0-9/: ]+"",""WARN"",""\[LockController.Arraival -> Exception\]", File.ReadAllText(Log, Encoding.Default))
  End Sub

  <Fact>
  Public Sub ReservedComparesComputerUserAndGuid()
    Write()
    Assert.True(Reserved())
    Dim buf As String() = Read()
    ' Index 3 is the Guid, so the default check fails; passing False skips the Guid but still
    ' compares the computer name (index 1) and the user name (index 2).
    buf(3) = System.Guid.NewGuid.ToString
    Assert.False(Reserved(buf))
    Assert.True(Reserved(buf, False))
    Assert.False(Reserved({buf(0), "other-computer", buf(2), buf(3)}, False))
    Assert.False(Reserved({buf(0), buf(1), "other-user", buf(3)}, False))
  End Sub

End Class
