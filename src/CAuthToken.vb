''' <summary>
''' The AuthToken sent to the ixrozo services: "id;expiry" encrypted with Rijndael and written in
''' hex.
''' </summary>
Public Class CAuthToken

  ' 32 key bytes followed by 16 IV bytes, as MEncryption.RijndaelUnlinkKeyAndIV expects.
  Private Shared ReadOnly _KeyAndIV() As Byte = {&H28, &HC0, &H42, &H14, &H1D, &H2B, &HE1, &H79, &HA2, &HD3, &H35, &H07, _
                                                   &H46, &HF0, &HBE, &H9C, &H58, &HDA, &HF9, &H0B, &H14, &H05, &HD8, &H33, _
                                                   &H5F, &H8D, &HA0, &HCD, &H8F, &H01, &H82, &HD6, &HC3, &H89, &HD2, &HCD, _
                                                   &H22, &HC0, &H44, &H97, &HF0, &H93, &HAB, &H4F, &H22, &H8B, &HF1, &HF7}

  Public Shared Function Vytvor(ByVal fn_Id As Integer, ByVal fd_Expirace As Date) As String
    Dim lc_Text As String = fn_Id & ";" & fd_Expirace.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    Return MCoding.ByteArrayToHexaString(MEncryption.RijndaelEncrypt(Text.Encoding.UTF8.GetBytes(lc_Text), _KeyAndIV), 0, "", 0, "")
  End Function

End Class
