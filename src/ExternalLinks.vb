Imports System.Net.Http
Imports System.IO
Imports System.Diagnostics
Imports System.Windows.Forms

Module ExternalLinks

    Private Const WebsiteUrl As String = "https://www.product.example"
    Private Const OnlineHelpUrl As String = "https://www.product.example/talvalin-help-center.html"

    ' Open the product homepage
    Public Sub OpenWebsite()
        Try
            ' UseShellExecute must be True for the shell to open a URL in the default browser; on
            ' .NET 8 it defaults to False and starting a URL would throw.
            Process.Start(New ProcessStartInfo With {
                .FileName = WebsiteUrl,
                .UseShellExecute = True
            })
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
                Process.Start(New ProcessStartInfo With {
                    .FileName = OnlineHelpUrl,
                    .UseShellExecute = True
                })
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
                Process.Start(New ProcessStartInfo With {
                    .FileName = localHelpPath,
                    .UseShellExecute = True
                })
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
