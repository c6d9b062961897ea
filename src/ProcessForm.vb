Public Class ProcessForm

    Public Sub ShowText(ByVal Text As String)
        Me.MessageLabel.Text = Text
        Me.Show()
        ' Pumps pending messages so the label and form repaint while the caller's work keeps the
        ' UI thread busy.
        Application.DoEvents()
    End Sub
    Public Property Cancel As Boolean

    Private Sub CanceledButton_Click(sender As Object, e As EventArgs) Handles CanceledButton.Click
        Me.CanceledButton.Enabled = False
        Me.MessageLabel.Text = "終了します。しばらくお待ちください。"
        Application.DoEvents()
        ' This only sets a flag, so callers must poll Cancel to stop their work.
        Me.Cancel = True
    End Sub
End Class
