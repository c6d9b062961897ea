Imports System.Threading

''' <summary>
''' The start: Program.Main run in this process on a thread of its own, against a lock file.
''' </summary>
Public Class ProgramTests

  ''' <summary>
  ''' Polls every 100 ms and fails the test after 20 seconds.
  ''' </summary>
  Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
    Dim until As Date = Date.Now.AddSeconds(20)
    While Not condition()
      Assert.True(Date.Now < until, "timed out")
      Thread.Sleep(100)
    End While
  End Sub

  <Fact>
  Public Sub WithoutLockFileItSaysHowToCallIt()
    ' With no arguments, Main prints the usage and returns 1 before it touches the lock file or
    ' the log.
    Assert.Equal(1, Program.Main({}))
  End Sub

  <Fact>
  Public Sub WaitsForAnotherHolderThenTakesTheLockUntilCancel()
    My.User.InitializeWithWindowsUser()
    Dim lock As String = Path.GetTempFileName()
    ' The other holder has the same computer and user but a different Guid and a fresh timestamp,
    ' so Main must treat it as another process; the file uses CRLF and Shift_JIS, like the lock
    ' files written by LockController.
    Dim other As String = String.Join(vbCrLf, {Date.Now.ToString, My.Computer.Name, My.User.Name, System.Guid.NewGuid.ToString, "他の更新中"}) & vbCrLf
    File.WriteAllText(lock, other, Encoding.GetEncoding("shift_jis"))
    Dim result As Integer = -1
    Dim runner As New Thread(Sub() result = Program.Main({lock, "自分の更新"}))
    ' The form needs an STA thread; making it a background thread keeps a hung Main from holding
    ' the test host open.
    runner.SetApartmentState(ApartmentState.STA)
    runner.IsBackground = True
    runner.Start()
    WaitFor(Function() Application.OpenForms.Count = 1 AndAlso Application.OpenForms(0).Controls("MessageLabel").Text = "他の更新中")
    ' During this half-second Main loops several times, and the unchanged file shows it does not
    ' overwrite a fresh lock held by another process.
    Thread.Sleep(500)
    Assert.Equal(other, File.ReadAllText(lock, Encoding.GetEncoding("shift_jis")))

    ' With the file gone, Check fails and buf stays Nothing, so the next loop writes this
    ' process's own lock and shows its notice.
    File.Delete(lock)
    WaitFor(Function() File.Exists(lock) AndAlso Application.OpenForms(0).Controls("MessageLabel").Text = "自分の更新")
    Dim buf As String() = LockController.Read()
    Assert.Equal(lock, LockController.FileName)
    Assert.Equal({My.Computer.Name, My.User.Name}, buf.Skip(1).Take(2))
    Assert.True(LockController.Reserved(buf))
    Assert.Equal("自分の更新", LockController.Notify(buf))

    Dim form As Form = Application.OpenForms(0)
    ' Invoke runs the click on the form's own thread.
    form.Invoke(Sub() CType(form.Controls("CanceledButton"), Button).PerformClick())
    Assert.True(runner.Join(20000))
    Assert.Equal(0, result)
    ' Cancel ends the loop while this process holds the lock, so Main releases it and the file is
    ' deleted.
    Assert.False(File.Exists(lock))
    Assert.Contains("""INFO"",""[Program.Main] end""", File.ReadAllText(Logger.LogFilePath, Encoding.Default))
  End Sub

End Class
