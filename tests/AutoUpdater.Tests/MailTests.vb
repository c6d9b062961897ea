Imports System.Net.Mail

''' <summary>
''' Mail and the error mail, against the SMTP server that tests/run starts (SMTP_PORT, SMTP_MAILDIR).
''' Mono's SmtpClient refuses useDefaultCredentials True, so every call here passes False.
''' </summary>
Public Class MailTests

  ''' <summary>
  ''' The port and the delivery folder come from the environment that starts the test SMTP server;
  ''' CInt fails if SMTP_PORT is not set.
  ''' </summary>
  Private ReadOnly Port As Integer = CInt(Environment.GetEnvironmentVariable("SMTP_PORT"))
  Private ReadOnly Maildir As String = Path.Combine(Environment.GetEnvironmentVariable("SMTP_MAILDIR"), "new")
  ''' <summary>
  ''' The token is new for every test instance, so Delivered picks out only this test's messages
  ''' from the shared mail folder.
  ''' </summary>
  Private ReadOnly Token As String = System.Guid.NewGuid.ToString("N")

  ''' <summary>
  ''' Logger settings are shared, so each test points error mail at the local server again; one test
  ''' later changes the port to an unreachable one.
  ''' </summary>
  Public Sub New()
    Logger.LogFilePath = Path.GetTempFileName()
    Logger.LogOutLevel = Logger.LEVEL.DEBUG
    Logger.AllowLogOut = True
    Logger.ErrorMailSend = True
    Logger.ErrorMailsmtpHostName = "127.0.0.1"
    Logger.ErrorMailsmtpPort = Port
    Logger.ErrorMailtoAddressList = New List(Of String) From {"ops@example.test"}
    Logger.ErrorMailfromAddress = "updater@example.test"
  End Sub

  ''' <summary>The delivered messages that hold this test's token, read byte for character.</summary>
  Private Function Delivered() As String()
    ' ISO-8859-1 maps each byte to exactly one character, so encoded headers and bodies reach
    ' Unquote with their bytes unchanged.
    Return Directory.GetFiles(Maildir).Select(Function(f) File.ReadAllText(f, Encoding.GetEncoding("iso-8859-1"))).Where(Function(m) m.Contains(Token)).ToArray()
  End Function

  ''' <summary>Undoes quoted-printable and Q encoding, then reads the bytes as ISO-2022-JP.</summary>
  Private Shared Function Unquote(ByVal text As String) As String
    ' CR is removed first, so a soft line break ("=" at the end of a line) is always "=" followed
    ' by LF, and removing it rejoins the wrapped line.
    text = text.Replace(vbCr, "").Replace("=" & vbLf, "")
    Dim bytes As New List(Of Byte)
    Dim i As Integer = 0
    While i < text.Length
      ' Only "=" followed by two hex digits is decoded; for example, "=3D" becomes the byte 0x3D.
      ' A "=" near the end of the text is kept as a literal character.
      If text(i) = "="c AndAlso i + 2 < text.Length AndAlso Uri.IsHexDigit(text(i + 1)) AndAlso Uri.IsHexDigit(text(i + 2)) Then
        bytes.Add(Convert.ToByte(text.Substring(i + 1, 2), 16))
        i += 3
      Else
        ' Any other character stands for one byte, because the text was read as ISO-8859-1; an
        ' underscore used as a space in Q encoding is kept as it is.
        bytes.Add(CByte(AscW(text(i))))
        i += 1
      End If
    End While
    Return Encoding.GetEncoding("iso-2022-jp").GetString(bytes.ToArray())
  End Function

  Private Shared Function Header(ByVal message As String, ByVal name As String) As String
    ' Multiline makes ^ and $ match at each line, so the first header with this name is returned;
    ' $ stops before LF, so the CR is trimmed. A missing header gives "".
    Return Text.RegularExpressions.Regex.Match(message, "^" & name & ": (.*)$", Text.RegularExpressions.RegexOptions.Multiline).Groups(1).Value.TrimEnd(vbCr)
  End Function

  Private Shared Function Subject(ByVal message As String) As String
    Assert.Matches("^=\?iso-2022-jp\?Q\?", Header(message, "Subject"))
    ' Substring(16) drops the 16-character prefix "=?iso-2022-jp?Q?", and removing "?=" joins the
    ' encoded words back together.
    Return Unquote(Header(message, "Subject").Substring(16).Replace("?=", ""))
  End Function

  <Fact>
  Public Sub SendMailListOverloadDeliversToEveryRecipient()
    ' The token in the file name lets the filename parameter below identify this test's
    ' attachment.
    Dim attachment As String = Path.Combine(Path.GetTempPath(), Token & ".txt")
    File.WriteAllText(attachment, "attached")
    Mail.SendMail("127.0.0.1", New List(Of String) From {"to1@example.test", "to2@example.test"}, "from@example.test",
                  "更新のお知らせ " & Token, "本文 " & Token, False, "user", "secret",
                  priority:=MailPriority.High,
                  ccAddressList:=New List(Of String) From {"cc@example.test"},
                  bccAddressList:=New List(Of String) From {"bcc@example.test"},
                  attachementFileNames:=New List(Of String) From {attachment}, smtpPort:=Port)
    ' Four recipients give a single stored message, whose X-RcptTo header lists every envelope
    ' address.
    Dim msg As String = Assert.Single(Delivered())
    Assert.Equal("to1@example.test, to2@example.test, cc@example.test, bcc@example.test", Header(msg, "X-RcptTo"))
    Assert.Equal("cc@example.test", Header(msg, "Cc"))
    ' The Bcc address appears in the envelope but not in the headers.
    Assert.Equal("", Header(msg, "Bcc"))
    Assert.Equal("1", Header(msg, "X-Priority"))
    Assert.Equal("更新のお知らせ " & Token, Subject(msg))
    Assert.Contains("本文 " & Token, Unquote(msg))
    Assert.Contains("filename=" & Token & ".txt", msg)
    ' Writing to the attachment after each send, including the send that fails, makes the test
    ' fail if the file was left open.
    File.WriteAllText(attachment, "sent")
    ' Nothing listens on port 1, so the send ends in an SmtpException or a type derived from it.
    Assert.ThrowsAny(Of SmtpException)(Sub() Mail.SendMail("127.0.0.1", "one@example.test", "from@example.test", Token, "body", False,
                                                          attachementFileNames:=New List(Of String) From {attachment}, smtpPort:=1))
    File.WriteAllText(attachment, "failed")
  End Sub

  <Fact>
  Public Sub SendMailSingleAddressAndMalformedAddress()
    Mail.SendMail("127.0.0.1", "one@example.test", "from@example.test", Token, "body", False, smtpPort:=Port)
    Assert.Equal("one@example.test", Header(Assert.Single(Delivered()), "X-RcptTo"))
    ' A malformed address throws FormatException, and the single delivered message shows that
    ' nothing else went out, even though Token & "x" also contains the token.
    Assert.Throws(Of FormatException)(Sub() Mail.SendMail("127.0.0.1", "not an address", "from@example.test", Token & "x", "body", False, smtpPort:=Port))
    Assert.Single(Delivered())
  End Sub

  <Fact>
  Public Sub ErrorOutWithExceptionMailsTheExceptionText()
    ' The mail carries the exception text under the fixed subject; the logged message is not
    ' included.
    Logger.ErrorOut("log only " & Token, New InvalidOperationException("failure " & Token))
    Dim msg As String = Assert.Single(Delivered())
    Assert.Equal("障害通知", Subject(msg))
    ' The text is matched with LF only, because Unquote has already removed every CR.
    Assert.Contains("No:1" & vbLf & "InvalidOperationException" & vbLf, Unquote(msg))
    Assert.Contains("(内部メッセージ  )failure " & Token, Unquote(msg))
    Assert.DoesNotContain("log only", msg)
  End Sub

  <Fact>
  Public Sub ErrorMailOnlyForErrorsWithAnExceptionAndNeverThrows()
    ' Neither an error without an exception nor a warning with one sends mail.
    Logger.ErrorOut("no exception " & Token)
    Logger.WarnOut("warning", New InvalidOperationException("warning " & Token))
    Assert.Empty(Delivered())
    ' With the server unreachable, ErrorOut must not throw, and the record must still reach the
    ' log file.
    Logger.ErrorMailsmtpPort = 1
    Logger.ErrorOut("unreachable", New InvalidOperationException("unreachable " & Token))
    Assert.Contains("unreachable " & Token, File.ReadAllText(Logger.LogFilePath, Encoding.Default))
  End Sub

End Class
