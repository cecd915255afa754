Module MCoding

  ''' <summary>
  ''' Two upper-case hex digits a byte. fc_GroupSeparator follows every fn_BytesInGroup bytes, and
  ''' fc_LineSeparator takes its place after every fn_GroupsInLine groups; nothing follows the last
  ''' byte. 0 means no groups or no lines.
  ''' </summary>
  Public Function ByteArrayToHexaString(ByVal fo_Bytes() As Byte, ByVal fn_BytesInGroup As Integer, ByVal fc_GroupSeparator As String, _
                                        ByVal fn_GroupsInLine As Integer, ByVal fc_LineSeparator As String) As String
    Dim lo_SB As New Text.StringBuilder
    For ln_I As Integer = 0 To fo_Bytes.Length - 1
      If ln_I > 0 AndAlso fn_BytesInGroup > 0 AndAlso ln_I Mod fn_BytesInGroup = 0 Then
        If fn_GroupsInLine > 0 AndAlso (ln_I \ fn_BytesInGroup) Mod fn_GroupsInLine = 0 Then
          lo_SB.Append(fc_LineSeparator)
        Else
          lo_SB.Append(fc_GroupSeparator)
        End If
      End If
      lo_SB.Append(fo_Bytes(ln_I).ToString("X2"))
    Next ln_I
    Return lo_SB.ToString
  End Function

End Module
