' Writes formatted log records to a text file and, for errors that carry an exception, e-mails the
' exception report through Mail.SendMail. Every public entry point funnels into Out. Out filters
' on AllowLogOut and LogOutLevel and drops DEBUG records outright. It fills the per-level template
' with a timestamp and the message, then appends the exception chain from GetErrorInformation and
' a reflective dump from GetObjectDump. Out reads all settings from shared properties on each
' call, so a change applies to the next record. Writes to the file take turns on a shared lock
' object, and the mail is sent after that lock is released.
Imports System.IO
Imports System.Net.Mail
Imports System.Reflection

Public Class Logger

  ' -------------------------------------------------------------------------------
  ' クラス定数の定義
  ' -------------------------------------------------------------------------------
  Public Enum LEVEL As Integer
    'Integer型の値で出力レベルを定義します。
    'レベルが上位であれば下位のレベルの内容は出力されません。
    'したがって、DEBUGが最下位であり、最上位はエラーを意味する"ERROR"です。
    DEBUG = 0   'デバッグモード時のみ出力されるべきログレベルです。
    INFO = 1    '一般的なログメッセージを出力します。開発時には仕様確認にも役立ちます。
    WARN = 2    'WARN:注意すべきイベント。エラーだけれど、予期されている例外だとか、リカバリされたエラーなどを表す。
    ''' <summary>
    ''' Brackets are needed because Error is a Visual Basic keyword.
    ''' </summary>
    [ERROR] = 3   'エラーイベント。アプリケーションは停止されませんが、エラーとして処理されるべきです。
  End Enum

  ' -------------------------------------------------------------------------------
  ' クラス変数の定義
  ' -------------------------------------------------------------------------------
  'ログの出力レベル
  Private Shared m_logOutLevel As LEVEL = LEVEL.DEBUG
  ''' <summary>
  ''' Out drops a record whose level is below this value: with WARN, INFO records are skipped while
  ''' WARN and ERROR are written. DEBUG, the default, lets INFO and above through, as Out never
  ''' writes DEBUG.
  ''' </summary>
  Public Shared Property LogOutLevel() As LEVEL
    Get
      Return m_logOutLevel
    End Get
    Set(ByVal value As LEVEL)
      m_logOutLevel = value
    End Set
  End Property

  'ログの出力可否
  Private Shared m_allowLogOut As Boolean = True
  Public Shared Property AllowLogOut() As Boolean
    Get
      Return m_allowLogOut
    End Get
    Set(ByVal value As Boolean)
      m_allowLogOut = value
    End Set
  End Property

  'コンソール出力可否
  Private Shared m_allowLogConsoleOut As Boolean = True
  Public Shared Property AllowLogConsoleOut() As Boolean
    Get
      Return m_allowLogConsoleOut
    End Get
    Set(ByVal value As Boolean)
      m_allowLogConsoleOut = value
    End Set
  End Property

  ''' <summary>
  ''' Opened in append mode on every record, so the file is created if absent; if the open fails,
  ''' Out swallows the exception and the record is not written.
  ''' </summary>
  Private Shared m_logFilePath As String = "C:\Logger.log"
  Public Shared Property LogFilePath() As String
    Get
      Return m_logFilePath
    End Get
    Set(ByVal value As String)
      m_logFilePath = value
    End Set
  End Property

  ''' <summary>
  ''' Loaded from the project resources when the class is first used; Out passes each template to
  ''' String.Format with {0} as the quoted timestamp and {1} as the message with its opening quote.
  ''' </summary>
  Private Shared m_Log_DEBUG_Template As String = My.Resources.Log_DEBUG_Template
  Public Shared Property Log_DEBUG_Template() As String
    Get
      Return m_Log_DEBUG_Template
    End Get
    Set(ByVal value As String)
      m_Log_DEBUG_Template = value
    End Set
  End Property

  Private Shared m_Log_INFO_Template As String = My.Resources.Log_INFO_Template
  Public Shared Property Log_INFO_Template() As String
    Get
      Return m_Log_INFO_Template
    End Get
    Set(ByVal value As String)
      m_Log_INFO_Template = value
    End Set
  End Property

  Private Shared m_Log_WARN_Template As String = My.Resources.Log_WARN_Template
  Public Shared Property Log_WARN_Template() As String
    Get
      Return m_Log_WARN_Template
    End Get
    Set(ByVal value As String)
      m_Log_WARN_Template = value
    End Set
  End Property

  Private Shared m_Log_ERROR_Template As String = My.Resources.Log_ERROR_Template
  Public Shared Property Log_ERROR_Template() As String
    Get
      Return m_Log_ERROR_Template
    End Get
    Set(ByVal value As String)
      m_Log_ERROR_Template = value
    End Set
  End Property

  ''' <summary>
  ''' Mail is sent only when this is True, the level is ERROR and an exception was passed.
  ''' </summary>
  Private Shared m_errorMailSend As Boolean = False
  Public Shared Property ErrorMailSend() As Boolean
    Get
      Return m_errorMailSend
    End Get
    Set(ByVal value As Boolean)
      m_errorMailSend = value
    End Set
  End Property

  Private Shared m_errorMailsmtpHostName As String = String.Empty
  Public Shared Property ErrorMailsmtpHostName() As String
    Get
      Return m_errorMailsmtpHostName
    End Get
    Set(ByVal value As String)
      m_errorMailsmtpHostName = value
    End Set
  End Property

  ''' <summary>
  ''' Passed to Mail.SendMail unchanged; Nothing, like the CC, BCC and attachment lists, means none
  ''' of that kind.
  ''' </summary>
  Private Shared m_errorMailtoAddressList As IList(Of String) = Nothing
  Public Shared Property ErrorMailtoAddressList() As IList(Of String)
    Get
      Return m_errorMailtoAddressList
    End Get
    Set(ByVal value As IList(Of String))
      m_errorMailtoAddressList = value
    End Set
  End Property

  ''' <summary>
  ''' Parsed by MailAddress only at send time; a malformed value throws inside Out, where it is
  ''' swallowed and no mail goes out.
  ''' </summary>
  Private Shared m_errorMailfromAddress As String = String.Empty
  Public Shared Property ErrorMailfromAddress() As String
    Get
      Return m_errorMailfromAddress
    End Get
    Set(ByVal value As String)
      m_errorMailfromAddress = value
    End Set
  End Property

  Private Shared m_errorMailsubject As String = "障害通知"
  Public Shared Property ErrorMailsubject() As String
    Get
      Return m_errorMailsubject
    End Get
    Set(ByVal value As String)
      m_errorMailsubject = value
    End Set
  End Property

  ''' <summary>
  ''' False here while SendMail's own default is True, so the user name and password below are sent
  ''' unless this is changed.
  ''' </summary>
  Private Shared m_errorMailuseDefaultCredentials As Boolean = False
  Public Shared Property ErrorMailuseDefaultCredentials() As Boolean
    Get
      Return m_errorMailuseDefaultCredentials
    End Get
    Set(ByVal value As Boolean)
      m_errorMailuseDefaultCredentials = value
    End Set
  End Property

  Private Shared m_errorMailsmtpUserName As String = String.Empty
  Public Shared Property ErrorMailsmtpUserName() As String
    Get
      Return m_errorMailsmtpUserName
    End Get
    Set(ByVal value As String)
      m_errorMailsmtpUserName = value
    End Set
  End Property

  Private Shared m_errorMailsmtpPassword As String = String.Empty
  Public Shared Property ErrorMailsmtpPassword() As String
    Get
      Return m_errorMailsmtpPassword
    End Get
    Set(ByVal value As String)
      m_errorMailsmtpPassword = value
    End Set
  End Property

  Private Shared m_errorMailisBodyHtml As Boolean = False
  Public Shared Property ErrorMailisBodyHtml() As Boolean
    Get
      Return m_errorMailisBodyHtml
    End Get
    Set(ByVal value As Boolean)
      m_errorMailisBodyHtml = value
    End Set
  End Property

  ''' <summary>
  ''' Both encoding names are resolved by Encoding.GetEncoding at send time; an unknown name makes
  ''' the send fail silently inside Out.
  ''' </summary>
  Private Shared m_errorMailsubjectEncoding As String = "ISO-2022-JP"
  Public Shared Property ErrorMailsubjectEncoding() As String
    Get
      Return m_errorMailsubjectEncoding
    End Get
    Set(ByVal value As String)
      m_errorMailsubjectEncoding = value
    End Set
  End Property

  Private Shared m_errorMailbodyEncoding As String = "ISO-2022-JP"
  Public Shared Property ErrorMailbodyEncoding() As String
    Get
      Return m_errorMailbodyEncoding
    End Get
    Set(ByVal value As String)
      m_errorMailbodyEncoding = value
    End Set
  End Property

  Private Shared m_errorMaildeliveryNotificationOptions As DeliveryNotificationOptions = DeliveryNotificationOptions.None
  Public Shared Property ErrorMaildeliveryNotificationOptions() As DeliveryNotificationOptions
    Get
      Return m_errorMaildeliveryNotificationOptions
    End Get
    Set(ByVal value As DeliveryNotificationOptions)
      m_errorMaildeliveryNotificationOptions = value
    End Set
  End Property

  ''' <summary>
  ''' High here, whereas SendMail itself defaults to Normal.
  ''' </summary>
  Private Shared m_errorMailpriority As MailPriority = MailPriority.High
  Public Shared Property ErrorMailpriority() As MailPriority
    Get
      Return m_errorMailpriority
    End Get
    Set(ByVal value As MailPriority)
      m_errorMailpriority = value
    End Set
  End Property

  Private Shared m_errorMailccAddressList As IList(Of String) = Nothing
  Public Shared Property ErrorMailccAddressList() As IList(Of String)
    Get
      Return m_errorMailccAddressList
    End Get
    Set(ByVal value As IList(Of String))
      m_errorMailccAddressList = value
    End Set
  End Property

  Private Shared m_errorMailbccAddressList As IList(Of String) = Nothing
  Public Shared Property ErrorMailbccAddressList() As IList(Of String)
    Get
      Return m_errorMailbccAddressList
    End Get
    Set(ByVal value As IList(Of String))
      m_errorMailbccAddressList = value
    End Set
  End Property

  Private Shared m_errorMailattachementFileNames As IList(Of String) = Nothing
  Public Shared Property ErrorMailattachementFileNames() As IList(Of String)
    Get
      Return m_errorMailattachementFileNames
    End Get
    Set(ByVal value As IList(Of String))
      m_errorMailattachementFileNames = value
    End Set
  End Property

  Private Shared m_errorMailsmtpPort As Integer = 25
  Public Shared Property ErrorMailsmtpPort() As Integer
    Get
      Return m_errorMailsmtpPort
    End Get
    Set(ByVal value As Integer)
      m_errorMailsmtpPort = value
    End Set
  End Property

  '同時に書き込むスレッドを一つずつ通すためのロック
  Private Shared ReadOnly m_logLock As New Object

  ' -------------------------------------------------------------------------------
  ' デバッグログを出力(パラメータ有り)
  ' -------------------------------------------------------------------------------
  Public Shared Sub DebugOut(ByVal message As String,
                             Optional ByVal ex As Exception = Nothing,
                             Optional ByVal obj As Object = Nothing,
                             Optional ByVal name As String = "",
                             Optional ByVal nest As Integer = 0)
    ' Fixes the level and forwards every argument, as the other three wrappers do; since Out drops
    ' DEBUG, this call never writes anything.
    Out(LEVEL.DEBUG, message, ex, obj, name, nest)
  End Sub

  ' -------------------------------------------------------------------------------
  ' インフォログを出力(パラメータ有り)
  ' -------------------------------------------------------------------------------
  Public Shared Sub InfoOut(ByVal message As String,
                            Optional ByVal ex As Exception = Nothing,
                            Optional ByVal obj As Object = Nothing,
                            Optional ByVal name As String = "",
                            Optional ByVal nest As Integer = 0)
    Out(LEVEL.INFO, message, ex, obj, name, nest)
  End Sub

  ' -------------------------------------------------------------------------------
  ' ワーニングログを出力(パラメータ有り)
  ' -------------------------------------------------------------------------------
  Public Shared Sub WarnOut(ByVal message As String,
                            Optional ByVal ex As Exception = Nothing,
                            Optional ByVal obj As Object = Nothing,
                            Optional ByVal name As String = "",
                            Optional ByVal nest As Integer = 0)
    Out(LEVEL.WARN, message, ex, obj, name, nest)
  End Sub

  ' -------------------------------------------------------------------------------
  ' エラーログを出力(パラメータ有り)
  ' -------------------------------------------------------------------------------
  Public Shared Sub ErrorOut(ByVal message As String,
                             Optional ByVal ex As Exception = Nothing,
                             Optional ByVal obj As Object = Nothing,
                             Optional ByVal name As String = "",
                             Optional ByVal nest As Integer = 0)
    Out(LEVEL.ERROR, message, ex, obj, name, nest)
  End Sub

  ' -------------------------------------------------------------------------------
  ' ログを出力するスタティックなメソッドの定義（すべてのログはここへ流れ込む）
  ' -------------------------------------------------------------------------------
  Public Shared Sub Out(ByVal lv As Logger.LEVEL,
                       ByVal message As String,
                       Optional ByVal ex As Exception = Nothing,
                       Optional ByVal obj As Object = Nothing,
                       Optional ByVal name As String = "",
                       Optional ByVal nest As Integer = 0)

    'ログの出力可否
    If AllowLogOut = False Then
      '可否が無効にされている場合、ログは出力しない
      Return
    End If

    'ログレベルのチェック
    If LogOutLevel > lv Then
      'ログの出力レベルが所望のレベルより高い場合、ログは出力しない
      Return
    End If

    'DEBUGログは出力しない。
    If lv = LEVEL.DEBUG Then
      Return
    End If

    Dim logstr As String = String.Empty
    Dim exstr As String
    Dim objstr As String
    Dim tmpl As String = String.Empty

    objstr = String.Empty
    exstr = String.Empty

    Select Case lv
      Case LEVEL.DEBUG
        tmpl = Log_DEBUG_Template

      Case LEVEL.INFO
        tmpl = Log_INFO_Template

      Case LEVEL.WARN
        tmpl = Log_WARN_Template

      Case LEVEL.ERROR
        tmpl = Log_ERROR_Template

      Case Else
        ' Reached only for integers cast to LEVEL outside the four members; such a value passes
        ' the filter above whenever it is not below LogOutLevel.
        tmpl = "{0},{1}"
    End Select

    ' The timestamp is fully quoted but the message gets only an opening quote; the quote appended
    ' after the exception and object text closes it, so message, exception chain and dump form one
    ' quoted field that may span several lines. With template {0},{1} and message x, the record is
    ' the quoted timestamp, a comma, then "x".
    logstr = String.Format(tmpl, """" & Date.Now.ToString("yyyy/MM/dd HH:mm:ss") & """", """" & message)

    If ex IsNot Nothing Then
      ' Kept in exstr because the mail body carries only this exception report, not the message.
      exstr = GetErrorInformation(ex)
      logstr &= vbCrLf & exstr
    End If

    If obj IsNot Nothing Then
      ' nest sets how deep GetObjectDump recurses; with 0 only a single line for obj is added.
      objstr = GetObjectInformation(obj, name, nest)
      logstr &= vbCrLf & objstr
    End If

    logstr &= """"

    '複数スレッドで並行処理をする場合、プリエンプティブ（優先制御）処理に
    'TextWriterクラスのWriteLineメソッドを呼び出すと、
    'ログの改行が消える事象があるためTextWriter.Synchronizedメソッドを使用するように
    Try
      ' Appends in the system ANSI code page, opening and closing the file on every call. A
      ' failure here is swallowed and also skips the mail.
      ' Threads of this process take turns, as a second open of the file fails while one is
      ' open; the Synchronized wrapper below is made anew on each call and orders nothing.
      SyncLock m_logLock
        Using sw As New StreamWriter(LogFilePath, True, System.Text.Encoding.Default)
          Dim tw As TextWriter = TextWriter.Synchronized(sw)
          Try
            tw.WriteLine(logstr)
            tw.Flush()
          Finally
            If sw IsNot Nothing Then
              sw.Close()
            End If
          End Try
        End Using
      End SyncLock
      ' Runs outside the SyncLock, so a slow SMTP exchange holds up only the calling thread, not
      ' other threads' log writes.
      If (ex Is Nothing) OrElse (lv <> LEVEL.ERROR) OrElse (ErrorMailSend = False) Then
        Return
      End If
      Try
        ' Any failure from SendMail, such as an unset host or a malformed address, is caught and
        ' dropped, so the caller cannot tell whether the mail went out.
        Mail.SendMail(ErrorMailsmtpHostName,
                      ErrorMailtoAddressList,
                      ErrorMailfromAddress,
                      ErrorMailsubject,
                      exstr,
                      ErrorMailuseDefaultCredentials,
                      ErrorMailsmtpUserName,
                      ErrorMailsmtpPassword,
                      ErrorMailisBodyHtml,
                      ErrorMailbodyEncoding,
                      ErrorMailsubjectEncoding,
                      ErrorMaildeliveryNotificationOptions,
                      ErrorMailpriority,
                      ErrorMailccAddressList,
                      ErrorMailbccAddressList,
                      ErrorMailattachementFileNames,
                      ErrorMailsmtpPort)
      Catch exm As Exception
        'なすすべなし
      End Try
    Catch exp As Exception
      'なすすべなし
    End Try
  End Sub

  ''' <summary>
  ''' Walks the exception and each InnerException in turn, numbering them from 1 and putting a rule
  ''' of 50 '=' characters between entries: an outer exception wrapping one inner gives block No:1,
  ''' the rule, then block No:2. Nothing gives an empty string.
  ''' </summary>
  Public Shared Function GetErrorInformation(ByVal ex As Exception) As String
    Dim exno As Integer = 1
    Dim sb As New StringWriter

    Dim info As String
    Try
      With sb
        If ex IsNot Nothing Then
          Dim exi As Exception = ex
          While exi IsNot Nothing
            If exno > 1 Then
              .WriteLine(StrDup(50, "="))
            End If
            .WriteLine("No:" & exno.ToString)
            .WriteLine(exi.GetType.Name)
            ' Source holds the name of the application or assembly that raised the exception; the
            ' call stack itself comes from StackTrace below.
            .WriteLine("(呼び出しスタック)" & exi.Source)
            .WriteLine("(内部メッセージ  )" & exi.Message)
            ' TargetSite can be Nothing, for example for an exception that was created but never
            ' thrown, hence the fixed fallback text.
            If IsNothing(exi.TargetSite) = False Then
              .WriteLine("(発生メソッド　　)" & exi.TargetSite.Name)
            Else
              .WriteLine("(発生メソッド　　)不明です。")
            End If
            .WriteLine("(スタックトレース)" & exi.StackTrace)

            If IsNothing(exi.Data) = False Then
              Dim buf As String = String.Empty
              ' Entries are joined with line breaks, so entries A=1 and B=2 give two indented
              ' Key/Value lines after the label; an empty dictionary leaves the label with nothing
              ' after it.
              For Each keyValue As DictionaryEntry In exi.Data
                buf &= IIf(buf <> String.Empty, vbCrLf, "").ToString
                buf &= String.Format("　 Key：{0} Value：{1}", keyValue.Key, keyValue.Value)
              Next
              .WriteLine("(追加情報　　　　)" & buf)
            Else
              .WriteLine("(追加情報　　　　)追加情報はありません。")
            End If

            exi = exi.InnerException
            exno += 1
          End While
        End If
      End With
      info = sb.ToString()
    Catch exp As Exception
      ' Any failure while formatting, such as a Data value whose ToString throws, replaces the
      ' whole report with a fixed notice and the exception's type name.
      info = "例外情報の取得に失敗しました" & vbCrLf & exp.GetType.Name
    End Try

    Return info
  End Function

  ''' <summary>
  ''' Gathers the recursive dump into one string for Out.
  ''' </summary>
  Private Shared Function GetObjectInformation(ByVal obj As Object,
                                               ByVal name As String,
                                               ByVal nest As Integer) As String
    Dim sw As New StringWriter
    GetObjectDump(sw, obj, name, nest)
    Return sw.ToString
  End Function

  ''' <summary>
  ''' Writes a line for each visited value as its depth, name, type name and ToString text. While
  ''' nest is above 0 and the value is a reference type, it recurses into the value's public
  ''' instance properties and, for IEnumerable values, its elements, each one level shallower.
  ''' Because nest drops by one per level, the recursion ends even for objects that refer back to
  ''' themselves.
  ''' </summary>
  Private Shared Sub GetObjectDump(ByRef writer As StringWriter,
                                   ByVal obj As Object,
                                   ByVal name As String,
                                   ByVal nest As Integer)

    With writer
      If obj IsNot Nothing Then
        .WriteLine(String.Format("(プロパティ[{0}]){1} As {2} = {3}", nest.ToString, name, obj.GetType.Name, obj))
        ' Value types stop here at any depth, but String is a reference type and is expanded: with
        ' nest 1 the string "ab" adds its Length, a note that the indexed Chars property is
        ' skipped, and its characters as name[0] and name[1].
        If (nest > 0) AndAlso (Not TypeOf obj Is ValueType) Then
          Try
            Dim prop As PropertyInfo
            '1.サブプロパティの情報を取得
            '参照アセンブリで追加した場合については範囲外とする。

            Dim props As PropertyInfo() = obj.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
            For Each prop In props
              ' インデックス付きプロパティの場合は取得しない
              If prop.GetIndexParameters.Length = 0 Then
                ' A getter that throws leaves GetValue for the Catch below, which ends this
                ' object's dump and keeps the lines already written.
                GetObjectDump(writer,
                              prop.GetValue(obj, Nothing),
                              prop.Name,
                              nest - 1)
              Else
                .WriteLine(String.Format("{0} はインデックス付きプロパティなので取得できません", prop.Name))
              End If
            Next

            'オブジェクトが[IEnumerable]のインターフェース継承している場合
            '2.サブコレクションの情報を取得
            Dim it As Object
            If TypeOf obj Is System.Collections.IEnumerable Then
              Dim i As Integer = 0
              ' Elements are numbered in enumeration order, so for a dictionary the index is a
              ' position, not a key.
              For Each it In CType(obj, System.Collections.IEnumerable)
                If it IsNot Nothing Then
                  GetObjectDump(writer,
                                it,
                                String.Format("{0}[{1}]", name, i),
                                nest - 1)
                Else
                  .WriteLine(String.Format("(プロパティ[{0}]){1} = Nothing", nest.ToString, String.Format("{0}[{1}]", name, i)))
                End If
                i += 1
              Next
            End If
          Catch exp As Exception
            'Nothing
          Finally
            'Nothing
          End Try
        End If
      Else
        ' Reached for a property or element whose value is Nothing; Out never passes a top-level
        ' Nothing here.
        .WriteLine(String.Format("(プロパティ[{0}]){1} = Nothing", nest.ToString, name))
      End If
    End With
  End Sub

End Class
