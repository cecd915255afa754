' Turns a longitude/latitude point into an address and a country by calling a SOAP geocode
' service, and keeps each answer in a cache keyed by service, licence key and rounded coordinates.
' ReverseGeocodingAsync answers a cache hit straight away through the callback. On a miss it
' records a request GUID in _InProgress and starts an asynchronous call, passing its state in a
' user-state array. The completion handler parses the reply, caches answers that have results,
' runs the callback, drops the GUID and records timings. WaitForCompletition polls until the given
' GUIDs leave _InProgress, and ReverseGeocoding uses it to block and then read the cache.
Imports GpsPositions2Rides.BM
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Threading


Namespace BM

Module Geocoding

  Public Const UnknownAddress As String = "???"
  Public Const UnknownCountry As String = "???"

  Private _Init As Boolean = False
  Private _CACHE As New Dictionary(Of String, String())
  ''' <summary>
  ''' Counts cache hits; ClearCache resets the timings but leaves this count as it is.
  ''' </summary>
  Private _CACHE_2ND As Integer = 0
  ''' <summary>
  ''' Keys are request GUIDs and the values are unused, so a key's presence alone means the request
  ''' has not completed yet.
  ''' </summary>
  Private _InProgress As New Dictionary(Of String, Object)
  ''' <summary>
  ''' Both timings stay at -1 until the first request completes, and are measured from sending the
  ''' request to the end of the completion handler.
  ''' </summary>
  Private _LastTimeMs As Integer = -1
  Private _WorstTimeMs As Integer = -1

  ''' <summary>
  ''' Splits a leading house number, so "12 Main St" gives "12" and "Main St", later reordered to
  ''' "Main St 12".
  ''' </summary>
  Private StreetHouseNrRegEx As New Regex("^(\d+)\s+(.*)$")
  ''' <summary>
  ''' Matches bare road numbers such as "A1" or "D8": optional capitals followed only by digits.
  ''' </summary>
  Private StreetRoadRegEx As New Regex("^[A-Z]*(\d+)$")
  ''' <summary>
  ''' The greedy first group makes each match remove the last " &amp; street" or "street &amp;", so
  ''' the caller loops until none are left.
  ''' </summary>
  Private StreetUnknownRegEx As New Regex("^(.*)( & street|street &)(.*)$")

  Public Function CacheSizeDescr(ByVal fl_Details As Boolean) As String
    SyncLock _CACHE
      If fl_Details Then
        Return String.Format("{0} ({1}*2nd, last={2} ms worst={3} ms)", _CACHE.Count, _CACHE_2ND, _LastTimeMs, _WorstTimeMs)
      Else
        Return String.Format("{0}", _CACHE.Count)
      End If
    End SyncLock
  End Function

  Public Sub ClearCache()
    SyncLock _CACHE
      _CACHE.Clear()
      _LastTimeMs = -1
      _WorstTimeMs = -1
    End SyncLock
  End Sub

  Public Delegate Sub ReverseGeocodingCallback(ByVal fo_Context As Object, ByVal fo_Point As System.Drawing.PointF, _
                                               ByRef fc_Address As String, ByRef fc_Country As String)

  Dim _GeoCodeService As GeocodeService = Nothing

  Public Function ReverseGeocodingAsync(ByVal fc_ServiceUrl As String, ByVal fc_LicenceKey As String, ByVal fo_Point As System.Drawing.PointF, _
                                        ByVal fo_Callback As ReverseGeocodingCallback, ByVal fo_Context As Object, _
                                        ByVal fl_WaitForCompletition As Boolean) As String
    Init()

    ' Pumps pending window messages, which lets queued completion events from earlier requests run
    ' before the cache is checked.
    My.Application.DoEvents()

    Dim lc_RequestGuid As String = System.Guid.NewGuid().ToString()

    Dim lc_Key As String = CacheKey(fc_ServiceUrl, fc_LicenceKey, fo_Point)
    Dim lt_Value() As String = Nothing

    Dim lo_Found As Boolean
    SyncLock _CACHE
      lo_Found = _CACHE.TryGetValue(lc_Key, lt_Value)
      If lo_Found Then _CACHE_2ND += 1
    End SyncLock
    If lo_Found Then
      ' On a hit the callback runs before this function returns, and the GUID never enters
      ' _InProgress, so waiting on it ends at once.
      If fo_Callback IsNot Nothing Then fo_Callback.Invoke(fo_Context, fo_Point, lt_Value(0), lt_Value(1))
    Else
      Dim lo_ReverseGeocodeRequest As New ReverseGeocodeRequest

      lo_ReverseGeocodeRequest.Credentials = New Credentials()
      lo_ReverseGeocodeRequest.Credentials.ApplicationId = fc_LicenceKey
      lo_ReverseGeocodeRequest.Location = New Location()
      ' PointF carries latitude in Y and longitude in X.
      lo_ReverseGeocodeRequest.Location.Latitude = fo_Point.Y
      lo_ReverseGeocodeRequest.Location.LatitudeSpecified = True
      lo_ReverseGeocodeRequest.Location.Longitude = fo_Point.X
      lo_ReverseGeocodeRequest.Location.LongitudeSpecified = True

      ' The GUID must be recorded before the call starts, so that a waiter cannot miss it and the
      ' handler's Remove has an entry to clear.
      _InProgress(lc_RequestGuid) = Nothing 'just mark it is in progress

      ' The order of this user-state array must match the indexes that
      ' GeocodeService_ReverseGeocodeCompleted reads.
      GetGeoCodeService(fc_ServiceUrl).ReverseGeocodeAsync(lo_ReverseGeocodeRequest, New Object() {lc_RequestGuid, lc_Key, _
        fo_Callback, fo_Context, fo_Point, Now()})

      If fl_WaitForCompletition Then WaitForCompletition(New String() {lc_RequestGuid})
    End If
    Return lc_RequestGuid
  End Function

  Public Sub WaitForCompletition(ByVal fo_RequestGuids As IEnumerable(Of String))
    ' Each round sleeps 10 ms and restarts the check if any GUID is still pending; an empty
    ' collection ends after one round.
    Do While True
      My.Application.DoEvents()
      Thread.Sleep(10)
      For Each lc_RequestGuid In fo_RequestGuids
        If _InProgress.ContainsKey(lc_RequestGuid) Then
          Continue Do
        End If
      Next
      Exit Do
    Loop
  End Sub

  ''' <summary>
  ''' Blocks until the answer arrives, then reads it from the cache filled by the completion
  ''' handler. An answer that was not cached (no result, or a failed request) gives "???".
  ''' </summary>
  Public Sub ReverseGeocoding(ByVal fc_ServiceUrl As String, ByVal fc_LicenceKey As String, ByVal fo_Point As System.Drawing.PointF, _
                              ByRef fc_Address As String, ByRef fc_Country As String)
    ' Waiting makes the handler run, and cache the answer if there is one, before the cache lookup
    ' below.
    ReverseGeocodingAsync(fc_ServiceUrl, fc_LicenceKey, fo_Point, Nothing, Nothing, True)
    Dim lc_Key As String = CacheKey(fc_ServiceUrl, fc_LicenceKey, fo_Point)
    Dim lt_Adr() As String = Nothing
    If Not _CACHE.TryGetValue(lc_Key, lt_Adr) Then lt_Adr = New String() {UnknownAddress, UnknownCountry}
    fc_Address = lt_Adr(0)
    fc_Country = lt_Adr(1)
  End Sub

  Private Sub Init()
    If _Init Then Exit Sub
    ' Makes HTTP POSTs send their body without first waiting for a "100 Continue" reply.
    Net.ServicePointManager.Expect100Continue = False
    _Init = True
  End Sub

  Private Function CacheKey(ByVal fc_ServiceUrl As String, ByVal fc_LicenceKey As String, ByVal fo_Point As System.Drawing.PointF) As String
    ' Coordinates are rounded to five decimals, so X=14.123456 gives "14.12346", and nearby points
    ' share one cache entry.
    Return String.Format("{0}#{1}#{2:F5}#{3:F5}", fc_ServiceUrl.GetHashCode(), fc_LicenceKey.GetHashCode(), fo_Point.X, fo_Point.Y)
  End Function

  Private Function ParseResponse(ByVal fo_Resp As GeocodeResponse, ByRef fc_Address As String, ByRef fc_Country As String) As Boolean
    ' Returning False here keeps empty answers out of the cache.
    If fo_Resp.Results.Length = 0 Then
      fc_Address = UnknownAddress
      fc_Country = UnknownCountry
      Return False
    End If

    ' Starts at Low and takes the numeric minimum over all results; the filter below keeps only
    ' results at that minimum.
    Dim lo_LeastConfidence As Confidence = Confidence.Low
    For I As Integer = 0 To fo_Resp.Results.Length - 1
      lo_LeastConfidence = CType(Math.Min(CType(lo_LeastConfidence, Integer), CType(fo_Resp.Results(I).Confidence, Integer)), Confidence)
    Next
    fc_Address = ""
    fc_Country = ""
    For I As Integer = 0 To fo_Resp.Results.Length - 1
      If fo_Resp.Results(I).Confidence <= lo_LeastConfidence Then
        Dim lo_Match As Match
        Dim lc_Address As String = ""
        Dim lc_AddressLine As String = fo_Resp.Results(I).Address.AddressLine.Trim()
        Dim lc_Locality As String = fo_Resp.Results(I).Address.Locality.Trim()
        Dim lc_Country As String = fo_Resp.Results(I).Address.CountryRegion.Trim()
        ' Only for non-UK results: "street" placeholders are removed, and an address line left as
        ' just "street" is emptied.
        If lc_Country <> "United Kingdom" Then
          lo_Match = StreetUnknownRegEx.Match(lc_AddressLine)
          Do While lo_Match.Success
            lc_AddressLine = String.Format("{0}{1}", lo_Match.Groups(1), lo_Match.Groups(3))
            lo_Match = StreetUnknownRegEx.Match(lc_AddressLine)
          Loop
          If lc_AddressLine = "street" Then
            lc_AddressLine = ""
          End If
        End If

        lo_Match = StreetHouseNrRegEx.Match(lc_AddressLine)
        If lo_Match.Success Then
          lc_AddressLine = String.Format("{0} {1}", lo_Match.Groups(2), lo_Match.Groups(1))
        Else
          lo_Match = StreetRoadRegEx.Match(lc_AddressLine)
          If lo_Match.Success Then
            lc_AddressLine = ""
          End If
        End If
        ' For example, locality "Praha" and line "Main St 12" give "Praha, Main St 12", while a
        ' line that already starts with the locality is kept as it is.
        If lc_AddressLine.StartsWith(lc_Locality) Then
          lc_Address = lc_AddressLine
        ElseIf lc_AddressLine = lc_Locality Or lc_AddressLine = "" Then
          lc_Address = lc_Locality
        Else
          lc_Address = String.Format("{0}, {1}", lc_Locality, lc_AddressLine)
        End If
        ' The longest address wins, and on equal lengths the earlier result is kept.
        If lc_Address.Length > fc_Address.Length Then
          fc_Address = lc_Address
          fc_Country = lc_Country
        End If
      End If
    Next
    Return True
  End Function

  Private Function GetGeoCodeService(ByVal fc_ServiceUrl As String) As GeocodeService
    ' A new client, with its own completion handler, is created only when the URL differs from the
    ' current one.
    If (_GeoCodeService Is Nothing) OrElse (_GeoCodeService.Url <> fc_ServiceUrl) Then
      _GeoCodeService = New GeocodeService()
      _GeoCodeService.Url = fc_ServiceUrl
      _GeoCodeService.Proxy = MProxy.AktualniProxy()
      AddHandler _GeoCodeService.ReverseGeocodeCompleted, AddressOf GeocodeService_ReverseGeocodeCompleted
    End If
    Return _GeoCodeService
  End Function

  Sub GeocodeService_ReverseGeocodeCompleted(ByVal sender As Object, ByVal e As GpsPositions2Rides.BM.ReverseGeocodeCompletedEventArgs)
    ' Unpacks the user-state array in the order ReverseGeocodingAsync built it.
    Dim lo_Args() As Object = DirectCast(e.UserState, Object())
    Dim lc_RequestGuid As String = CStr(lo_Args(0))
    Dim lc_Key As String = CStr(lo_Args(1))
    Dim lo_Callback As ReverseGeocodingCallback = DirectCast(lo_Args(2), ReverseGeocodingCallback)
    Dim lo_Context As Object = lo_Args(3)
    Dim lo_Point As PointF = DirectCast(lo_Args(4), PointF)
    Dim lo_DT As DateTime = CDate(lo_Args(5))

    ' A failed or cancelled request has no Result to read; like an empty answer it gives "???"
    ' and is not cached, and the request still leaves the in-progress set.
    Dim lt_Adr() As String = {UnknownAddress, UnknownCountry}
    If e.Error Is Nothing AndAlso Not e.Cancelled AndAlso ParseResponse(e.Result, lt_Adr(0), lt_Adr(1)) Then
      SyncLock (_CACHE)
        _CACHE(lc_Key) = lt_Adr
      End SyncLock
    End If
    ' The callback still runs on failure or on an empty answer, receiving "???" for both values.
    If lo_Callback IsNot Nothing Then lo_Callback.Invoke(lo_Context, lo_Point, lt_Adr(0), lt_Adr(1))
    ' Removing the GUID after the callback means waiters resume only once the callback has
    ' finished.
    _InProgress.Remove(lc_RequestGuid)
    ' Elapsed time is measured from the Now() value stored when the request was sent.
    Dim lo_TimeSpan As TimeSpan = Now() - lo_DT
    _LastTimeMs = CInt(lo_TimeSpan.TotalMilliseconds)
    _WorstTimeMs = Math.Max(_LastTimeMs, _WorstTimeMs)
  End Sub
End Module
End Namespace
