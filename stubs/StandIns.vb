' Stand-in for the servers that cannot be reached here: AvailableServices.asmx (hands out the
' Nominatim URL), Nominatim's reverse geocoding, the Bing Maps GeocodeService.svc and
' CountryByXY.svc. Answers come from places.csv and countries.csv beside the exe; any AuthToken
' or Bing Maps key is taken.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

Public Module StandIns
  Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
  Private ReadOnly SoapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
  Private ReadOnly IxNs As XNamespace = "http://www.ixrozo.cz/"
  Private ReadOnly GcNs As XNamespace = "http://dev.virtualearth.net/webservices/v1/geocode/contracts"
  Private ReadOnly GNs As XNamespace = "http://dev.virtualearth.net/webservices/v1/geocode"
  Private ReadOnly CNs As XNamespace = "http://dev.virtualearth.net/webservices/v1/common"
  ' places: latitude;longitude;house number;road;locality;country;country code
  Private Places As String()()
  ' countries: code;x1;y1;x2;y2 with x = longitude, y = latitude; the first match wins
  Private Countries As String()()
  Private Port As Integer

  Sub Main(args As String())
    Port = If(args.Length > 0, CInt(args(0)), 8765)
    Places = Load("places.csv")
    Countries = Load("countries.csv")
    Dim l As New HttpListener
    l.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", Port))
    l.Start()
    Console.WriteLine("listening on http://127.0.0.1:{0}/", Port)
    Do
      Dim c As HttpListenerContext = l.GetContext()
      Try
        Handle(c)
      Catch ex As Exception
        Reply(c, 500, ex.ToString(), "text/plain; charset=utf-8")
      End Try
    Loop
  End Sub

  Private Function Load(name As String) As String()()
    Return File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Encoding.UTF8).
      Skip(1).Where(Function(s) s.Trim() <> "").Select(Function(s) s.Split(";"c)).ToArray()
  End Function

  Private Function D(s As String) As Double
    Return Double.Parse(s, Inv)
  End Function

  ' Haversine distance in km between a point and a place.
  Private Function Km(lat As Double, lon As Double, p As String()) As Double
    Dim r As Double = Math.PI / 180
    Dim a As Double = Math.Sin((D(p(0)) - lat) * r / 2) ^ 2 +
      Math.Cos(lat * r) * Math.Cos(D(p(0)) * r) * Math.Sin((D(p(1)) - lon) * r / 2) ^ 2
    Return 2 * 6371 * Math.Asin(Math.Sqrt(a))
  End Function

  Private Function Country(x As Double, y As Double) As String()
    Return If(Countries.FirstOrDefault(Function(c) x >= D(c(1)) AndAlso y >= D(c(2)) AndAlso x <= D(c(3)) AndAlso y <= D(c(4))),
              {"-", "0", "0", "0", "0"})
  End Function

  ' Text of the first descendant with this local name, whatever its namespace.
  Private Function V(e As XElement, name As String) As String
    Return e.Descendants().First(Function(x) x.Name.LocalName = name).Value
  End Function

  Private Sub Handle(c As HttpListenerContext)
    Dim p As String = c.Request.Url.AbsolutePath.ToLowerInvariant()
    If p = "/nominatim/reverse" Then
      Dim q = c.Request.QueryString
      ' The format and addressdetails parameters are ignored and the answer is always XML with
      ' address parts, whereas real Nominatim also serves other formats such as JSON.
      Reply(c, 200, Nominatim(D(q("lat")), D(q("lon")), CInt(q("zoom"))).ToString(SaveOptions.DisableFormatting), "text/xml; charset=utf-8")
      Return
    End If
    If c.Request.HttpMethod <> "POST" Then
      Reply(c, 404, "not found", "text/plain")
      Return
    End If
    Dim op As XElement = XDocument.Load(c.Request.InputStream).Root.Element(SoapNs + "Body").Elements().First()
    Dim res As XElement
    Select Case p & "#" & op.Name.LocalName
      Case "/availableservices.asmx#Nominatim"
        res = New XElement(IxNs + "NominatimResponse", New XElement(IxNs + "NominatimResult",
          String.Format("http://127.0.0.1:{0}/nominatim/reverse?format=xml&lat={{latitude}}&lon={{longitude}}&zoom={{zoom}}&addressdetails=1", Port)))
      Case "/geocodeservice.svc#ReverseGeocode"
        Dim lat As Double = D(V(op, "Latitude")), lon As Double = D(V(op, "Longitude"))
        res = New XElement(GcNs + "ReverseGeocodeResponse", New XElement(GcNs + "ReverseGeocodeResult", New XElement(GNs + "Results",
          From pl In Places Let k = Km(lat, lon, pl) Where k <= 5 Order By k
          Select New XElement(GNs + "GeocodeResult",
            New XElement(GNs + "Address", New XElement(CNs + "AddressLine", pl(2) & " " & pl(3)),
              New XElement(CNs + "CountryRegion", pl(5)), New XElement(CNs + "Locality", pl(4))),
            New XElement(GNs + "Confidence", If(k < 0.2, "High", If(k < 1, "Medium", "Low")))))))
      Case "/countrybyxy.svc#SinglePoint"
        res = New XElement(IxNs + "SinglePointResponse", New XElement(IxNs + "SinglePointResult", Country(D(V(op, "x")), D(V(op, "y")))(0)))
      Case "/countrybyxy.svc#SinglePointDetails"
        Dim a As String() = Country(D(V(op, "x")), D(V(op, "y")))
        res = New XElement(IxNs + "SinglePointDetailsResponse", New XElement(IxNs + "SinglePointDetailsResult",
          New XElement(IxNs + "Country", a(0)), New XElement(IxNs + "ConstArea", New XElement(IxNs + "X1", a(1)),
            New XElement(IxNs + "Y1", a(2)), New XElement(IxNs + "X2", a(3)), New XElement(IxNs + "Y2", a(4)))))
      Case "/countrybyxy.svc#MultiPoint"
        res = New XElement(IxNs + "MultiPointResponse", New XElement(IxNs + "MultiPointResult",
          From pt In op.Elements().First(Function(x) x.Name.LocalName = "ps").Elements()
          Select New XElement(IxNs + "string", Country(D(V(pt, "x")), D(V(pt, "y")))(0))))
      Case Else
        Reply(c, 404, "not found", "text/plain")
        Return
    End Select
    Reply(c, 200, New XElement(SoapNs + "Envelope", New XElement(SoapNs + "Body", res)).ToString(SaveOptions.DisableFormatting), "text/xml; charset=utf-8")
  End Sub

  ' Nominatim's reverse answer: the nearest place within the radius that the zoom sets.
  Private Function Nominatim(lat As Double, lon As Double, zoom As Integer) As XElement
    ' Here the zoom only sets a search radius of 0.2, 2 or 20 km, and the nearest place in that
    ' radius is returned. Real Nominatim instead uses the zoom to choose how detailed the returned
    ' address is.
    Dim r As Double = If(zoom >= 18, 0.2, If(zoom >= 15, 2, 20))
    Dim pl As String() = Places.Where(Function(x) Km(lat, lon, x) <= r).OrderBy(Function(x) Km(lat, lon, x)).FirstOrDefault()
    If pl Is Nothing Then Return New XElement("reversegeocode", New XElement("error", "Unable to geocode"))
    ' The result element carries only lat and lon, without the place_id, osm_type, osm_id and
    ' boundingbox attributes that real Nominatim adds.
    Return New XElement("reversegeocode",
      New XElement("result", New XAttribute("lat", pl(0)), New XAttribute("lon", pl(1)), String.Format("{0} {1}, {2}, {3}", pl(2), pl(3), pl(4), pl(5))),
      New XElement("addressparts", New XElement("house_number", pl(2)), New XElement("road", pl(3)),
        New XElement("city", pl(4)), New XElement("country", pl(5)), New XElement("country_code", pl(6))))
  End Function

  Private Sub Reply(c As HttpListenerContext, status As Integer, text As String, type As String)
    Dim b As Byte() = Encoding.UTF8.GetBytes(If(type.StartsWith("text/xml"), "<?xml version=""1.0"" encoding=""utf-8""?>", "") & text)
    c.Response.StatusCode = status
    c.Response.ContentType = type
    c.Response.ContentLength64 = b.Length
    c.Response.OutputStream.Write(b, 0, b.Length)
    c.Response.Close()
  End Sub
End Module
