Imports System.Net.Http
Imports System.IO
Imports System.Diagnostics
Imports System.Windows.Forms

Module ExternalLinks

    Private Const WebsiteUrl As String = "https://www.product.example"
    Private Const OnlineHelpUrl As String = "https://www.product.example/talvalin-help-center.html"

    ' Opens a web address, a file or a folder in the program the desktop gives it. On Windows the
    ' shell does it (UseShellExecute must be True for that; it defaults to False on .NET 8).
    ' Mono can't shell-execute, so elsewhere the desktop's opener, xdg-open, is started with it.
    Public Sub Open(target As String)
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Process.Start(New ProcessStartInfo With {.FileName = target, .UseShellExecute = True})
        Else
            Process.Start(New ProcessStartInfo("xdg-open", """" & target & """") With {.UseShellExecute = False})
        End If
    End Sub

    ' Open the product homepage
    Public Sub OpenWebsite()
        Try
            Open(WebsiteUrl)
        Catch ex As Exception
            MessageBox.Show("Unable to open the website." & vbCrLf & ex.Message,
                            "TalvaLin",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        End Try
    End Sub

    ' Open TalvaLin's Help Center, preferring online help with local fallback
    Public Async Function OpenHelpPageAsync() As Task

        ' Local path ALWAYS points to talvalin-help-center.html
        Dim localHelpPath As String =
        Path.Combine(Application.StartupPath, "Help", "talvalin-help-center.html")

        ' A failure while launching the online page also falls through to local help.
        Try
            ' ================================
            ' CHECK ONLINE AVAILABILITY (1.5s)
            ' ================================
            If Await IsUrlReachableAsync(OnlineHelpUrl, 1500) Then
                Open(OnlineHelpUrl)
                ' Returning here keeps the local file from opening as well.
                Exit Function
            End If

        Catch
            ' ignore failure, fallback below
        End Try

        ' ================================
        ' FALLBACK: LOCAL HELP FILE
        ' ================================
        Try
            If File.Exists(localHelpPath) Then
                Open(localHelpPath)
            Else
                MessageBox.Show(
                "Help could not be opened." & vbCrLf & vbCrLf &
                "Online help is not available and the local help file was not found:" & vbCrLf &
                localHelpPath,
                "TalvaLin Help",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            MessageBox.Show("Unable to open help." & vbCrLf & ex.Message,
                        "TalvaLin Help",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
        End Try
    End Function

    ' Lightweight reachability check for online help
    Private Async Function IsUrlReachableAsync(url As String, timeoutMs As Integer) As Task(Of Boolean)
        Try
            Using client As New HttpClient()
                ' The timeout covers the whole request, so a server slower than 1500 ms is treated
                ' as unreachable and the local help opens instead.
                client.Timeout = TimeSpan.FromMilliseconds(timeoutMs)

                ' HEAD fetches only headers, so the check does not download the page.
                Using request As New HttpRequestMessage(HttpMethod.Head, url)
                    Using response As HttpResponseMessage = Await client.SendAsync(request)
                        ' Any non-2xx status, such as 404, counts as unreachable.
                        Return response.IsSuccessStatusCode
                    End Using
                End Using

            End Using
        Catch
            ' Every failure, including DNS errors and timeouts, becomes False, so the caller
            ' always falls back.
            Return False
        End Try
    End Function
End Module
