Module MProxy

  ''' <summary>
  ''' The proxy that web requests use now.
  ''' </summary>
  Public Function AktualniProxy() As System.Net.IWebProxy
    Return Net.WebRequest.DefaultWebProxy
  End Function

End Module
