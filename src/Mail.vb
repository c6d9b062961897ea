' Builds and sends one e-mail over SMTP from plain strings and lists. The list-based SendMail
' fills a MailMessage through setAddressCollection and setAttachmentCollection, sets encodings,
' priority and notification options, and then sends it synchronously with an SmtpClient set up
' with host, port and credentials. The single-address overload wraps its recipient in a one-item
' list and delegates to it. No exception is caught in this class, so address parsing, file and
' SMTP failures all reach the caller.
Imports System.Text
Imports System.Net.Mail

Public Class Mail

  ' -------------------------------------------------------------------------------
  ' メール送信メソッド
  ' -------------------------------------------------------------------------------
  Public Shared Sub SendMail(ByVal smtpHostName As String,
                             ByVal toAddressList As IList(Of String),
                             ByVal fromAddress As String,
                             ByVal subject As String,
                             ByVal body As String,
                             Optional ByVal useDefaultCredentials As Boolean = True,
                             Optional ByVal smtpUserName As String = "",
                             Optional ByVal smtpPassword As String = "",
                             Optional ByVal isBodyHtml As Boolean = False,
                             Optional ByVal bodyEncoding As String = "ISO-2022-JP",
                             Optional ByVal subjectEncoding As String = "ISO-2022-JP",
                             Optional ByVal deliveryNotificationOptions As DeliveryNotificationOptions = DeliveryNotificationOptions.None,
                             Optional ByVal priority As MailPriority = MailPriority.Normal,
                             Optional ByVal ccAddressList As IList(Of String) = Nothing,
                             Optional ByVal bccAddressList As IList(Of String) = Nothing,
                             Optional ByVal attachementFileNames As IList(Of String) = Nothing,
                             Optional ByVal smtpPort As Integer = 25)

    ' Disposing closes the attachment files whether sending succeeds or throws. Mono's message
    ' leaves its attachments open when disposed, so their collection is disposed as well.
    Using msg As New MailMessage, attachments As AttachmentCollection = msg.Attachments

      ' Recipients and attachments are added first, so a bad address or a missing file throws
      ' before any SMTP work begins.
      With msg
        setAddressCollection(.To, toAddressList)
        ' MailAddress parses the sender here and throws FormatException on a malformed value.
        .From = New MailAddress(fromAddress)
        setAddressCollection(.CC, ccAddressList)
        setAddressCollection(.Bcc, bccAddressList)
        setAttachmentCollection(.Attachments, attachementFileNames)
        ' Encoding.GetEncoding throws ArgumentException for a name it does not know, which stops
        ' the send before connecting.
        .SubjectEncoding = Encoding.GetEncoding(subjectEncoding)
        .BodyEncoding = Encoding.GetEncoding(bodyEncoding)
        .IsBodyHtml = isBodyHtml
        .DeliveryNotificationOptions = deliveryNotificationOptions
        .Priority = priority
        .Subject = subject
        .Body = body
      End With

      Using smtp As New SmtpClient
        With smtp
          .Host = smtpHostName
          .Port = smtpPort
          ' With default credentials the process's Windows identity is offered to the server;
          ' otherwise the given user name and password are set even when they are empty.
          .UseDefaultCredentials = useDefaultCredentials
          If useDefaultCredentials = False Then
            .Credentials = New System.Net.NetworkCredential(smtpUserName, smtpPassword)
          End If
          ' Blocks until the server accepts or rejects the message, throwing SmtpException on
          ' failure.
          .Send(msg)
        End With
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' One-recipient form: the address becomes a one-item list and every other argument passes
  ''' through, so its defaults match the list form.
  ''' </summary>
  Public Shared Sub SendMail(ByVal smtpHostName As String,
                             ByVal toAddress As String,
                             ByVal fromAddress As String,
                             ByVal subject As String,
                             ByVal body As String,
                             Optional ByVal useDefaultCredentials As Boolean = True,
                             Optional ByVal smtpUserName As String = "",
                             Optional ByVal smtpPassword As String = "",
                             Optional ByVal isBodyHtml As Boolean = False,
                             Optional ByVal bodyEncoding As String = "ISO-2022-JP",
                             Optional ByVal subjectEncoding As String = "ISO-2022-JP",
                             Optional ByVal deliveryNotificationOptions As DeliveryNotificationOptions = DeliveryNotificationOptions.None,
                             Optional ByVal priority As MailPriority = MailPriority.Normal,
                             Optional ByVal ccAddressList As IList(Of String) = Nothing,
                             Optional ByVal bccAddressList As IList(Of String) = Nothing,
                             Optional ByVal attachementFileNames As IList(Of String) = Nothing,
                             Optional ByVal smtpPort As Integer = 25)
    Dim vals As New List(Of String)
    vals.Add(toAddress)
    SendMail(smtpHostName,
             vals,
             fromAddress,
             subject,
             body,
             useDefaultCredentials,
             smtpUserName,
             smtpPassword,
             isBodyHtml,
             bodyEncoding,
             subjectEncoding,
             deliveryNotificationOptions,
             priority,
             ccAddressList,
             bccAddressList,
             attachementFileNames,
             smtpPort)
  End Sub

  Private Shared Sub setAddressCollection(ByVal addressCollection As MailAddressCollection,
                                          ByVal addressList As IList(Of String))
    ' These guards let callers pass Nothing or an empty list for any recipient kind.
    If addressCollection Is Nothing Then
      Return
    End If
    If addressList Is Nothing Then
      Return
    End If
    If addressList.Count < 1 Then
      Return
    End If
    ' Each entry is parsed by MailAddress; one malformed entry throws and aborts the whole send.
    For i As Integer = 0 To addressList.Count - 1
      addressCollection.Add(New MailAddress(addressList(i)))
    Next
  End Sub

  Private Shared Sub setAttachmentCollection(ByVal attachementCollection As AttachmentCollection,
                                             ByVal attachementFileNames As IList(Of String))
    If attachementCollection Is Nothing Then
      Return
    End If
    If attachementFileNames Is Nothing Then
      Return
    End If
    If attachementFileNames.Count < 1 Then
      Return
    End If
    For i As Integer = 0 To attachementFileNames.Count - 1
      ' Attachment opens the named file at once, so a missing or unreadable file throws here,
      ' before any connection.
      attachementCollection.Add(New Attachment(attachementFileNames(i)))
    Next
  End Sub

End Class
