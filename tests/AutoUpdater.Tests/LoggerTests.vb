''' <summary>
''' Logger: records in the resource templates, level filters, exception and object text.
''' </summary>
Public Class LoggerTests

  ''' <summary>
  ''' Each test reads only its own temporary file, so the line counts below see no records from
  ''' other tests.
  ''' </summary>
  Private ReadOnly Log As String = Path.GetTempFileName()

  ''' <summary>
  ''' Logger settings are shared, and one test lowers the level and turns output off, so every test
  ''' restores them; ErrorMailSend False keeps ErrorOut from trying to send mail.
  ''' </summary>
  Public Sub New()
    Logger.LogFilePath = Log
    Logger.LogOutLevel = Logger.LEVEL.DEBUG
    Logger.AllowLogOut = True
    Logger.ErrorMailSend = False
  End Sub

  Private Function Records() As String
    Return File.ReadAllText(Log, Encoding.Default)
  End Function

  <Fact>
  Public Sub LevelsAppendRecordsInTheirTemplates()
    Logger.InfoOut("info message")
    Logger.WarnOut("warn message")
    Logger.ErrorOut("error message")
    ' The split takes both CRLF and LF, so the count does not depend on the newline the logger
    ' writes.
    Dim lines As String() = Records().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    Assert.Equal(3, lines.Length)
    ' Each record is a comma-separated set of quoted fields: the yyyy/MM/dd HH:mm:ss timestamp,
    ' the level name and the message.
    Assert.Matches("^""\d{4}/\d\d/\d\d \d\d:\d\d:\d\d"",""INFO"",""info message""$", lines(0))
    Assert.Matches("^""[0-9/: ]+"",""WARN"",""warn message""$", lines(1))
    Assert.Matches("^""[0-9/: ]+"",""ERROR"",""error message""$", lines(2))
  End Sub

  <Fact>
  Public Sub ThreadsLoggingAtOnceLoseNoRecord()
    ' Two hundred concurrent appends must give exactly 200 non-empty lines; a lost or merged
    ' record would change the count.
    Threading.Tasks.Parallel.For(0, 200, Sub(i) Logger.InfoOut("parallel " & i))
    Assert.Equal(200, Records().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
  End Sub

  <Fact>
  Public Sub FiltersDropRecords()
    ' At this point the level is still DEBUG, yet the debug record is expected to be missing from
    ' the file.
    Logger.DebugOut("debug message")
    Logger.LogOutLevel = Logger.LEVEL.WARN
    Logger.InfoOut("info message")
    Logger.WarnOut("warn message")
    Assert.DoesNotContain("debug message", Records())
    Assert.DoesNotContain("info message", Records())
    Assert.Contains("""WARN"",""warn message""", Records())
    ' With AllowLogOut False, even an error record is dropped.
    Logger.AllowLogOut = False
    Logger.ErrorOut("error message")
    Assert.DoesNotContain("error message", Records())
  End Sub

  <Fact>
  Public Sub RecordHoldsExceptionChainAndObjectDump()
    Dim ex As New InvalidOperationException("outer", New ArgumentException("inner"))
    ex.Data("key") = "value"
    ' In the expected dump, items appears as property [1] and its members as [0]; a Nothing
    ' element prints as Nothing, and the indexed Item property is reported as unreadable.
    Logger.ErrorOut("failed", ex, New List(Of String) From {"a", Nothing, "b"}, "items", 1)
    Dim text As String = Records()
    Dim expected As String() = {
      """ERROR"",""failed", "No:1", "InvalidOperationException", "(内部メッセージ  )outer",
      "(追加情報　　　　)　 Key：key Value：value", StrDup(50, "="), "No:2", "ArgumentException",
      "(内部メッセージ  )inner", "(プロパティ[1])items As List`1 = ", "(プロパティ[0])Count As Int32 = 3",
      "Item はインデックス付きプロパティなので取得できません", "(プロパティ[0])items[0] As String = a",
      "(プロパティ[1])items[1] = Nothing", "(プロパティ[0])items[2] As String = b"}
    ' Each part is searched for from where the previous one was found, so the parts must appear in
    ' this order.
    Dim at As Integer = 0
    For Each part As String In expected
      at = text.IndexOf(part, at)
      Assert.True(at >= 0, part)
    Next
    ' The closing quote comes after the last dump line, so the whole multi-line dump sits inside
    ' the record's final field.
    Assert.EndsWith("b" & Environment.NewLine & """", text.TrimEnd(vbCr, vbLf))
  End Sub

End Class
