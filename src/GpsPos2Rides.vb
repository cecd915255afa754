Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' The conversion: reads the config and the source file, splits the positions into rides, finds
''' their addresses, countries and distance, and writes the result file.
''' </summary>
Module GpsPos2Rides

  ''' <summary>
  ''' Used both to parse source times and to write result times, so the result file uses the same
  ''' format as the source. Day and month take two digits, and hours use the 24-hour clock.
  ''' </summary>
  Private Const _TimeFormat As String = "dd.MM.yyyy HH:mm:ss"

  ''' <summary>
  ''' Handed to the geocoder's CacheSizeDescr for the progress label.
  ''' </summary>
  Public CacheSizeDetails As Boolean = True

  ''' <summary>
  ''' Filled only by ReadConfig. BMUrl and BMKey are set only when Geocoding is "BM".
  ''' </summary>
  Public Class Config
    Public Geocoding As String
    Public BMUrl As String
    Public BMKey As String
    Public Countries As CCountryByXY
    ''' <summary>
    ''' A gap between positions longer than this many minutes starts a new ride.
    ''' </summary>
    Public StopMinutes As Double
  End Class

  Public Class Position
    Public Time As Date
    Public Latitude As Double
    Public Longitude As Double
  End Class

  Public Class Ride
    ''' <summary>
    ''' SplitRides adds a position to every ride as soon as it creates it, so no ride is empty;
    ''' EndOf relies on this.
    ''' </summary>
    Public Positions As New List(Of Position)
    ''' <summary>
    ''' The start's address at 0, the end's at 1.
    ''' </summary>
    Public Addresses(1) As String
    ''' <summary>
    ''' Distinct country codes in the order first met along the ride, joined with commas.
    ''' </summary>
    Public Countries As String
    Public Km As Double
  End Class

  ''' <summary>
  ''' One Key=Value a line, keys without regard to case, blank lines skipped.
  ''' </summary>
  Public Function ReadConfig(ByVal fc_Path As String) As Config
    ' Keys are matched without regard to case. A key repeated on a later line overwrites the
    ' earlier value.
    Dim lo_Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Dim lt_Lines() As String = File.ReadAllLines(fc_Path, Encoding.UTF8)
    For ln_I As Integer = 0 To lt_Lines.Length - 1
      If lt_Lines(ln_I).Trim = "" Then Continue For
      ' Only the first '=' splits the line, so a value may contain '=': "Key=a=b" gives key "Key"
      ' and value "a=b".
      Dim ln_Eq As Integer = lt_Lines(ln_I).IndexOf("="c)
      If ln_Eq < 0 Then
        Throw New FormatException(String.Format("{0}, line {1}: Key=Value expected.", fc_Path, ln_I + 1))
      End If
      lo_Values(lt_Lines(ln_I).Substring(0, ln_Eq).Trim) = lt_Lines(ln_I).Substring(ln_Eq + 1).Trim
    Next ln_I
    Dim lo_Config As New Config
    lo_Config.Geocoding = ConfigValue(lo_Values, "Geocoding")
    ' The key lookup ignores case but this value comparison does not, so "Geocoding=bm" is
    ' rejected.
    If lo_Config.Geocoding = "BM" Then
      lo_Config.BMUrl = ConfigValue(lo_Values, "BM.Url")
      lo_Config.BMKey = ConfigValue(lo_Values, "BM.Key")
    ElseIf lo_Config.Geocoding <> "OSM" Then
      Throw New FormatException(String.Format("Geocoding={0}: OSM or BM expected.", lo_Config.Geocoding))
    End If
    Dim lc_CountryByXY As String = ConfigValue(lo_Values, "CountryByXY")
    If lc_CountryByXY.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse _
       lc_CountryByXY.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
      lo_Config.Countries = New CCountryByXY_WS(lc_CountryByXY)
    Else
      lo_Config.Countries = New CCountryByXY_PNG(lc_CountryByXY)
    End If
    lo_Config.StopMinutes = Tools.TextToDouble(ConfigValue(lo_Values, "StopMinutes"))
    Return lo_Config
  End Function

  Private Function ConfigValue(ByVal fo_Values As Dictionary(Of String, String), ByVal fc_Key As String) As String
    Dim lc_Value As String = Nothing
    ' A missing key throws, but a key present with an empty value returns "".
    If Not fo_Values.TryGetValue(fc_Key, lc_Value) Then
      Throw New KeyNotFoundException(String.Format("The config has no {0}=.", fc_Key))
    End If
    Return lc_Value
  End Function

  ''' <summary>
  ''' One position a line, "dd.MM.yyyy HH:mm:ss;latitude;longitude", blank lines skipped.
  ''' </summary>
  Public Function ReadSource(ByVal fc_Path As String) As List(Of Position)
    Dim lo_Positions As New List(Of Position)
    Dim lt_Lines() As String = File.ReadAllLines(fc_Path, Encoding.UTF8)
    For ln_I As Integer = 0 To lt_Lines.Length - 1
      If lt_Lines(ln_I).Trim = "" Then Continue For
      Try
        ' Fields after the third are ignored. Fewer than three raise IndexOutOfRangeException,
        ' which the Catch below rewraps.
        Dim lt_Fields() As String = lt_Lines(ln_I).Split(";"c)
        Dim lo_P As New Position
        lo_P.Time = Date.ParseExact(lt_Fields(0).Trim, _TimeFormat, CultureInfo.InvariantCulture)
        lo_P.Latitude = Tools.TextToDouble(lt_Fields(1), fl_ThrowException:=True)
        lo_P.Longitude = Tools.TextToDouble(lt_Fields(2), fl_ThrowException:=True)
        lo_Positions.Add(lo_P)
      Catch ex As Exception
        ' Any failure on the line is rewrapped with the file name and the 1-based line number, and
        ' the original exception is kept as InnerException.
        Throw New FormatException(String.Format("{0}, line {1}: {2} expected.", fc_Path, ln_I + 1, _TimeFormat & ";latitude;longitude"), ex)
      End Try
    Next ln_I
    Return lo_Positions
  End Function

  ''' <summary>
  ''' A new ride starts where the time since the previous position is more than fn_StopMinutes.
  ''' </summary>
  Public Function SplitRides(ByVal fo_Positions As List(Of Position), ByVal fn_StopMinutes As Double) As List(Of Ride)
    Dim lo_Rides As New List(Of Ride)
    Dim lo_Ride As Ride = Nothing
    For Each lo_P As Position In fo_Positions
      ' The gap is measured from the ride's last position, not its start, and the test is strict.
      ' With StopMinutes 10 and times 08:00, 08:05 and 08:20, the 15-minute gap gives two rides,
      ' [08:00, 08:05] and [08:20]; a gap of exactly 10 does not split. The source is taken in
      ' file order, so an earlier time gives a negative gap and never splits.
      If lo_Ride Is Nothing OrElse (lo_P.Time - lo_Ride.Positions(lo_Ride.Positions.Count - 1).Time).TotalMinutes > fn_StopMinutes Then
        lo_Ride = New Ride
        lo_Rides.Add(lo_Ride)
      End If
      lo_Ride.Positions.Add(lo_P)
    Next lo_P
    Return lo_Rides
  End Function

  ''' <summary>
  ''' Splits the positions into rides and fills their addresses, countries and km. The bar runs
  ''' from 0 to the number of rides.
  ''' </summary>
  Public Function MakeRides(ByVal fo_Config As Config, ByVal fo_Positions As List(Of Position), _
                          ByVal fo_Pgb As ProgressBar, ByVal fo_Lbl As Label) As List(Of Ride)
    Dim lo_Rides As List(Of Ride) = SplitRides(fo_Positions, fo_Config.StopMinutes)
    Dim ll_BM As Boolean = (fo_Config.Geocoding = "BM")
    If ll_BM Then
      ' All the requests go out at once; the callback writes each address into its ride.
      Dim lo_Guids As New List(Of String)
      For Each lo_Ride As Ride In lo_Rides
        For ln_End As Integer = 0 To 1
          ' The context array carries the ride and the end index (0 for start, 1 for end), so
          ' BMAddressArrived knows which slot to fill. Each ride gets two requests.
          lo_Guids.Add(BM.Geocoding.ReverseGeocodingAsync(fo_Config.BMUrl, fo_Config.BMKey, PointOf(EndOf(lo_Ride, ln_End)), _
                                                          AddressOf BMAddressArrived, New Object() {lo_Ride, ln_End}, False))
        Next ln_End
      Next lo_Ride
      ' Every BM address is requested before the loop below starts, and this wait sits between
      ' them.
      BM.Geocoding.WaitForCompletition(lo_Guids)
    End If
    ' The bar's maximum is the ride count, and it moves by one for each ride.
    fo_Pgb.Maximum = lo_Rides.Count
    fo_Pgb.Value = 0
    For Each lo_Ride As Ride In lo_Rides
      If Not ll_BM Then
        ' In OSM mode, addresses are fetched one at a time, inside this loop.
        lo_Ride.Addresses(0) = OSMAddress(EndOf(lo_Ride, 0))
        lo_Ride.Addresses(1) = OSMAddress(EndOf(lo_Ride, 1))
      End If
      Dim lo_Points As New List(Of PointF)
      For Each lo_P As Position In lo_Ride.Positions
        lo_Points.Add(PointOf(lo_P))
      Next lo_P
      Dim lo_Countries As New List(Of String)
      ' One country comes back for each position, in position order. Nothing and NoCountry are
      ' dropped.
      For Each lc_Country As String In fo_Config.Countries.CountryByXY(lo_Points)
        If lc_Country IsNot Nothing AndAlso lc_Country <> CCountryByXY.NoCountry Then
          lc_Country = Tools.MPZ(lc_Country)
          ' Duplicates are checked after MPZ, so raw codes that MPZ maps to A, A, B, A give "A,B".
          If Not lo_Countries.Contains(lc_Country) Then lo_Countries.Add(lc_Country)
        End If
      Next lc_Country
      lo_Ride.Countries = String.Join(",", lo_Countries)
      Dim ln_Meters As Double = 0
      ' A ride with one position runs this loop zero times, so its Km is 0.
      For ln_I As Integer = 1 To lo_Ride.Positions.Count - 1
        ln_Meters += Tools.DistanceMeters(lo_Ride.Positions(ln_I - 1).Latitude, lo_Ride.Positions(ln_I - 1).Longitude, _
                                          lo_Ride.Positions(ln_I).Latitude, lo_Ride.Positions(ln_I).Longitude)
      Next ln_I
      lo_Ride.Km = ln_Meters / 1000
      fo_Pgb.Value += 1
      ' Shows the cache of whichever geocoder this run uses.
      fo_Lbl.Text = If(ll_BM, BM.Geocoding.CacheSizeDescr(CacheSizeDetails), OSM.Geocoding.CacheSizeDescr(CacheSizeDetails))
      ' The work runs on the UI thread, so this lets the window repaint the bar and label between
      ' rides.
      My.Application.DoEvents()
    Next lo_Ride
    Return lo_Rides
  End Function

  ''' <summary>
  ''' One ride a line: start time;end time;start address;end address;countries;km.
  ''' </summary>
  Public Sub WriteResult(ByVal fc_Path As String, ByVal fo_Rides As List(Of Ride))
    Dim lo_Lines As New List(Of String)
    For Each lo_Ride As Ride In fo_Rides
      lo_Lines.Add(String.Join(";", EndOf(lo_Ride, 0).Time.ToString(_TimeFormat, CultureInfo.InvariantCulture), _
                               EndOf(lo_Ride, 1).Time.ToString(_TimeFormat, CultureInfo.InvariantCulture), _
                               lo_Ride.Addresses(0), lo_Ride.Addresses(1), lo_Ride.Countries, _
                               lo_Ride.Km.ToString("F1", CultureInfo.InvariantCulture)))
    Next lo_Ride
    File.WriteAllLines(fc_Path, lo_Lines, Encoding.UTF8)
  End Sub

  Private Function EndOf(ByVal fo_Ride As Ride, ByVal fn_End As Integer) As Position
    ' End 0 is the first position and any other end is the last, so a one-position ride has the
    ' same start and end.
    Return fo_Ride.Positions(If(fn_End = 0, 0, fo_Ride.Positions.Count - 1))
  End Function

  Private Function PointOf(ByVal fo_P As Position) As PointF
    ' X is longitude and Y latitude, the order CCountryByXY expects. CSng narrows the values to
    ' Single precision.
    Return New PointF(CSng(fo_P.Longitude), CSng(fo_P.Latitude))
  End Function

  ''' <summary>
  ''' The text of Nominatim's result; where it has none, once more at the second-chance zoom.
  ''' </summary>
  Private Function OSMAddress(ByVal fo_P As Position) As String
    ' First tries the normal zoom, then once more with the zoom for the second chance.
    For Each ll_SecondChance As Boolean In {False, True}
      Dim lo_Xml As New Xml.XmlDocument
      lo_Xml.LoadXml(OSM.Geocoding.ReverseGeocodingXML(fo_P.Latitude, fo_P.Longitude, OSM.Geocoding.Zoom(ll_SecondChance)))
      ' Takes the first result element anywhere in the reply. A reply without one, such as an
      ' error reply, falls through to the next pass.
      Dim lo_Result As Xml.XmlNode = lo_Xml.SelectSingleNode("//result")
      If lo_Result IsNot Nothing Then Return lo_Result.InnerText
    Next ll_SecondChance
    ' After both passes fail, the placeholder comes from BM even in OSM mode, so both modes write
    ' the same text for an unknown address.
    Return BM.Geocoding.UnknownAddress
  End Function

  ''' <summary>
  ''' The signature must match the callback that BM.Geocoding.ReverseGeocodingAsync takes. The point
  ''' and the country are ignored here.
  ''' </summary>
  Private Sub BMAddressArrived(ByVal fo_Context As Object, ByVal fo_Point As PointF, ByRef fc_Address As String, ByRef fc_Country As String)
    Dim lo_Context() As Object = DirectCast(fo_Context, Object())
    ' Each request has its own (ride, end) pair, so no two callbacks write the same slot.
    DirectCast(lo_Context(0), Ride).Addresses(CInt(lo_Context(1))) = fc_Address
  End Sub

End Module
