''' <summary>
''' Reads NAME=value arguments from the command line.
''' </summary>
Module MCmdLine

  ''' <summary>
  ''' Looks among the arguments after the program's own name for NAME=value, NAME compared without
  ''' regard to case. Found: fc_Value gets all that follows the first '=' and True is returned.
  ''' Otherwise fc_Value stays as it was.
  ''' </summary>
  Public Function CmdLineParam(ByVal fc_Name As String, ByRef fc_Value As String) As Boolean
    Dim lt_Args() As String = Environment.GetCommandLineArgs()
    For ln_I As Integer = 1 To lt_Args.Length - 1
      Dim ln_Eq As Integer = lt_Args(ln_I).IndexOf("="c)
      If ln_Eq >= 0 AndAlso String.Equals(lt_Args(ln_I).Substring(0, ln_Eq), fc_Name, StringComparison.OrdinalIgnoreCase) Then
        fc_Value = lt_Args(ln_I).Substring(ln_Eq + 1)
        Return True
      End If
    Next ln_I
    Return False
  End Function

End Module
