' Serves satellite map tiles from the Google Map Tiles API or Esri World Imagery, downloading them
' in the background and keeping up to 400 results in a shared in-memory cache. GetTile checks the
' cache, marks a tile pending and starts Download. Download waits for a throttle slot, gets a URL
' from TileUrlAsync (a Google session token or an Esri token), fetches through FetchTileAsync,
' stores the result and raises TileArrived so callers ask again. Keys come from a local key file
' first, then a cached manifest that RefreshKeysAsync downloads, and a key Esri refuses leads to
' one forced refresh and retry. The cache, order queue, pending set, key state and Google session
' are shared and guarded by the single Gate lock.
Imports System.Net
Imports System.Net.Http.Headers
Imports System.Text.Json

''' <summary>
''' Fetches and caches satellite map tiles. The user can choose between two
''' providers (MapProvider):
'''
'''   Google – Google Map Tiles API. A 2dtiles URL works in two steps:
'''              createSession once, then every tile is
'''              /v1/2dtiles/{z}/{x}/{y}?session=...&amp;key=...
'''   Esri   – World Imagery (ArcGIS basemap), key-gated, capped at zoom
'''              level 19.
'''
''' Tiles the provider has no imagery for are cached as missing. Failed
''' downloads are not cached, so they are requested again later.
'''
''' The API keys are resolved at runtime. A local file,
''' %LocalAppData%\TalvaLin\MapKeys.json, wins and is reread whenever it
''' changes. Otherwise a key manifest is downloaded (at most once a day unless
''' forced) and cached in %LocalAppData%\TalvaLin. A rejected Esri key triggers
''' a forced manifest refresh on the next request.
''' </summary>
Public NotInheritable Class SatelliteTiles

    ' API keys are resolved at runtime from %LocalAppData%\TalvaLin\MapKeys.json
    ' (file wins) or a downloaded key manifest. The built-in fallbacks are empty.
    Private Const EsriKey As String = ""
    Private Const GoogleKey As String = ""
    Public Const EsriAttribution As String = "Powered by Esri  |  Esri, Maxar, Earthstar Geographics, and the GIS User Community"

    ''' <summary>
    ''' One client serves manifest, session, attribution and tile requests; the 20 second timeout
    ''' covers each of them, and the manifest download also cancels itself sooner through its own 8
    ''' second token.
    ''' </summary>
    Private Shared ReadOnly Http As New Net.Http.HttpClient() With {.Timeout = TimeSpan.FromSeconds(20)}
    ''' <summary>
    ''' Guards Cache, Order, Pending, the local key file state, the manifest fields, the rejected
    ''' Esri key and the Google session task.
    ''' </summary>
    Private Shared ReadOnly Gate As New Object()
    ''' <summary>
    ''' Keyed by provider as well as z/x/y, so the same tile from both providers is held separately;
    ''' it holds real images and missing markers, never failed downloads.
    ''' </summary>
    Private Shared ReadOnly Cache As New Dictionary(Of (MapProvider, Integer, Integer, Integer), TileEntry)
    ''' <summary>
    ''' Insertion order, used for eviction: the oldest stored tile leaves first, however often it
    ''' was read since.
    ''' </summary>
    Private Shared ReadOnly Order As New Queue(Of (MapProvider, Integer, Integer, Integer))
    ''' <summary>
    ''' Ids with a download in flight, so repeated GetTile calls during redraws start one download
    ''' per tile.
    ''' </summary>
    Private Shared ReadOnly Pending As New HashSet(Of (MapProvider, Integer, Integer, Integer))
    ''' <summary>
    ''' At most six tile fetches run at once; further downloads wait asynchronously for a slot.
    ''' </summary>
    Private Shared ReadOnly Throttle As New Threading.SemaphoreSlim(6)
    ''' <summary>
    ''' Missing markers count toward this limit as well as real images.
    ''' </summary>
    Private Const MaxCached As Integer = 400

    ''' <summary>
    ''' Raised after every finished download, failed ones included, with no arguments; listeners
    ''' find the result by calling GetTile again.
    ''' </summary>
    Public Shared Event TileArrived()

    ' Number of consecutive tile fetches that failed.
    Public Shared Property ConsecutiveFailures As Integer

    Private Sub New()
    End Sub

    Shared Sub New()
        Http.DefaultRequestHeaders.UserAgent.ParseAdd("TalvaLin/2.0")
    End Sub

    ' Local override: %LocalAppData%\TalvaLin\MapKeys.json. It is reread whenever
    ' its timestamp changes, so a replaced key takes effect without a restart.
    Private Shared localKeys As MapKeyFile
    ''' <summary>
    ''' Date.MinValue stands for "no file", so while the file is absent the first check changes
    ''' nothing and localKeys stays Nothing.
    ''' </summary>
    Private Shared localKeysStamp As Date = Date.MinValue

    ''' <summary>
    ''' Read without case-insensitive options, so the JSON property names must match these names
    ''' exactly.
    ''' </summary>
    Public Class MapKeyFile
        Public Property GoogleMapsKey As String = ""
        Public Property EsriKey As String = ""
    End Class

    Public Shared Function MapKeyFilePath() As String
        Return IO.Path.Combine(DataFolder(), "MapKeys.json")
    End Function

    Private Shared Function DataFolder() As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TalvaLin")
    End Function

    ''' <summary>
    ''' Rereads the file only when its last-write time differs from the remembered one; a deleted
    ''' file sets the stamp back to Date.MinValue and drops the keys. The stamp is stored before
    ''' parsing, so a file that fails to parse yields "" through the Catch and is not read again
    ''' until it changes.
    ''' </summary>
    Private Shared Function LocalKey(provider As MapProvider) As String
        Try
            SyncLock Gate
                Dim path = MapKeyFilePath()
                Dim stamp As Date = If(IO.File.Exists(path), IO.File.GetLastWriteTimeUtc(path), Date.MinValue)
                If stamp <> localKeysStamp Then
                    localKeysStamp = stamp
                    localKeys = If(stamp = Date.MinValue, Nothing, JsonSerializer.Deserialize(Of MapKeyFile)(IO.File.ReadAllText(path)))
                End If
                If localKeys Is Nothing Then Return ""
                Return CleanKey(If(provider = MapProvider.Google, localKeys.GoogleMapsKey, localKeys.EsriKey))
            End SyncLock
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns "" for anything unusable: after trimming the key must be 8 to 512 characters with no
    ''' inner whitespace or control characters. Example: " abc defgh " trims to "abc defgh", nine
    ''' characters, but the inner space rejects it.
    ''' </summary>
    Private Shared Function CleanKey(key As String) As String
        If key Is Nothing Then Return ""
        Dim cleaned = key.Trim()
        If cleaned.Length < 8 OrElse cleaned.Length > 512 Then Return ""
        For Each character In cleaned
            If Char.IsWhiteSpace(character) OrElse Char.IsControl(character) Then Return ""
        Next
        Return cleaned
    End Function

    ' The key for provider: the local override file first (if set), then the
    ' cached key manifest.
    Private Shared Function KeyFor(provider As MapProvider) As String
        ' LocalKey checks the file timestamp on every call, so an edited or removed key file is
        ' noticed on the next lookup.
        Dim local = LocalKey(provider)
        If local <> "" Then Return local
        Dim fromManifest = ManifestKey(provider)
        If fromManifest <> "" Then Return fromManifest
        Return If(provider = MapProvider.Google, GoogleKey, EsriKey)
    End Function

    Public Shared Function IsAvailable(provider As MapProvider) As Boolean
        ' A provider counts as available only with a non-blank key that is not the refused Esri
        ' key; supplying a different key string makes Esri available again without clearing
        ' anything.
        Return Not String.IsNullOrWhiteSpace(KeyFor(provider)) AndAlso Not IsKeyRejected(provider)
    End Function

    ''' <summary>
    ''' Raised by MarkEsriRejected only when the refused key differs from the one recorded before,
    ''' and outside the lock.
    ''' </summary>
    Public Shared Event EsriKeyRejected()

    Private Shared Function CachePath() As String
        Return IO.Path.Combine(DataFolder(), "MapKeysCache.json")
    End Function

    ''' <summary>
    ''' Shape of both the downloaded manifest and the cache file; FetchedUtc is always stamped
    ''' locally when a download is merged, never taken from the server reply.
    ''' </summary>
    Private Class KeyManifest
        <Text.Json.Serialization.JsonPropertyName("esri")>
        Public Property Esri As String = ""
        <Text.Json.Serialization.JsonPropertyName("google")>
        Public Property Google As String = ""
        <Text.Json.Serialization.JsonPropertyName("fetchedUtc")>
        Public Property FetchedUtc As Date = Date.MinValue
    End Class

    ' Keys are held remotely so they never ship with the application binary.
    ' This hosted manifest is the place to publish replacement keys.
    Public Const KeyManifestUrl As String = "https://mapkeys.example/mapkeys.json"
    ''' <summary>
    ''' When this environment variable is non-blank, its value replaces KeyManifestUrl for
    ''' downloads.
    ''' </summary>
    Private Const ManifestOverrideVariable As String = "TALVALIN_MAPKEYS_URL"
    ' Esri's imagery service; this variable points its tiles at another server of the same layout.
    Public Const EsriServiceUrl As String = "https://ibasemaps-api.arcgis.com/arcgis/rest/services/World_Imagery/MapServer"
    Private Const EsriServiceOverrideVariable As String = "TALVALIN_ESRI_TILES_URL"
    ''' <summary>
    ''' A non-forced refresh is skipped while the cached manifest is younger than this.
    ''' </summary>
    Private Shared ReadOnly DailyCheck As TimeSpan = TimeSpan.FromHours(24)
    ''' <summary>
    ''' Any refresh, forced or not, is skipped within this gap after the previous attempt, whether
    ''' that attempt succeeded or not.
    ''' </summary>
    Private Shared ReadOnly RetryGap As TimeSpan = TimeSpan.FromMinutes(5)

    Private Shared manifest As KeyManifest
    ''' <summary>
    ''' Set once the cache file has been tried, so the disk is read at most once per process; later
    ''' changes come only from downloads.
    ''' </summary>
    Private Shared manifestLoaded As Boolean
    ''' <summary>
    ''' The running or last manifest download; callers during a download share this task instead of
    ''' starting another.
    ''' </summary>
    Private Shared refreshTask As Task(Of Boolean)
    Private Shared lastAttemptUtc As Date = Date.MinValue
    ''' <summary>
    ''' The exact key string Esri refused; Nothing until the first refusal.
    ''' </summary>
    Private Shared rejectedEsriKey As String

    ''' <summary>
    ''' Called only while Gate is held. The flag is set before reading, so an unreadable cache file
    ''' is not retried.
    ''' </summary>
    Private Shared Sub EnsureManifestLoaded()
        If manifestLoaded Then Return
        manifestLoaded = True
        Try
            If IO.File.Exists(CachePath()) Then manifest = JsonSerializer.Deserialize(Of KeyManifest)(IO.File.ReadAllText(CachePath()))
        Catch
            manifest = Nothing
        End Try
    End Sub

    Private Shared Function ManifestKey(provider As MapProvider) As String
        SyncLock Gate
            EnsureManifestLoaded()
            If manifest Is Nothing Then Return ""
            ' Keys are cleaned again on read, since the cache file on disk may hold anything.
            Return CleanKey(If(provider = MapProvider.Google, manifest.Google, manifest.Esri))
        End SyncLock
    End Function

    Public Shared Function IsKeyRejected(provider As MapProvider) As Boolean
        If provider <> MapProvider.Esri Then Return False
        SyncLock Gate
            ' Compares by value with the current key, so the rejection lapses as soon as the key
            ' file or manifest supplies another key.
            Return rejectedEsriKey IsNot Nothing AndAlso rejectedEsriKey = KeyFor(MapProvider.Esri)
        End SyncLock
    End Function

    Public Shared Function RefreshKeysAsync(Optional force As Boolean = False) As Task(Of Boolean)
        SyncLock Gate
            ' A caller arriving during a download joins it and receives its result.
            If refreshTask IsNot Nothing AndAlso Not refreshTask.IsCompleted Then Return refreshTask
            EnsureManifestLoaded()
            Dim nowUtc = DateTime.UtcNow
            ' Example: a forced call three minutes after the last attempt returns False without
            ' any network request.
            If nowUtc - lastAttemptUtc < RetryGap Then Return Task.FromResult(False)
            If Not force AndAlso manifest IsNot Nothing AndAlso nowUtc - manifest.FetchedUtc < DailyCheck Then Return Task.FromResult(False)
            ' Stamped before the download runs, so a failing download still holds off every retry
            ' for five minutes.
            lastAttemptUtc = nowUtc
            ' Task.Run with a Func returning a task unwraps it, so refreshTask completes only when
            ' the download itself finishes; the merge step takes Gate on its own.
            refreshTask = Task.Run(New Func(Of Task(Of Boolean))(AddressOf DownloadManifestAsync))
            Return refreshTask
        End SyncLock
    End Function

    Private Shared Async Function DownloadManifestAsync() As Task(Of Boolean)
        Try
            Dim manifestUrl = Environment.GetEnvironmentVariable(ManifestOverrideVariable)
            If String.IsNullOrWhiteSpace(manifestUrl) Then manifestUrl = KeyManifestUrl

            Using cts As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(8))
                Using request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, manifestUrl)
                    ' no-cache asks any cache between here and the server for a fresh copy rather
                    ' than a stored one.
                    request.Headers.CacheControl = New CacheControlHeaderValue() With {.NoCache = True}
                    Using response = Await Http.SendAsync(request, cts.Token)
                        response.EnsureSuccessStatusCode()
                        Dim text = Await response.Content.ReadAsStringAsync()
                        Dim received = JsonSerializer.Deserialize(Of KeyManifest)(text, New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
                        If received Is Nothing Then Return False

                        Dim changed As Boolean
                        SyncLock Gate
                            EnsureManifestLoaded()
                            Dim previous = If(manifest, New KeyManifest())
                            ' A received key replaces the stored one only if it passes CleanKey; a
                            ' manifest carrying only a valid esri value keeps the previously
                            ' stored Google key.
                            Dim updated = New KeyManifest With {
                                .Esri = If(CleanKey(received.Esri) <> "", CleanKey(received.Esri), previous.Esri),
                                .Google = If(CleanKey(received.Google) <> "", CleanKey(received.Google), previous.Google),
                                .FetchedUtc = DateTime.UtcNow
                            }
                            changed = updated.Esri <> previous.Esri OrElse updated.Google <> previous.Google
                            manifest = updated
                            ' Any key change drops the Google session so the next Google request
                            ' creates a new one with the current key.
                            If changed Then googleSession = Nothing
                            Try
                                IO.Directory.CreateDirectory(DataFolder())
                                ' Written to a temporary file first and then moved into place; the
                                ' old file is deleted because File.Move does not overwrite. A
                                ' failed write is ignored and the in-memory manifest still
                                ' applies.
                                Dim temp = CachePath() & ".tmp"
                                IO.File.WriteAllText(temp, JsonSerializer.Serialize(updated))
                                IO.File.Delete(CachePath())
                                IO.File.Move(temp, CachePath())
                            Catch
                            End Try
                        End SyncLock
                        ' True only when at least one key value changed; a download that repeats
                        ' the stored keys returns False but still refreshes FetchedUtc.
                        Return changed
                    End Using
                End Using
            End Using
        Catch
            ' Network, timeout, status and JSON errors all end here, leaving the stored manifest
            ' as it was.
            Return False
        End Try
    End Function

    Private Shared Sub MarkEsriRejected(badKey As String)
        Dim changed As Boolean
        SyncLock Gate
            changed = rejectedEsriKey <> badKey
            rejectedEsriKey = badKey
        End SyncLock
        If changed Then RaiseEvent EsriKeyRejected()
    End Sub

    Public Shared ReadOnly Property AnyAvailable As Boolean
        Get
            Return IsAvailable(MapProvider.Esri) OrElse IsAvailable(MapProvider.Google)
        End Get
    End Property

    ' Which providers can serve imagery right now, Google first.
    Public Shared Function AvailableProviders() As List(Of MapProvider)
        Dim result As New List(Of MapProvider)
        For Each p In {MapProvider.Google, MapProvider.Esri}
            If IsAvailable(p) Then result.Add(p)
        Next
        Return result
    End Function

    ' The provider to use right now: the remembered choice if it is usable,
    ' otherwise the first available provider, or Esri when none is available.
    Public Shared Function PreferredProvider() As MapProvider
        ' The remembered choice is used only if it parses and its provider is usable now;
        ' otherwise the first usable one, and Esri when none is, so callers always get a value.
        Dim options = AvailableProviders()
        Try
            Dim remembered As MapProvider
            If [Enum].TryParse(Of MapProvider)(SettingsStore.LoadAppSettings().MapProvider, remembered) AndAlso options.Contains(remembered) Then Return remembered
        Catch
        End Try
        Return If(options.Count > 0, options(0), MapProvider.Esri)
    End Function

    ' Persist the user's map-provider choice so relaunches remember it.
    Public Shared Sub RememberProvider(provider As MapProvider)
        Try
            Dim settings = SettingsStore.LoadAppSettings()
            ' Saving is skipped when the choice is unchanged; any settings error is swallowed and
            ' the choice simply is not persisted.
            If settings.MapProvider = provider.ToString() Then Return
            settings.MapProvider = provider.ToString()
            SettingsStore.SaveAppSettings(settings)
        Catch
        End Try
    End Sub

    Public Shared Function DisplayName(provider As MapProvider) As String
        ' Every value other than Google is shown as Esri.
        Return If(provider = MapProvider.Google, "Google", "Esri")
    End Function

    ' The deepest tile level a provider serves; the UI caps its zoom here.
    Public Shared Function MaxZoom(provider As MapProvider) As Integer
        Return If(provider = MapProvider.Google, 21, 19)
    End Function

    ''' <summary>
    ''' Shared session token task; every Google request awaits the same task, so one session serves
    ''' all tiles.
    ''' </summary>
    Private Shared googleSession As Task(Of String)

    Private Shared Function GoogleSessionAsync() As Task(Of String)
        SyncLock Gate
            ' A running or successful task is kept; only a faulted or canceled one is replaced, so
            ' a failed session creation is retried on the next request.
            If googleSession Is Nothing OrElse googleSession.IsFaulted OrElse googleSession.IsCanceled Then
                googleSession = CreateGoogleSessionAsync()
            End If
            Return googleSession
        End SyncLock
    End Function

    ' The Esri key that is currently usable, or "" when the current key has
    ' been rejected and must not be reused.
    Private Shared Function EsriKeyInUse() As String
        Return If(IsKeyRejected(MapProvider.Esri), "", KeyFor(MapProvider.Esri))
    End Function

    ' 498/499 are the ArcGIS invalid-token and token-required codes. A short
    ' JSON/text body is checked too, since a token error may come with
    ' another status.
    Private Shared Function EsriRejectedKey(status As HttpStatusCode, contentType As String, body As Byte()) As Boolean
        ' Example: a 200 reply with a small JSON body containing "code":498 counts as refused;
        ' image replies are never inspected, because their content type is neither json nor text.
        If status = HttpStatusCode.Unauthorized OrElse status = HttpStatusCode.Forbidden Then Return True
        Const ArcGisInvalidToken As HttpStatusCode = CType(498, HttpStatusCode)
        Const ArcGisTokenRequired As HttpStatusCode = CType(499, HttpStatusCode)
        If status = ArcGisInvalidToken OrElse status = ArcGisTokenRequired Then Return True

        If contentType IsNot Nothing AndAlso (contentType.Contains("json") OrElse contentType.Contains("text")) AndAlso body.Length < 4096 Then
            Dim reply = System.Text.Encoding.UTF8.GetString(body)
            Return reply.Contains("""code"":498") OrElse reply.Contains("""code"":499") OrElse reply.Contains("""code"":401") OrElse reply.Contains("""code"":403") OrElse reply.IndexOf("token", StringComparison.OrdinalIgnoreCase) >= 0
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the tile bitmap for the given provider and slippy-map indices.
    ''' Returns Nothing while loading and for locations the provider has no
    ''' imagery for; *missing* is set then.
    ''' </summary>
    Public Shared Function GetTile(provider As MapProvider, z As Integer, x As Integer, y As Integer, ByRef missing As Boolean) As Bitmap
        missing = False
        ' A zoom level has 2^z tiles per axis; for z = 3 span is 8, so x and y must lie in 0..7.
        Dim span = 1 << z
        If x < 0 OrElse y < 0 OrElse x >= span OrElse y >= span Then Return Nothing
        Dim id = (provider, z, x, y)
        SyncLock Gate
            Dim entry As TileEntry = Nothing
            If Cache.TryGetValue(id, entry) Then
                ' A cached entry may hold no image with missing set to True, meaning the provider
                ' has no imagery there.
                missing = entry.Missing
                Return entry.Image
            End If
            If Pending.Contains(id) Then Return Nothing
            Pending.Add(id)
        End SyncLock
        ' Started outside the lock; the first request returns Nothing and the caller redraws when
        ' TileArrived fires.
        Download(id)
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the cache only: no bounds check and no download, and a missing tile gives the same
    ''' Nothing as an uncached one.
    ''' </summary>
    Public Shared Function CachedTile(provider As MapProvider, z As Integer, x As Integer, y As Integer) As Bitmap
        SyncLock Gate
            Dim entry As TileEntry = Nothing
            If Cache.TryGetValue((provider, z, x, y), entry) Then Return entry.Image
        End SyncLock
        Return Nothing
    End Function

    Private Shared Function IsPlaceholder(bmp As Bitmap) As Boolean
        ' Samples a 16 by 16 grid inset 4 pixels; with a 256 pixel tile the positions run from 4
        ' to 4 + 15*248\16 = 236. A pixel counts when its channels are within 5 of each other and
        ' red is 185 to 225; 231 of 256 such pixels makes a placeholder.
        If bmp.Width < 64 OrElse bmp.Height < 64 Then Return False
        Dim light = 0, sampled = 0
        For j = 0 To 15
            For i = 0 To 15
                Dim c = bmp.GetPixel(4 + i * (bmp.Width - 8) \ 16, 4 + j * (bmp.Height - 8) \ 16)
                sampled += 1
                If Math.Abs(CInt(c.R) - CInt(c.G)) < 6 AndAlso Math.Abs(CInt(c.G) - CInt(c.B)) < 6 AndAlso c.R >= 185 AndAlso c.R <= 225 Then light += 1
            Next
        Next
        Return light >= sampled * 0.9
    End Function

    ''' <summary>
    ''' Image holds real imagery, Missing marks no imagery (Image stays Nothing), Failed keeps the
    ''' entry out of the cache.
    ''' </summary>
    Private Class TileEntry
        Public Image As Bitmap
        Public Missing As Boolean
        Public Failed As Boolean
    End Class

    ' Downloads one tile in the background and caches the result.
    Private Shared Async Sub Download(id As (MapProvider, Integer, Integer, Integer))
        ' An Async Sub, so GetTile does not wait for it; every exception is caught here.
        Dim entry As New TileEntry()
        Try
            Await Throttle.WaitAsync()
            Try
                Dim badKey As String = Await FetchTileAsync(id, entry)
                ' A fetch returning a key means Esri refused it; a single retry follows only when
                ' the current Esri key now differs from the refused one.
                If badKey <> "" AndAlso Await RenewEsriKeyAsync(badKey) Then
                    badKey = Await FetchTileAsync(id, entry)
                End If
                If badKey <> "" Then
                    MarkEsriRejected(badKey)
                    ' Refused with no replacement key: recorded as rejected, which also makes Esri
                    ' unavailable until a different key appears.
                    entry.Failed = True
                Else
                    ConsecutiveFailures = 0
                End If
            Finally
                Throttle.Release()
            End Try
        Catch
            ' Reached by a missing key, HTTP errors, unexpected statuses and undecodable images.
            entry.Failed = True
            ConsecutiveFailures += 1
        End Try

        SyncLock Gate
            Pending.Remove(id)
            ' Failed downloads are not stored, so the next GetTile after TileArrived starts a
            ' fresh attempt.
            If Not entry.Failed Then
                Cache(id) = entry
                Order.Enqueue(id)
                ' Example: storing the 401st entry dequeues and removes the oldest one.
                Do While Order.Count > MaxCached
                    Cache.Remove(Order.Dequeue())
                Loop
            End If
        End SyncLock
        RaiseEvent TileArrived()
    End Sub

    Private Shared Async Function RenewEsriKeyAsync(badKey As String) As Task(Of Boolean)
        ' Another download may already have obtained a new key; then no refresh is needed.
        If KeyFor(MapProvider.Esri) <> badKey Then Return True
        ' A forced refresh still honours RetryGap and may join a download already running.
        Await RefreshKeysAsync(True)
        Return KeyFor(MapProvider.Esri) <> badKey
    End Function

    Private Shared Async Function CreateGoogleSessionAsync() As Task(Of String)
        ' The session asks for satellite imagery with English labels for the
        ' user's current region.
        Dim region = "US"
        Try
            ' Falls back to "US" if the current region cannot be read.
            region = Globalization.RegionInfo.CurrentRegion.TwoLetterISORegionName
        Catch
        End Try

        Dim body = "{""mapType"":""satellite"",""language"":""en-US"",""region"":""" & region & """}"
        Using content As New Net.Http.StringContent(body, System.Text.Encoding.UTF8, "application/json")
            Using response = Await Http.PostAsync("https://tile.googleapis.com/v1/createSession?key=" & Uri.EscapeDataString(KeyFor(MapProvider.Google)), content)
                response.EnsureSuccessStatusCode()
                Using document = JsonDocument.Parse(Await response.Content.ReadAsStringAsync())
                    ' A reply without "session" throws and faults the task, so GoogleSessionAsync
                    ' creates a new session next time.
                    Return document.RootElement.GetProperty("session").GetString()
                End Using
            End Using
        End Using
    End Function

    Public Shared Async Function GoogleAttributionAsync(zoom As Integer, north As Double, south As Double, east As Double, west As Double) As Task(Of String)
        Try
            Dim session As String = Await GoogleSessionAsync()
            Dim culture = Globalization.CultureInfo.InvariantCulture
            ' Invariant culture and "F6" keep dots as decimal separators in every locale; 12.5
            ' becomes 12.500000.
            Dim url = "https://tile.googleapis.com/tile/v1/viewport?session=" & Uri.EscapeDataString(session) & "&key=" & Uri.EscapeDataString(KeyFor(MapProvider.Google)) & "&zoom=" & zoom.ToString(culture) & "&north=" & north.ToString("F6", culture) & "&south=" & south.ToString("F6", culture) & "&east=" & east.ToString("F6", culture) & "&west=" & west.ToString("F6", culture)
            Dim response As String = Await Http.GetStringAsync(url)
            Using document = JsonDocument.Parse(response)
                Dim value As JsonElement
                If document.RootElement.TryGetProperty("copyright", value) Then Return value.GetString()
            End Using
        Catch
        End Try
        Return ""
    End Function

    Private Shared Async Function TileUrlAsync(provider As MapProvider, z As Integer, x As Integer, y As Integer) As Task(Of String)
        Dim key As String = KeyFor(provider)
        If provider = MapProvider.Google Then
            ' A Google tile is addressed through a session token created once up
            ' front; each tile then only names the session, its own z/x/y and key.
            Dim session As String = Await GoogleSessionAsync()
            Return $"https://tile.googleapis.com/v1/2dtiles/{z}/{x}/{y}?session={Uri.EscapeDataString(session)}&key={Uri.EscapeDataString(key)}"
        Else
            Dim service = Environment.GetEnvironmentVariable(EsriServiceOverrideVariable)
            If String.IsNullOrWhiteSpace(service) Then service = EsriServiceUrl
            ' Esri addresses tiles row before column: z = 5, x = 10, y = 12 becomes
            ' .../tile/5/12/10. A trailing slash on an override URL is trimmed.
            If Not String.IsNullOrWhiteSpace(key) AndAlso Not IsKeyRejected(MapProvider.Esri) Then Return $"{service.TrimEnd("/"c)}/tile/{z}/{y}/{x}?token={Uri.EscapeDataString(key)}"
            ' The exception is caught in Download and counted as a failed fetch.
            Throw New InvalidOperationException("No usable Esri key.")
        End If
    End Function

    Private Shared Async Function FetchTileAsync(id As (MapProvider, Integer, Integer, Integer), entry As TileEntry) As Task(Of String)
        ' Only Esri fetches carry a key to check; Google replies are never tested for refusal.
        Dim usedKey As String = If(id.Item1 = MapProvider.Esri, EsriKeyInUse(), "")
        Dim url As String = Await TileUrlAsync(id.Item1, id.Item2, id.Item3, id.Item4)
        Using response As Net.Http.HttpResponseMessage = Await Http.GetAsync(url)
            ' A 404 at zoom 15 or deeper is cached as missing; at shallower zooms it fails through
            ' EnsureSuccessStatusCode and is retried later.
            If response.StatusCode = HttpStatusCode.NotFound AndAlso id.Item2 >= 15 Then
                entry.Missing = True
                Return ""
            End If
            Dim body As Byte() = Await response.Content.ReadAsByteArrayAsync()
            If usedKey <> "" AndAlso EsriRejectedKey(response.StatusCode, response.Content.Headers.ContentType?.MediaType, body) Then Return usedKey
            response.EnsureSuccessStatusCode()
            Using ms As New IO.MemoryStream(body)
                Using img As Image = Image.FromStream(ms)
                    ' Copied into a new Bitmap because an image loaded from a stream needs that
                    ' stream alive, and the stream is disposed below.
                    Dim bitmap As New Bitmap(img)
                    ' Only Esri tiles are tested; a placeholder is disposed and cached as missing
                    ' instead of being shown.
                    If id.Item1 = MapProvider.Esri AndAlso IsPlaceholder(bitmap) Then
                        bitmap.Dispose()
                        entry.Missing = True
                    Else
                        entry.Image = bitmap
                    End If
                End Using
            End Using
        End Using
        Return ""
    End Function
End Class
