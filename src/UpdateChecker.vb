Option Strict On

Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Reflection
Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>Shape of the version.json file fetched by <see cref="UpdateChecker"/>. Every
''' field is read case-insensitively and defaulted so a partial payload still deserialises;
''' <see cref="UpdateInfo.Version"/> is the only field the check insists on.</summary>
Public Class UpdateInfo

    <JsonPropertyName("version")>
    Public Property Version As String = ""

    <JsonPropertyName("released")>
    Public Property Released As String = ""

    ' Untrusted as fetched; UpdateChecker.SafeDownloadUrl validates it before use.
    <JsonPropertyName("download")>
    Public Property DownloadUrl As String = ""

    <JsonPropertyName("notes")>
    Public Property Notes As New List(Of String)()

End Class

''' <summary>Result of a one-shot version check.</summary>
Public Class UpdateResult

    Public Property Status As UpdateStatus

    ' Present for Newer and UpToDate; Nothing on Failed.
    Public Property Info As UpdateInfo

End Class

''' <summary>Auto-update check logic. Never touches any form; any network or parse failure
''' collapses to <see cref="UpdateStatus.Failed"/>.</summary>
Public Module UpdateChecker

    Public Const VersionFileUrl As String = "https://telemetry-app.example/version.json"

    Public Const DownloadPageUrl As String = "https://telemetry-app.example/download.html"

    ' Debug/test override: when set, CheckAsync fetches this URL instead of VersionFileUrl.
    Private Const OverrideVariable As String = "TALVALIN_UPDATE_URL"

    ''' <summary>The running app's version (Major.Minor.Build).</summary>
    Public Function CurrentVersion() As Version
        Dim v As Version = Assembly.GetExecutingAssembly().GetName().Version
        Return New Version(v.Major, v.Minor, Math.Max(0, v.Build))
    End Function

    ' Only an https URL on the trusted host or a subdomain of it is returned; anything else
    ' (malformed, foreign, or a lookalike) falls back to the download page.
    Public Function SafeDownloadUrl(info As UpdateInfo) As String
        Dim parsed As Uri = Nothing
        If info IsNot Nothing AndAlso Uri.TryCreate(info.DownloadUrl, UriKind.Absolute, parsed) _
            AndAlso parsed.Scheme = Uri.UriSchemeHttps _
            AndAlso (parsed.Host.Equals("telemetry-app.example", StringComparison.OrdinalIgnoreCase) _
                OrElse parsed.Host.EndsWith(".telemetry-app.example", StringComparison.OrdinalIgnoreCase)) Then
            Return parsed.AbsoluteUri
        End If
        Return DownloadPageUrl
    End Function

    ''' <summary>Fetch and parse the version file, then compare against the running version.
    ''' 8-second timeout; a failed fetch, bad JSON, or unparseable version number is Failed,
    ''' never UpToDate or Newer.</summary>
    Public Async Function CheckAsync() As Task(Of UpdateResult)
        Dim url As String = Environment.GetEnvironmentVariable(OverrideVariable)
        ' A whitespace-only override counts as unset.
        If String.IsNullOrWhiteSpace(url) Then url = VersionFileUrl
        Try
            Using http As New HttpClient()
                ' Covers the whole request. Exceeding it throws, and the Catch below turns
                ' that into Failed.
                http.Timeout = TimeSpan.FromSeconds(8)

                http.DefaultRequestHeaders.UserAgent.ParseAdd("TalvaLin/" & CurrentVersion().ToString)

                ' Always re-read; a stale cached version.json could hide the newest release.
                http.DefaultRequestHeaders.CacheControl = New CacheControlHeaderValue() With {.NoCache = True}

                Dim payload As String = Await http.GetStringAsync(url)

                ' A payload of the JSON literal null deserialises to Nothing and falls through
                ' to Failed.
                Dim info As UpdateInfo = JsonSerializer.Deserialize(Of UpdateInfo)(
                    payload, New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True})

                Dim latest As Version = Nothing
                If info IsNot Nothing AndAlso Version.TryParse(info.Version, latest) Then
                    ' Build is -1 when only major.minor is given; clamp it to 0 for the compare.
                    latest = New Version(latest.Major, latest.Minor, Math.Max(0, latest.Build))
                    ' Only a strictly newer version is Newer. An equal or older remote
                    ' version counts as UpToDate.
                    Dim available As Boolean = latest > CurrentVersion()
                    Return New UpdateResult() With {.Status = If(available, UpdateStatus.Newer, UpdateStatus.UpToDate), .Info = info}
                End If

                Return New UpdateResult() With {.Status = UpdateStatus.Failed}
            End Using
        Catch
            ' Every exception ends here, including a malformed override URL, a bad User-Agent
            ' value and invalid JSON.
            Return New UpdateResult() With {.Status = UpdateStatus.Failed}
        End Try
    End Function

End Module
