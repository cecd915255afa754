''' <summary>
''' One test a job, through the program's own code, against the stand-ins.
''' </summary>
Public Class JobTests
  ''' <summary>
  ''' Seven lines of time;latitude;longitude. The second uses decimal commas and the fifth is empty,
  ''' so reading must accept both. The 2h24m gap after the second line splits the rides at
  ''' StopMinutes=10. The later gaps are exactly 10 minutes, which are not longer than StopMinutes,
  ''' so the last four positions stay one ride.
  ''' </summary>
  Private Shared ReadOnly _Positions() As String = {
    "15.12.2026 08:00:00;50.0870;14.4208",
    "15.12.2026 08:06:00;50,0790;14,4307",
    "15.12.2026 10:30:00;48.8056;16.6378",
    "15.12.2026 10:40:00;48.7600;16.6360",
    "",
    "15.12.2026 10:50:00;48.7200;16.6350",
    "15.12.2026 11:00:00;48.6667;16.6333"}

  ''' <summary>
  ''' xUnit builds a new instance for each test, so this runs before every test; the _Started flag
  ''' makes only the first call start the listener.
  ''' </summary>
  Public Sub New()
    StartStandIns()
  End Sub

  <Fact>
  Public Sub J1_BatchConversionWritesTheRidesAndExitsWith1()
    Dim lc_Config As String = TempFile("config.txt", "Geocoding=OSM", "CountryByXY=" & StandInsUrl & "CountryByXY.svc", "StopMinutes=10")
    Dim lc_Source As String = TempFile("positions.csv", _Positions)
    Dim lc_Result As String = Path.Combine(TempFolder(), "rides.csv")
    ' The program path is quoted so that a base directory with spaces stays one argument; the
    ' other values are passed as KEY=value pairs.
    Dim lo_Start As New ProcessStartInfo("mono", String.Format("""{0}"" CONFIG={1} SOURCE={2} RESULT={3} MSG=""batch""",
      Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GpsPositions2Rides.exe"), lc_Config, lc_Source, lc_Result))
    lo_Start.UseShellExecute = False
    Using lo_Process As Process = Process.Start(lo_Start)
      ' WaitForExit returns False after a minute, so a hung run fails here instead of blocking the
      ' suite.
      Assert.True(lo_Process.WaitForExit(60000))
      Assert.Equal(1, lo_Process.ExitCode)
    End Using
    ' Each line holds start time, end time, first and last address, the country codes in order of
    ' visit and the distance in km with one decimal. The second ride crosses from CZ into A.
    Assert.Equal({"15.12.2026 08:00:00;15.12.2026 08:06:00;1 Staroměstské náměstí, Praha, Česko;68 Václavské náměstí, Praha, Česko;CZ;1.1",
                  "15.12.2026 10:30:00;15.12.2026 11:00:00;1 Náměstí, Mikulov, Česko;1 Dreifaltigkeitsplatz, Poysdorf, Österreich;CZ,A;15.4"},
                 File.ReadAllLines(lc_Result))
  End Sub

  <Fact>
  Public Sub J2_MainWindowLoadsBothFilesAndSavesTheRides()
    Using lo_MF As New MainForm
      Dim lc_Result As String = Path.Combine(TempFolder(), "rides.csv")
      ' Saving with nothing loaded must throw rather than write an empty file.
      Assert.Throws(Of InvalidOperationException)(Sub() lo_MF.SaveResultFile(lc_Result))
      ' Map pixels: AT, NoCountry, CZ, AT; NoCountry is left out and AT is named once.
      lo_MF.LoadConfigFile(TempFile("config.txt", "geocoding = OSM", "", "COUNTRYBYXY=" & MapFolder(), "StopMinutes=1,5"))
      ' The gaps are 90, 90 and 60 seconds, none longer than 1.5 minutes, so all four positions
      ' form a single ride.
      lo_MF.LoadSourceFile(TempFile("positions.csv", "01.02.2026 07:00:00;40.5;10.5", "01.02.2026 07:01:30;41.5;11.5",
                                    "01.02.2026 07:03:00;40.5;12.5", "01.02.2026 07:04:00;45;15"))
      lo_MF.SaveResultFile(lc_Result)
      ' The expected distance is built from Tools.DistanceMeters over the three legs, in km,
      ' formatted F1 in invariant culture. The test therefore follows that function rather than a
      ' fixed figure.
      Assert.Equal({"01.02.2026 07:00:00;01.02.2026 07:04:00;???;???;A,CZ;" & (Tools.DistanceMeters(40.5, 10.5, 41.5, 11.5) / 1000 +
                    Tools.DistanceMeters(41.5, 11.5, 40.5, 12.5) / 1000 + Tools.DistanceMeters(40.5, 12.5, 45, 15) / 1000).ToString("F1", Globalization.CultureInfo.InvariantCulture)},
                   File.ReadAllLines(lc_Result))
      Assert.Equal(1, lo_MF.pgbProgress.Value)
      Assert.Contains("4 positions loaded", lo_MF.txtLog.Text)
      Assert.Contains("1 rides saved", lo_MF.txtLog.Text)
    End Using
  End Sub

  <Fact>
  Public Sub J3_MainWindowShowsTheExceptionToHandle()
    Dim lo_Ex As Exception
    Try
      GpsPos2Rides.ReadSource(TempFile("positions.csv", "not a position"))
      ' This throw is not a FormatException, so it escapes the Catch and fails the test if
      ' ReadSource accepts the line.
      Throw New Exception("ReadSource did not throw")
    Catch ex As FormatException
      lo_Ex = ex
    End Try
    Using lo_MF As New MainForm
      ' The exception is set before Show; the assertion right after Show expects its text already
      ' in the log.
      lo_MF.ExceptionToHandle = lo_Ex
      lo_MF.Show()
      Assert.Contains(Tools.ExceptionToText(lo_Ex), lo_MF.txtLog.Text)
    End Using
  End Sub

  <Fact>
  Public Sub J5_NominatimAddressComesThroughAvailableServicesAndIsCached()
    ' The cache is shared and static, so it is cleared first; the count of 1 checked below then
    ' depends on this test only.
    OSM.Geocoding.ClearCache()
    Dim lc_Url As String = Nothing
    ' lc_Url is passed ByRef and receives the URL that was actually requested.
    Dim lc_Xml As String = OSM.Geocoding.ReverseGeocodingXML(49.1951, 16.6079, OSM.Geocoding.Zoom(False), lc_Url)
    Assert.StartsWith(StandInsUrl & "nominatim/reverse?", lc_Url)
    Assert.Contains(">9 náměstí Svobody, Brno, Česko</result>", lc_Xml)
    ' The repeated call returns the same XML, and the cache still holds one entry, so it was
    ' served from the cache.
    Assert.Equal(lc_Xml, OSM.Geocoding.ReverseGeocodingXML(49.1951, 16.6079, OSM.Geocoding.Zoom(False)))
    Assert.Equal("1", OSM.Geocoding.CacheSizeDescr(False))
  End Sub

  <Fact>
  Public Sub J6_BingMapsAddressAndCountry()
    Dim lc_Address As String = Nothing
    Dim lc_Country As String = Nothing
    ' PointF carries longitude as X and latitude as Y.
    BM.Geocoding.ReverseGeocoding(StandInsUrl & "GeocodeService.svc", "key", New PointF(14.2863F, 48.306F), lc_Address, lc_Country)
    Assert.Equal("Linz, Hauptplatz 1", lc_Address)
    Assert.Equal("Österreich", lc_Country)
    ' No result, and a service that fails: both give the unknown address instead of throwing or waiting forever.
    BM.Geocoding.ReverseGeocoding(StandInsUrl & "GeocodeService.svc", "key", New PointF(0, 0), lc_Address, lc_Country)
    Assert.Equal(BM.Geocoding.UnknownAddress, lc_Address)
    BM.Geocoding.ReverseGeocoding(StandInsUrl & "Missing.svc", "key", New PointF(14.2863F, 48.306F), lc_Address, lc_Country)
    Assert.Equal({BM.Geocoding.UnknownAddress, BM.Geocoding.UnknownCountry}, {lc_Address, lc_Country})
  End Sub

  <Fact>
  Public Sub J7_CountriesFromRasterMaps()
    Dim lo_Maps As New CCountryByXY_PNG(MapFolder())
    Dim ln_X1, ln_Y1, ln_X2, ln_Y2 As Single
    ' Both maps hold the point; the lower priority number answers.
    Assert.Equal("AT", lo_Maps.CountryByXY(10.5F, 40.5F, ln_X1, ln_Y1, ln_X2, ln_Y2))
    ' The ByRef outputs give the bounds of the answering pixel. X 10.5 falls in column 0 (10..11),
    ' and Y 40.5 in the bottom row (40..41).
    Assert.Equal({10.0F, 40.0F, 11.0F, 41.0F}, {ln_X1, ln_Y1, ln_X2, ln_Y2})
    ' (10.5, 41.5) is the top row, column 0, which gives CZ.
    Assert.Equal("CZ", lo_Maps.CountryByXY(10.5F, 41.5F))
    Assert.Equal(CCountryByXY.NoCountry, lo_Maps.CountryByXY(11.5F, 41.5F))
    ' The coarse map also covers these two points, yet Nothing comes back, so the fine map's
    ' answer is not replaced by the coarse one.
    Assert.Null(lo_Maps.CountryByXY(12.5F, 41.5F))
    Assert.Null(lo_Maps.CountryByXY(13.5F, 41.5F))
    ' The list overload answers point by point in order. (15, 45) lies only in the coarse map, and
    ' (30, 30) lies in neither.
    Assert.Equal({"AT", Nothing}, lo_Maps.CountryByXY(New List(Of PointF) From {New PointF(15, 45), New PointF(30, 30)}))
  End Sub

  <Fact>
  Public Sub J8_CountriesFromTheWebServiceInBatches()
    Dim lo_WS As New CCountryByXY_WS(StandInsUrl & "CountryByXY.svc")
    Dim ln_X1, ln_Y1, ln_X2, ln_Y2 As Single
    Assert.Equal("CZ", lo_WS.CountryByXY(16.6378F, 48.8056F))
    Assert.Equal("AT", lo_WS.CountryByXY(16.6333F, 48.6667F, ln_X1, ln_Y1, ln_X2, ln_Y2))
    ' The service returns a bounding box for the country, not a one-degree cell.
    Assert.Equal({9.53F, 46.37F, 17.16F, 49.02F}, {ln_X1, ln_Y1, ln_X2, ln_Y2})
    Dim lo_Points As New List(Of PointF)
    Dim lo_Expected As New List(Of String)
    ' 0 To 900 makes 901 points cycling CZ, AT and (0,0). Unlike a point outside the raster maps,
    ' (0,0) yields NoCountry here.
    For ln_I As Integer = 0 To 900
      lo_Points.Add(If(ln_I Mod 3 = 0, New PointF(16.6378F, 48.8056F), If(ln_I Mod 3 = 1, New PointF(16.6333F, 48.6667F), New PointF(0, 0))))
      lo_Expected.Add({"CZ", "AT", CCountryByXY.NoCountry}(ln_I Mod 3))
    Next ln_I
    ' Count and order of the answers must match the input, however the call splits the list.
    Assert.Equal(lo_Expected, lo_WS.CountryByXY(lo_Points))
  End Sub
End Class
