''' <summary>
''' Shared helpers: an assertion that throws InvalidOperationException, with the optional text in
''' its message, and removal of diacritics from text.
''' </summary>
Public Class CTools

  Public Shared Sub Assert(ByVal fl_Condition As Boolean, Optional ByVal fc_Text As String = Nothing)
    If Not fl_Condition Then
      If fc_Text Is Nothing Then
        Throw New InvalidOperationException("Assertion failed.")
      Else
        Throw New InvalidOperationException(String.Format("Assertion failed ({0}).", fc_Text))
      End If
    End If
  End Sub

  Public Shared Function OdstranDiakritiku(ByVal fc_Text As String) As String
    Dim i_Decomposed As String = fc_Text.Normalize(System.Text.NormalizationForm.FormD)
    Dim i_Result As New Text.StringBuilder
    For l_I As Integer = 0 To i_Decomposed.Length - 1
      ' FormD splits accented letters into a base letter plus combining marks, so dropping
      ' NonSpacingMark turns é into e; the result stays decomposed.
      If Globalization.CharUnicodeInfo.GetUnicodeCategory(i_Decomposed(l_I)) <> Globalization.UnicodeCategory.NonSpacingMark Then
        i_Result.Append(i_Decomposed(l_I))
      End If
    Next l_I
    Return i_Result.ToString
  End Function

End Class
