''' <summary>
''' Separator helpers: each adds or removes one separator and leaves a string that fits as it is.
''' </summary>
Public Class UtilitiesTests

  <Fact>
  Public Sub AddBackslashAddsOneSeparatorWhereMissing()
    Assert.Equal("\dir", Utilities.AddBackslashStartsWith("dir", "\"))
    Assert.Equal("\dir", Utilities.AddBackslashStartsWith("\dir", "\"))
    Assert.Equal("dir\", Utilities.AddBackslashEndsWith("dir", "\"))
    Assert.Equal("dir\", Utilities.AddBackslashEndsWith("dir\", "\"))
  End Sub

  <Fact>
  Public Sub RemoveBackslashRemovesOneSeparator()
    Assert.Equal("\dir", Utilities.RemoveBackslashStartsWith("\\dir", "\"))
    Assert.Equal("dir", Utilities.RemoveBackslashStartsWith("dir", "\"))
    Assert.Equal("C:\dir", Utilities.RemoveBackslashEndsWith("C:\dir\", "\"))
    Assert.Equal("C:\dir", Utilities.RemoveBackslashEndsWith("C:\dir", "\"))
  End Sub

End Class
