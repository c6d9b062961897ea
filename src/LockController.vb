' Keeps a shared lock file recording who last stamped it and when. Write replaces the file with a
' timestamp, the machine name, the user name, this process's Guid and an optional notice, one per
' line. Read returns those lines. Arraival, Reserved and Notify each judge one part of them, and
' one Read result can be passed to all three so the file is opened once. FileName must be set
' first. Check should guard Read, because opening a missing file throws out of Read and out of the
' three judges.
Imports System.IO
Imports System.Text

Public Class LockController

  ''' <summary>
  ''' Created once when the class is first used, so it identifies this process: two instances run by
  ''' the same user on the same machine write different values at index 3.
  ''' </summary>
  Protected Shared Guid As System.Guid = System.Guid.NewGuid()

  ''' <summary>
  ''' Path shared by every method; nothing in this class assigns it, so callers set it before the
  ''' first call.
  ''' </summary>
  Public Shared FileName As String = String.Empty

  Private Shared _ArraivalTimeSpan As Long = 60

  Public Shared Property ArraivalTimeSpan() As Long
    Get
      Return _ArraivalTimeSpan
    End Get
    Set(ByVal value As Long)
      _ArraivalTimeSpan = value
    End Set
  End Property

  Public Shared Function Check() As Boolean
    Return System.IO.File.Exists(FileName)
  End Function

  Public Shared Function Read() As String()
    ' Stays Nothing for an empty file, which Arraival, Reserved and Notify all treat as no lock.
    Dim buf As String() = Nothing
    Dim i As Integer
    ' FileShare.ReadWrite lets this open succeed while another process has the file open for
    ' writing; the open sits outside the Try, so its failure reaches the caller.
    Using fs As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
      Using sr As New StreamReader(fs, Encoding.GetEncoding("shift_jis"))
        Dim tr As TextReader = TextReader.Synchronized(sr)
        Try
          While sr.EndOfStream = False
            ' Grows the array by one slot per line; if reading fails partway, the lines read so
            ' far are returned.
            ReDim Preserve buf(i)
            buf(i) = tr.ReadLine
            i += 1
          End While
        Catch ex As Exception
          Logger.WarnOut("[LockController.Read -> Exception]", ex)
        Finally
          sr.Close()
        End Try
      End Using
    End Using
    Return buf
  End Function

  Public Shared Function Arraival(Optional ByVal buf() As String = Nothing) As Boolean
    If buf Is Nothing Then
      buf = Read()
    End If
    If buf IsNot Nothing Then
      If buf.GetLength(0) >= 1 Then
        Try
          ' CDate parses with the current culture, so the stamp must have been written under a
          ' culture that reads it back; a stamp that will not parse is logged and gives False.
          Dim base As Date = CDate(buf(0))
          Dim span As TimeSpan = Date.Now - base
          ' A lock counts as fresh for ArraivalTimeSpan seconds: with 60, a stamp written 50 seconds
          ' ago returns True. A stamp in the future gives a negative span and also counts as fresh.
          If span.TotalSeconds <= ArraivalTimeSpan Then
            Return True
          End If
        Catch ex As Exception
          Logger.WarnOut("[LockController.Arraival -> Exception]", ex)
        End Try
      End If
    End If
    Return False
  End Function

  Public Shared Function Reserved(Optional ByVal buf() As String = Nothing, Optional ByVal chkGuid As Boolean = True) As Boolean
    If buf Is Nothing Then
      buf = Read()
    End If
    If buf IsNot Nothing Then
      ' Needs the name, user and Guid at indexes 1 to 3, so a file with fewer lines is never
      ' reserved.
      If buf.GetLength(0) >= 4 Then
        Try
          Dim ComputerName As String = buf(1)
          Dim UserName As String = buf(2)
          Dim RegistGuid As String = buf(3)
          ' The default String.Compare is case-sensitive, so names that differ only in case do not
          ' match.
          If (String.Compare(ComputerName, My.Computer.Name) = 0) AndAlso (String.Compare(UserName, My.User.Name) = 0) Then
            ' With chkGuid False, any process of the same user on the same machine counts as the
            ' holder; with True, only the process whose Guid was written.
            If chkGuid Then
              If (String.Compare(RegistGuid, Guid.ToString) = 0) Then
                Return True
              Else
                'Nop
              End If
            Else
              Return True
            End If
          Else
            'Nop
          End If
        Catch ex As Exception
          Logger.WarnOut("[LockController.Reserved -> Exception]", ex)
        End Try
      End If
    End If
    Return False
  End Function

  Public Shared Function Notify(Optional ByVal buf() As String = Nothing) As String
    If buf Is Nothing Then
      buf = Read()
    End If
    Dim ret As String = String.Empty
    If buf IsNot Nothing Then
      ' Exactly five lines are required, so a file written without a notice (four lines) gives an
      ' empty string.
      If buf.GetLength(0) = 5 Then
        Try
          ret = buf(4)
        Catch ex As Exception
          Logger.WarnOut("[LockController.Notify -> Exception]", ex)
        End Try
      End If
    End If
    Return ret
  End Function

  Public Shared Function Write(Optional ByVal Notify As String = "") As Boolean
    ' FileMode.Create truncates an existing file, so each Write replaces the whole record.
    Using fs As New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
      Using sw As New StreamWriter(fs, Encoding.GetEncoding("shift_jis"))
        Dim tw As TextWriter = TextWriter.Synchronized(sw)
        Try
          tw.WriteLine(Date.Now.ToString)
          tw.WriteLine(My.Computer.Name)
          tw.WriteLine(My.User.Name)
          tw.WriteLine(Guid.ToString)
          If Notify <> String.Empty Then
            tw.WriteLine(Notify)
          End If
          tw.Flush()
          ' On an exception the function ends without a Return and so yields False.
          Return True
        Catch ex As Exception
          Logger.WarnOut("[LockController.Write -> Exception]", ex)
        Finally
          sw.Close()
        End Try
      End Using
    End Using
  End Function

  Public Shared Function Release() As Boolean
    Try
      ' Deletion errors are logged and not raised; they give False.
      If System.IO.File.Exists(FileName) Then
        System.IO.File.Delete(FileName)
      End If
      Return True
    Catch ex As Exception
      Logger.WarnOut("[LockController.Release -> Exception]", ex)
    End Try
  End Function

End Class
