' Reverse-geocodes coordinates by filling a Nominatim URL template, downloading the XML once per
' coordinate/zoom key and caching it in memory for the rest of the session. The URL template,
' language, ID and call counter are read from the registry on first use and kept in module-level
' state. The template is re-fetched from a web service when it is missing, after 50 counted calls,
' or a day after the last refresh. Zoom supplies the default zoom and a swapped "second chance"
' zoom, and downloads made at that second zoom are counted separately.
Imports Microsoft.Win32

Namespace OSM
    Module Geocoding
        Private _Zoom As Int32 = 0
        ''' <summary>
        ''' Maps a "lat#lon#zoom" key to the downloaded XML; it is only added to and cleared, so it
        ''' grows for the whole session.
        ''' </summary>
        Private _CACHE As New Dictionary(Of String, String)
        ''' <summary>
        ''' Counts cache entries downloaded at the second-chance zoom, for the detailed size
        ''' description.
        ''' </summary>
        Private _CACHE_2ND As Int32 = 0
        Private _NominatimInit As Boolean = True
        Private _NominatimLng As String = "???"
        Private _NominatimCId As Int32 = 0
        Private _NominatimUrl As String = Nothing
        ''' <summary>
        ''' Stays at the default date when no usable timestamp is stored, which is earlier than now
        ''' and so forces a refresh.
        ''' </summary>
        Private _NominatimUrlNextWebRefresh As DateTime = Nothing
        Public _NominatimCalls As Int32 = 0

        Public Function CacheSizeDescr(ByVal fl_Details As Boolean) As String
            If fl_Details Then
                Return String.Format("{0} ({1}*2nd)", _CACHE.Count, _CACHE_2ND)
            End If
            Return String.Format("{0}", _CACHE.Count)
        End Function

        Public Sub ClearCache()
            _CACHE.Clear()
        End Sub

        Public Function ReverseGeocodingXML( _
            ByVal fn_LatitudeDegrees As Double, _
            ByVal fn_LongitudeDegrees As Double, _
            ByVal fn_Zoom As Int32, _
            Optional ByRef fc_URL As String = "") _
            As String
            fc_URL = NominatimUrl()
            ' Replacing the comma keeps a dot decimal separator whatever the culture, e.g. 50.0875
            ' becomes "50.0875000".
            fc_URL = fc_URL.Replace("{latitude}", fn_LatitudeDegrees.ToString("F7").Replace(",", "."))
            fc_URL = fc_URL.Replace("{longitude}", fn_LongitudeDegrees.ToString("F7").Replace(",", "."))
            fc_URL = fc_URL.Replace("{zoom}", fn_Zoom.ToString)
            ' The key is formatted in the current culture without that replace, which stays
            ' consistent because keys are only compared within this process.
            Dim lc_CacheKey As String = CacheKey(fn_LatitudeDegrees, fn_LongitudeDegrees, fn_Zoom)
            Dim lc_Return As String = Nothing
            If _CACHE.TryGetValue(lc_CacheKey, lc_Return) Then
                ' NominatimUrl already counted this request, so a cache hit takes the count back
                ' and only real downloads add to the counter.
                _NominatimCalls -= 1
            Else
                My.Application.DoEvents()
                lc_Return = Tools.DownloadUnicodeTextFileFromWeb(fc_URL)
                _CACHE.Add(lc_CacheKey, lc_Return)
                ' With a stored zoom of 18, Zoom(True) is 15, so only a download at zoom 15 adds
                ' to the second-chance count.
                If fn_Zoom = Zoom(True) Then
                    _CACHE_2ND += 1
                End If
            End If
            Return lc_Return
        End Function

        Public Function Zoom(ByVal fl_SecondChance As Boolean) As Int32
            ' The registry is read once; a missing key or bad value falls back to 18.
            If _Zoom = 0 Then
                Try
                    Dim gc_SubKey As RegistryKey = _
                    Registry.CurrentUser.OpenSubKey("SOFTWARE\GpsPositions2Rides")
                    _Zoom = CInt(gc_SubKey.GetValue("OSM.zoom", 18))
                    gc_SubKey.Close()
                Catch
                    _Zoom = 18
                End Try
            End If
            ' Only 18 and 15 are swapped; any other stored zoom is returned unchanged even when a
            ' second chance is asked for.
            If fl_SecondChance Then
                If _Zoom = 18 Then
                    Return 15
                ElseIf _Zoom = 15 Then
                    Return 18
                End If
            End If
            Return _Zoom
        End Function

        Private Function CacheKey( _
            ByVal fn_LatitudeDegrees As Double, _
            ByVal fn_LongitudeDegrees As Double, _
            ByVal fn_Zoom As Int32) As String
            Return String.Format("{0:F7}#{1:F7}#{2}", fn_LatitudeDegrees, fn_LongitudeDegrees, fn_Zoom)
        End Function

        Private Function NominatimUrl() As String
            Dim gl_WebRefresh As Boolean = False
            If _NominatimInit Then
                _NominatimInit = False
                Try
                    Dim gc_SubKey As RegistryKey = _
                        Registry.CurrentUser.OpenSubKey("SOFTWARE\TELDALIN software\AUTOPLAN\Import")
                    _NominatimLng = CStr(gc_SubKey.GetValue("Geocoding.Lng", "???"))
                    _NominatimCId = CInt(gc_SubKey.GetValue("Geocoding.CId", 0))
                    _NominatimUrl = CStr(gc_SubKey.GetValue("Geocoding.Nominatim.Url", Nothing))
                    _NominatimCalls = CInt(gc_SubKey.GetValue("Geocoding.Nominatim.Calls", 0))
                    ' A stored refresh timestamp is parsed as day.month.year and moved one day
                    ' ahead; an absent or unparsable one leaves the default date.
                    If Not (gc_SubKey.GetValue("Geocoding.Nominatim.LastRefresh") Is Nothing OrElse _
                        Not DateTime.TryParseExact( _
                            CStr(gc_SubKey.GetValue("Geocoding.Nominatim.LastRefresh")), _
                            "dd.MM.yyyy HH:mm:ss", Nothing, Globalization.DateTimeStyles.None, _NominatimUrlNextWebRefresh)) Then
                        _NominatimUrlNextWebRefresh = _NominatimUrlNextWebRefresh.AddDays(1)
                    Else
                        _NominatimUrlNextWebRefresh = Nothing
                    End If
                    gc_SubKey.Close()
                Catch
                End Try
            End If
            ' Each of the three conditions is enough on its own, so the first call after start-up
            ' refreshes whenever no timestamp was stored.
            gl_WebRefresh = (_NominatimUrl Is Nothing OrElse _NominatimUrl = "") _
                OrElse _
                (_NominatimCalls >= 50) _
                OrElse _
                (DateTime.Now > _NominatimUrlNextWebRefresh)
            If gl_WebRefresh Then
                Try
                    ' The token is built from the arguments 1 and a date seven days ahead; the
                    ' current call count is sent along with the language and ID.
                    Dim gc_NominatimUrlToken As String = CAuthToken.Vytvor(1, DateTime.Now.AddDays(7))
                    Dim gc_WS As New AvailableServicesWS.AvailableServices
                    gc_WS.Proxy = MProxy.AktualniProxy
                    _NominatimUrl = gc_WS.Nominatim( _
                        gc_NominatimUrlToken, _
                        _NominatimLng, _NominatimCId, _NominatimCalls)
                    ' Counter and timestamp are reset and saved only after the service answers,
                    ' because any exception skips them and keeps the previous URL.
                    _NominatimCalls = 0
                    _NominatimUrlNextWebRefresh = DateTime.Now.AddDays(1)
                    Dim gc_SubKey As RegistryKey = _
                        Registry.CurrentUser.OpenSubKey("SOFTWARE\TELDALIN software\AUTOPLAN\Import", True)
                    gc_SubKey.SetValue("Geocoding.Nominatim.Url", _NominatimUrl)
                    gc_SubKey.SetValue("Geocoding.Nominatim.Calls", 0)
                    gc_SubKey.SetValue("Geocoding.Nominatim.LastRefresh", DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss"))
                    gc_SubKey.Close()
                Catch
                End Try
            End If
            If Not _NominatimUrl Is Nothing AndAlso _NominatimUrl <> "" Then
                'fall back scénář (kdyz si API muze-klic zmeni adresu)
            Else : _NominatimUrl = "http://open.mapquestapi.com/nominatim/v1/reverse?key=YOUR_MAPQUEST_KEY&format=xml&lat={latitude}&lon={longitude}&zoom={zoom}&addressdetails=1"
            End If
            ' Every request counts, cached or not, before ReverseGeocodingXML decides whether to
            ' download.
            _NominatimCalls += 1
            ' The counter is written back only at multiples of 5 (5, 10, …), so after a restart
            ' the stored value can be up to four calls short.
            If (_NominatimCalls Mod 5) = 0 Then
                Try
                    Dim gc_SubKey As RegistryKey = _
                        Registry.CurrentUser.OpenSubKey("SOFTWARE\TELDALIN software\AUTOPLAN\Import", True)
                    gc_SubKey.SetValue("Geocoding.Nominatim.Calls", _NominatimCalls)
                    gc_SubKey.Close()
                Catch
                End Try
            End If
            Return _NominatimUrl
        End Function
    End Module
End Namespace
