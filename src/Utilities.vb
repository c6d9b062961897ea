''' <summary>
''' Separator helpers. Each adds or removes at most one separator, and str must not be Nothing.
''' </summary>
Public Class Utilities

  ''' <summary>
  '''   文字列の先頭に区切り文字が存在しない場合、区切り文字で
  '''   開始するように加工します。
  ''' </summary>
  ''' <param name="str">
  '''   変換元の文字列
  ''' </param>
  ''' <param name="separator">
  '''   区切り文字
  ''' </param>
  ''' <returns>変換後の文字列</returns>
  ''' <remarks>
  '''   もし文字列が区切り文字で始まっていない場合、
  '''   区切り文字で始まるように加工します。<br/>
  ''' </remarks>
  Public Shared Function AddBackslashStartsWith(ByVal str As String,
                                                ByVal separator As String) As String
    ' "dir" with "\" gives "\dir". An existing leading separator is kept as it is.
    If Not (str.StartsWith(separator)) Then
      str = separator & str
    End If
    Return str
  End Function

  ''' <summary>
  '''   文字列の先頭に区切り文字が存在する場合、区切り文字を取り除きます。
  ''' </summary>
  ''' <param name="str">
  '''   変換元の文字列
  ''' </param>
  ''' <param name="separator">
  '''   区切り文字
  ''' </param>
  ''' <returns>
  '''   変換後の文字列
  ''' </returns>
  ''' <remarks>
  '''   もし文字列が区切り文字で始まっている場合、
  '''   先頭の区切り文字を取り除きます。<br/>
  ''' </remarks>
  Public Shared Function RemoveBackslashStartsWith(ByVal str As String,
                                                   ByVal separator As String) As String
    If str.StartsWith(separator) Then
      ' Removes one character: "\dir" with "\" gives "dir", and "\\dir" gives "\dir".
      str = str.Remove(0, 1)
    End If
    Return str
  End Function

  ''' <summary>
  '''   文字列の末尾に区切り文字が存在しない場合、区切り文字を末尾に付加します。
  ''' </summary>
  ''' <param name="str">
  '''   変換元の文字列
  ''' </param>
  ''' <param name="separator">
  '''   区切り文字
  ''' </param>
  ''' <returns>
  '''   変換後の文字列
  ''' </returns>
  ''' <remarks>
  '''   もし文字列が区切り文字で終わっていない場合、
  '''   末尾に区切り文字を付加します。<br/>
  ''' </remarks>
  Public Shared Function AddBackslashEndsWith(ByVal str As String,
                                              ByVal separator As String) As String
    If Not (str.EndsWith(separator)) Then
      str = str & separator
    End If
    Return str
  End Function

  ''' <summary>
  '''   文字列の末尾に区切り文字が存在する場合、区切り文字を取り除きます。
  ''' </summary>
  ''' <param name="str">
  '''   変換元の文字列
  ''' </param>
  ''' <param name="separator">
  '''   区切り文字
  ''' </param>
  ''' <returns>
  '''   変換後の文字列
  ''' </returns>
  ''' <remarks>
  '''   もし文字列が区切り文字で終わっている場合、
  '''   末尾の区切り文字を取り除きます。<br/>
  ''' </remarks>
  Public Shared Function RemoveBackslashEndsWith(ByVal str As String,
                                                 ByVal separator As String) As String
    If str.EndsWith(separator) Then
      ' Drops one trailing character: "C:\dir\" becomes "C:\dir".
      str = str.Substring(0, str.Length - 1)
    End If
    Return str
  End Function

End Class
