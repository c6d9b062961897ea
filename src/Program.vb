''' <summary>
''' Start: AutoUpdater.exe &lt;lock file&gt; [&lt;notice&gt;]. Shows the update-check window and shares the
''' lock file with other processes until Cancel is pressed.
''' </summary>
Public Module Program

  Public Function Main(ByVal args As String()) As Integer
    If args.Length < 1 Then
      Console.Error.WriteLine("Usage: AutoUpdater.exe <lock file> [<notice>]")
      Return 1
    End If
    ' Under Mono My.User.Name stays empty until this is called.
    My.User.InitializeWithWindowsUser()
    Logger.LogFilePath = IO.Path.Combine(My.Application.Info.DirectoryPath, "AutoUpdater.log")
    Logger.InfoOut("[Program.Main] start " & String.Join(" ", args))
    LockController.FileName = args(0)
    Dim notice As String = If(args.Length > 1, args(1), String.Empty)
    Try
      Using form As New ProcessForm
        form.CanceledButton.Enabled = True
        Dim written As Date = Date.MinValue
        While Not form.Cancel
          Dim buf As String() = Nothing
          If LockController.Check() Then
            buf = LockController.Read()
          End If
          Dim ours As Boolean = (buf IsNot Nothing) AndAlso LockController.Reserved(buf)
          If (buf IsNot Nothing) AndAlso (Not ours) AndAlso LockController.Arraival(buf) Then
            ' Another process holds a fresh lock: show its notice and wait.
            form.ShowText(LockController.Notify(buf))
          ElseIf (Not ours) OrElse ((Date.Now - written).TotalSeconds >= LockController.ArraivalTimeSpan / 2) Then
            ' Take the lock, or rewrite it before it goes stale to the others.
            LockController.Write(notice)
            written = Date.Now
            form.ShowText(notice)
          End If
          Application.DoEvents()
          Threading.Thread.Sleep(100)
        End While
        If LockController.Check() AndAlso LockController.Reserved() Then
          LockController.Release()
        End If
      End Using
      Logger.InfoOut("[Program.Main] end")
      Return 0
    Catch ex As Exception
      Logger.ErrorOut("[Program.Main -> Exception]", ex)
      Return 1
    End Try
  End Function

End Module
