''' <summary>
''' The rules that the jobs rest on, related cases together.
''' </summary>
Public Class RuleTests

  Private Shared Function ConfigError(ParamArray ft_Lines() As String) As String
    ' ThrowsAny accepts any exception type, including derived ones, and only its message is used.
    Return Assert.ThrowsAny(Of Exception)(Function() GpsPos2Rides.ReadConfig(TempFile("config.txt", ft_Lines))).Message
  End Function

  <Fact>
  Public Sub ConfigErrorsNameTheKeyOrLine()
    Assert.Contains("StopMinutes", ConfigError("Geocoding=OSM", "CountryByXY=http://127.0.0.1:8765/CountryByXY.svc"))
    Assert.Contains("BM.Key", ConfigError("Geocoding=BM", "BM.Url=http://127.0.0.1:8765/GeocodeService.svc"))
    ' A line without "=" is reported by its 1-based number.
    Assert.Contains("line 2", ConfigError("Geocoding=OSM", "CountryByXY"))
    Assert.Contains("XYZ", ConfigError("Geocoding=XYZ", "CountryByXY=x", "StopMinutes=5"))
  End Sub

  <Fact>
  Public Sub SourceLineThatDoesNotReadNamesItsLineNumber()
    Dim lc_Ok As String = "01.02.2026 07:00:00;50.1;14.4"
    For Each lc_Bad As String In {"01.02.2026 07:00:00;50.1x;14.4", "2026-02-01 07:00:00;50.1;14.4", "01.02.2026 07:00:00;50.1"}
      Dim lo_Ex As FormatException = Assert.Throws(Of FormatException)(Sub() GpsPos2Rides.ReadSource(TempFile("p.csv", lc_Ok, "", lc_Bad)))
      Assert.Contains("line 3", lo_Ex.Message)
    Next lc_Bad
  End Sub

  <Fact>
  Public Sub RideEndsOnlyWhereTheGapIsLongerThanStopMinutes()
    Dim lo_Positions As List(Of GpsPos2Rides.Position) = GpsPos2Rides.ReadSource(TempFile("p.csv",
      "01.02.2026 07:00:00;50;14", "01.02.2026 07:10:00;50;14", "01.02.2026 07:20:01;50;14", "01.02.2026 07:21:00;50;14"))
    ' The gaps are 10:00, 10:01 and 0:59. Only the 10:01 gap is longer than 10 minutes, giving two
    ' rides of two positions.
    Dim lo_Rides As List(Of GpsPos2Rides.Ride) = GpsPos2Rides.SplitRides(lo_Positions, 10)
    Assert.Equal({2, 2}, lo_Rides.Select(Function(r) r.Positions.Count))
  End Sub

  <Fact>
  Public Sub TextToDoubleReadsCommaDotAndGrouping()
    Assert.Equal(50.081, Tools.TextToDouble("50,081"))
    Assert.Equal(-14.5, Tools.TextToDouble("-14.5"))
    ' Spaces group digits and trailing text is ignored. When a comma is present, a dot is read as
    ' grouping, as in 1.234,5.
    Assert.Equal(12345.6, Tools.TextToDouble("12 345,6 km"))
    Assert.Equal(1234.5, Tools.TextToDouble("1.234,5"))
    Assert.Equal(0.0, Tools.TextToDouble("", fl_AllowEmpty:=True))
    Assert.Throws(Of FormatException)(Function() Tools.TextToDouble(""))
    ' With fl_ThrowException set, trailing text makes the call throw instead of being ignored.
    Assert.Throws(Of FormatException)(Function() Tools.TextToDouble("12 km", fl_ThrowException:=True))
  End Sub

  <Fact>
  Public Sub MPZKnowsNamesAndCodesAndReturnsOthersTrimmedUpperCased()
    ' Names and codes are matched after trimming, in any case, so "at" gives "A". Unknown values
    ' come back trimmed and upper-cased.
    Assert.Equal({"A", "A", "CZ", "D", "PL", "SK", "NARNIA"},
                 {" Österreich", "at", "Česko", "Deutschland", "Polska ", "Slovensko", " narnia "}.Select(AddressOf Tools.MPZ))
  End Sub

  <Fact>
  Public Sub ExceptionToTextIndentsInnerExceptions()
    Dim lc_Text As String = Tools.ExceptionToText(New InvalidOperationException("outer", New FormatException("inner")))
    ' Each level is "==>" plus the full type name and message. The inner exception is indented
    ' three more spaces, and levels are joined by Environment.NewLine.
    Assert.Equal("    ==>System.InvalidOperationException: outer" & Environment.NewLine & "       ==>System.FormatException: inner", lc_Text)
  End Sub

  <Fact>
  Public Sub OdstranDiakritikuDropsMarksOnly()
    ' ø has no separable mark, so it stays.
    Assert.Equal("Prilis zlutoucky kun upel dabelske ody, ø", CTools.OdstranDiakritiku("Příliš žluťoučký kůň úpěl ďábelské ódy, ø"))
  End Sub

  <Fact>
  Public Sub EncryptionRoundTrips()
    MEncryption.RsaSelfTest()
    Dim lo_PublicKey() As Byte = Nothing
    Dim lo_PrivateKey() As Byte = Nothing
    MEncryption.RsaGenerateRandomKeys(lo_PublicKey, lo_PrivateKey)
    Dim lo_Message(199) As Byte
    Assert.Equal(lo_Message, MEncryption.RsaDecrypt(MEncryption.RsaEncrypt(lo_Message, lo_PublicKey), lo_PrivateKey))
    Dim lo_Data(24999) As Byte
    ' A fixed seed gives the same 25000 bytes on every run.
    Dim lo_Rnd As New Random(1)
    lo_Rnd.NextBytes(lo_Data)
    ' Key and IV are joined into one array, which both directions take.
    Dim lo_KeyAndIV() As Byte = MEncryption.RijndaelLinkKeyAndIV(MEncryption.RijndaelGenerateRandomKey(), MEncryption.RijndaelGenerateRandomIV())
    Dim lo_Encrypted() As Byte = MEncryption.RijndaelEncrypt(lo_Data, lo_KeyAndIV)
    Assert.NotEqual(lo_Data, lo_Encrypted)
    Assert.Equal(lo_Data, MEncryption.RijndaelDecrypt(lo_Encrypted, lo_KeyAndIV))
  End Sub

  <Fact>
  Public Sub MD5Hash32BitIsTheXorFoldOfMD5()
    Dim lo_Data() As Byte = Text.Encoding.UTF8.GetBytes("GpsPositions2Rides")
    Dim lo_MD5() As Byte = Security.Cryptography.MD5.Create().ComputeHash(lo_Data)
    Dim lo_Fold(3) As Byte
    For ln_I As Integer = 0 To 15
      ' Byte i of the MD5 is XORed into byte i Mod 4, and BitConverter reads the result in machine
      ' byte order.
      lo_Fold(ln_I Mod 4) = lo_Fold(ln_I Mod 4) Xor lo_MD5(ln_I)
    Next ln_I
    Assert.Equal(BitConverter.ToInt32(lo_Fold, 0), MHashing.MD5Hash32Bit(lo_Data))
    Assert.Equal(lo_MD5, MHashing.MD5Hash128Bit(lo_Data))
  End Sub

  <Fact>
  Public Sub NominatimAddressTakesTheSecondChanceZoom()
    ' RuleTests has no constructor that starts the listener; repeated calls return at once.
    StartStandIns()
    Dim lo_Config As GpsPos2Rides.Config = GpsPos2Rides.ReadConfig(TempFile("c.txt", "Geocoding=OSM", "CountryByXY=" & StandInsUrl & "CountryByXY.svc", "StopMinutes=10"))
    ' MakeRides reports progress to the controls it is given, so fresh, unshown ones are passed.
    Dim lo_Rides As List(Of GpsPos2Rides.Ride) = GpsPos2Rides.MakeRides(lo_Config, GpsPos2Rides.ReadSource(TempFile("p.csv",
      "01.02.2026 07:00:00;50.0700;14.4400", "01.02.2026 07:05:00;50.0870;14.4208")), New ProgressBar, New Label)
    Assert.Equal({"68 Václavské náměstí, Praha, Česko", "1 Staroměstské náměstí, Praha, Česko"}, lo_Rides(0).Addresses)
  End Sub

  <Fact>
  Public Sub BingMapsKeepsTheBestConfidenceThenTheLongestAddress()
    StartStandIns()
    Dim lc_Url As String = StandInsUrl & "GeocodeService.svc"
    Dim lc_Address As String = Nothing
    Dim lc_Country As String = Nothing
    ' High beside Václavské náměstí, Low for the longer Staroměstské náměstí 1.1 km away.
    BM.Geocoding.ReverseGeocoding(lc_Url, "key", New PointF(14.4307F, 50.079F), lc_Address, lc_Country)
    ' The High result wins even though the Low one is longer.
    Assert.Equal("Praha, Václavské náměstí 68", lc_Address)
    ' Both Medium: the longer wins.
    BM.Geocoding.ReverseGeocoding(lc_Url, "key", New PointF(14.426F, 50.083F), lc_Address, lc_Country)
    Assert.Equal("Praha, Staroměstské náměstí 1", lc_Address)
    BM.Geocoding.ReverseGeocodingAsync(lc_Url, "key", New PointF(0, 0),
      Sub(fo_Context As Object, fo_Point As PointF, ByRef fc_Address As String, ByRef fc_Country As String) lc_Address = fc_Address, Nothing, True)
    ' The callback must already have run when the call returns for this assertion to hold.
    Assert.Equal(BM.Geocoding.UnknownAddress, lc_Address)
  End Sub
End Class
