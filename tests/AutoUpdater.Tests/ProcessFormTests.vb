''' <summary>
''' The progress window, under Xvfb.
''' </summary>
Public Class ProcessFormTests

  <Fact>
  Public Sub ShowTextThenCancel()
    ' ShowText makes the window visible. The caller enables the button, as Main does, and a click
    ' sets Cancel, disables the button and shows the closing message.
    Using form As New ProcessForm
      form.ShowText("更新を確認しています")
      Assert.True(form.Visible)
      Assert.Equal("更新を確認しています", form.Controls("MessageLabel").Text)
      Dim button As Button = CType(form.Controls("CanceledButton"), Button)
      button.Enabled = True
      Assert.False(form.Cancel)
      button.PerformClick()
      Assert.True(form.Cancel)
      Assert.False(button.Enabled)
      Assert.Equal("終了します。しばらくお待ちください。", form.Controls("MessageLabel").Text)
    End Using
  End Sub

End Class
