' Gathers standalone helpers that share no state apart from one lazily built lookup table. The
' helpers open a URL in the shell, download text as UTF-8, convert angles and measure great-circle
' distances, flatten exception chains into indented text, parse numbers written with either
' decimal separator, and map country names or codes to MPZ values. DistanceMeters depends on
' DegreesToRadians. The _MPZ dictionary is filled on the first MPZ call and then reused for the
' rest of the process.
Option Strict On
Option Explicit On 

Imports System.IO
Imports System.Net
Imports System.Text

Module Tools

  ''' <summary>
  ''' Nothing or an empty string returns at once. Any failure of Process.Start is swallowed, so the
  ''' caller gets no sign that nothing opened.
  ''' </summary>
  Public Sub OpenWebSite(ByVal fc_URL As String)
    If fc_URL Is Nothing Then
      Exit Sub
    End If
    If fc_URL.Length = 0 Then
      Exit Sub
    End If
    Try
      System.Diagnostics.Process.Start(fc_URL)
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' The stream is decoded as UTF-8 whatever charset the server declares. Errors from OpenRead or
  ''' reading propagate to the caller, and the Finally block still closes the reader and then the
  ''' stream.
  ''' </summary>
  Public Function DownloadUnicodeTextFileFromWeb(fc_URL As String) As String
    Dim lo_WC As New WebClient()
    Dim lo_Stream As Stream = Nothing
    Dim lo_Reader As StreamReader = Nothing
    Try
      lo_Stream = lo_WC.OpenRead(fc_URL)
      lo_Reader = New StreamReader(lo_Stream, System.Text.Encoding.UTF8)
      Return lo_Reader.ReadToEnd()
    Finally
      If lo_Reader IsNot Nothing Then lo_Reader.Close()
      If lo_Stream IsNot Nothing Then lo_Stream.Close()
    End Try
  End Function

  Public Function Degrees(fn_Degrees As Double, fn_Minutes As Double, fn_Seconds As Double, fn_Miliseconds As Double) As Double
    ' All four parts are simply added, so a negative angle needs the same sign on each part. For
    ' example, 50°, 30′, 36″ gives 50 + 0.5 + 0.01 = 50.51, while −50 and 30′ gives −49.5.
    Return (fn_Degrees +
            fn_Minutes / 60 +
            fn_Seconds / 3600 +
            fn_Miliseconds / 3600000)
  End Function

  'Computes the great-circle distance between two locations.
  'Result is in meters; 
  Function DistanceMeters(fn_Latitude1Degrees As Double, fn_Longitude1Degrees As Double, fn_Latitude2Degrees As Double, fn_Longitude2Degrees As Double) As Double
    ' Applies the haversine formula with a mean radius of 6,371 km. Two points one degree of
    ' latitude apart on one meridian give c ≈ 0.0174533 rad, which is about 111,195 m.
    Dim ln_EarthRadiusMeters As Double = 6371 * 1000
    Dim ln_dLat As Double = DegreesToRadians(fn_Latitude2Degrees - fn_Latitude1Degrees)
    Dim ln_dLon As Double = DegreesToRadians(fn_Longitude2Degrees - fn_Longitude1Degrees)
    Dim a As Double = System.Math.Sin(ln_dLat / 2) * System.Math.Sin(ln_dLat / 2) + System.Math.Cos(DegreesToRadians(fn_Latitude1Degrees)) * System.Math.Cos(DegreesToRadians(fn_Latitude2Degrees)) * System.Math.Sin(ln_dLon / 2) * System.Math.Sin(ln_dLon / 2)
    Dim c As Double = 2 * System.Math.Atan2(System.Math.Sqrt(a), System.Math.Sqrt(1 - a))
    Return ln_EarthRadiusMeters * c
  End Function

  Private Function DegreesToRadians(fn_Degrees As Double) As Double
    Return (fn_Degrees * Math.PI / 180.0)
  End Function

  Public Function ExceptionToText(fo_Ex As Exception, Optional fc_Prefix As String = "    ") As String
    Dim lo_SB As New StringBuilder
    Try
      ' The loop walks the InnerException chain, indenting each level three more spaces. When
      ' fo_Ex becomes Nothing, the next access throws and the outer Catch ends the loop.
      Do
        lo_SB.AppendLine(fc_Prefix & _
                         "==>" & fo_Ex.GetType.ToString() & ": " & fo_Ex.Message.Replace(vbCrLf, vbCrLf & fc_Prefix))
        ' StackTrace is Nothing for an exception that was never thrown. Replace then throws, and
        ' only the trace line is skipped.
        Try
          lo_SB.AppendLine(fc_Prefix & _
                           fo_Ex.StackTrace.Replace(vbCrLf, vbCrLf & fc_Prefix))
        Catch ex As Exception
        End Try
        fc_Prefix &= "   "
        fo_Ex = fo_Ex.InnerException
      Loop
    Catch
    End Try
    Dim lc_Result As String = lo_SB.ToString
    ' Removes the newline left by the last AppendLine. If fo_Ex was Nothing at the start, the
    ' builder is empty and this Substring throws.
    lc_Result = lc_Result.Substring(0, lc_Result.Length - Environment.NewLine.Length)
    Return lc_Result
  End Function

  Public Function TextToDouble(fc_Text As String, Optional fl_AllowEmpty As Boolean = False, Optional fl_ThrowException As Boolean = False) As Double
    Dim lc_Result As String = ""
    ' Keeps only digits, commas, dots and minus signs, so "12 345,6 km" becomes "12345,6". If
    ' fc_Text is Nothing, this line throws.
    For li_A As Integer = 0 To fc_Text.Length - 1
      If "0123456789,.-".Contains(fc_Text.Substring(li_A, 1)) Then
        lc_Result &= fc_Text.Substring(li_A, 1)
      End If
    Next
    If fl_ThrowException Then
      ' Spaces are tolerated but any other dropped character throws. "12 345,6" passes, while "12
      ' 345,6 km" raises FormatException.
      If Not fc_Text.Replace(" ", "") = lc_Result Then
        Throw New FormatException(fc_Text)
      End If
    End If
    If lc_Result.Length = 0 And fl_AllowEmpty Then
      Return 0
    End If
    Dim ln_IdxDot As Integer = lc_Result.IndexOf(".")
    Dim ln_IdxComa As Integer = lc_Result.IndexOf(",")
    ' A dot before a comma, as in "1.234,5", is taken as digit grouping rather than the decimal
    ' point, and dropped.
    If ln_IdxComa >= 0 And ln_IdxDot >= 0 And ln_IdxDot < ln_IdxComa Then
      lc_Result = lc_Result.Replace(".", "")
    End If
    ' Finds the current culture's decimal separator by formatting 1.1 and taking the character
    ' between the two digits, giving "." or ",".
    Dim lc_DecimalSeparator As String = 1.1.ToString("N1").Substring(1, 1)
    If Not lc_DecimalSeparator = "." And
      Not lc_Result.IndexOf(".") = -1 Then
      lc_Result = lc_Result.Replace(".", lc_DecimalSeparator)
    End If
    If Not lc_DecimalSeparator = "," And
      Not lc_Result.IndexOf(",") = -1 Then
      lc_Result = lc_Result.Replace(",", lc_DecimalSeparator)
    End If
    Return Convert.ToDouble(lc_Result)
  End Function


  ''' <summary>
  ''' Shared by every caller of MPZ and built only when first needed.
  ''' </summary>
  Private _MPZ As Dictionary(Of String, String)
  ''' <param name="fc_A">Textová forma evropského státu</param>
  ''' <returns>MPZ státu nebo pokud nelze identifikovat vstupní text</returns>
  Public Function MPZ(fc_A As String) As String
    ' Dictionary.Add throws on a key already present, so each name or code may appear only once in
    ' this list.
    If _MPZ Is Nothing Then
      _MPZ = New Dictionary(Of String, String)
      _MPZ.Add("RAKOUSKO", "A")
      _MPZ.Add("RAKÚSKO", "A")
      _MPZ.Add("AUSTRIA", "A")
      _MPZ.Add("ÖSTERREICH", "A")
      _MPZ.Add("AT", "A")

      _MPZ.Add("ALBANIA", "AL")
      _MPZ.Add("AL", "AL")

      _MPZ.Add("ANDORRA", "AND")
      _MPZ.Add("AD", "AND")

      _MPZ.Add("BELGIUM", "B")
      _MPZ.Add("BE", "B")

      _MPZ.Add("BULGARIA", "BG")
      _MPZ.Add("BG", "BG")

      _MPZ.Add("BOSNIA AND HERZEGOVINA", "BIH")

      _MPZ.Add("BELARUS", "BY")

      _MPZ.Add("CYPRUS", "CY")
      _MPZ.Add("REPUBLIC OF CYPRU", "CY")

      _MPZ.Add("CZECH REPUBLIC", "CZ")
      _MPZ.Add("ČESKÁ REPUBLIKA", "CZ")
      _MPZ.Add("ČESKO", "CZ")
      _MPZ.Add("TSCHECHISCHE REPUBLIK", "CZ")
      _MPZ.Add("CZECHY", "CZ")
      _MPZ.Add("CZ", "CZ")

      _MPZ.Add("GERMANY", "D")
      _MPZ.Add("NĚMECKO", "D")
      _MPZ.Add("DEUTSCHLAND", "D")
      _MPZ.Add("NIEMCY", "D")
      _MPZ.Add("DE", "D")

      _MPZ.Add("DENMARK", "DK")
      _MPZ.Add("DK", "DK")

      _MPZ.Add("SPAIN", "E")
      _MPZ.Add("ES", "E")

      _MPZ.Add("ESTONIA", "EST")
      _MPZ.Add("EE", "EST")

      _MPZ.Add("FRANCE", "F")
      _MPZ.Add("FR", "F")

      _MPZ.Add("FINLAND", "FIN")
      _MPZ.Add("FI", "FIN")

      _MPZ.Add("LIECHTENSTEIN", "FL")

      _MPZ.Add("UNITED KINGDOM", "GB")
      _MPZ.Add("GREAT BRITAIN", "GB")
      _MPZ.Add("GB", "GB")

      _MPZ.Add("GIBRALTAR", "GBZ")
      _MPZ.Add("GI", "GBZ")

      _MPZ.Add("GREECE", "GR")
      _MPZ.Add("GR", "GR")

      _MPZ.Add("HUNGARY", "H")
      _MPZ.Add("HU", "H")

      _MPZ.Add("CROATIA", "HR")
      _MPZ.Add("HR", "HR")

      _MPZ.Add("SWITZERLAND", "CH")
      _MPZ.Add("CH", "CH")

      _MPZ.Add("ITALY", "I")
      _MPZ.Add("IT", "I")

      _MPZ.Add("IRELAND", "IRL")
      _MPZ.Add("IE", "IRL")

      _MPZ.Add("ICELAND", "IS")

      _MPZ.Add("LUXEMBOURG", "L")
      _MPZ.Add("LU", "L")

      _MPZ.Add("LITHUANIA", "LT")
      _MPZ.Add("LT", "LT")

      _MPZ.Add("LATVIA", "LV")
      _MPZ.Add("LV", "LV")

      _MPZ.Add("MALTA", "M")
      _MPZ.Add("MT", "M")

      _MPZ.Add("MONACO", "MC")
      _MPZ.Add("MC", "MC")

      _MPZ.Add("MOLDOVA", "MD")
      _MPZ.Add("MD", "MD")

      _MPZ.Add("MACEDONIA", "MK")
      _MPZ.Add("MK", "MK")

      _MPZ.Add("MONTENEGRO", "MNE")

      _MPZ.Add("NORWAY", "N")
      _MPZ.Add("NO", "N")

      _MPZ.Add("NETHERLANDS", "NL")
      _MPZ.Add("NL", "NL")

      _MPZ.Add("PORTUGAL", "P")
      _MPZ.Add("PT", "P")

      _MPZ.Add("POLAND", "PL")
      _MPZ.Add("POLSKO", "PL")
      _MPZ.Add("POĽSKO", "PL")
      _MPZ.Add("POLEN", "PL")
      _MPZ.Add("POLSKA", "PL")
      _MPZ.Add("PL", "PL")

      _MPZ.Add("ROMANIA", "RO")
      _MPZ.Add("RO", "RO")

      _MPZ.Add("SAN MARINO", "RSM")
      _MPZ.Add("SM", "RSM")

      _MPZ.Add("RUSSIA", "RUS")
      _MPZ.Add("RU", "RUS")

      _MPZ.Add("SWEDEN", "S")
      _MPZ.Add("SE", "S")

      _MPZ.Add("SLOVENSKO", "SK")
      _MPZ.Add("SLOVAKIA", "SK")
      _MPZ.Add("SLOWAKEI", "SK")
      _MPZ.Add("SŁOWACJA", "SK")
      _MPZ.Add("SLOVENSKÁ REPUBLIKA", "SK")
      _MPZ.Add("SLOVAK REPUBLIC", "SK")
      _MPZ.Add("SLOWAKISCHEN REPUBLIK", "SK")
      _MPZ.Add("REPUBLIKA SŁOWACKA", "SK")
      _MPZ.Add("SK", "SK")

      _MPZ.Add("SLOVENIA", "SLO")
      _MPZ.Add("SI", "SLO")

      _MPZ.Add("SERBIA", "SRB")

      _MPZ.Add("UKRAINE", "UKR")
      _MPZ.Add("UA", "UKR")

      _MPZ.Add("UNITED STATES", "USA")
      _MPZ.Add("CANADA", "CDN")
    End If
    ' Keys are stored in upper case, so "česko", after ToUpper gives "ČESKO", maps to "CZ" and
    ' "at" maps to "A".
    fc_A = fc_A.Trim.ToUpper
    Dim lc_Result As String = fc_A
    ' On a miss, TryGetValue sets lc_Result to Nothing. For that reason the fallback returns fc_A,
    ' and unknown input comes back trimmed and upper-cased.
    If _MPZ.TryGetValue(fc_A, lc_Result) Then
      Return lc_Result
    End If
    Return fc_A
  End Function

End Module
