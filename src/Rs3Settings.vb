Imports Microsoft.Win32

''' <summary>
''' Reads AiM RaceStudio 3's own download_settings.ini to learn the download
''' folder root, and which folder / file name fields are enabled and in what
''' order — mirroring what the downloader writes.
''' </summary>
Public Class Rs3Settings
    Private Const RegistryKey As String = "Software\AiM Tech Srl\RaceStudio 3"
    Private Const DefaultInstall As String = "C:\AIM_SPORT\RaceStudio3\"

    Public Property DataRoot As String = ""

    ''' <summary>The separator used between enabled file name fields (e.g. "_").</summary>
    Public Property FileSeparator As String = "_"

    ' Enabled fields in priority order.
    Public Property FolderFields As New List(Of Integer)()
    Public Property FileFields As New List(Of Integer)()

    ''' <summary>The RS3 install folder, or empty string if not found.</summary>
    Public Shared Function FindInstallFolder() As String
        Try
            Using key = Registry.CurrentUser.OpenSubKey(RegistryKey)
                Dim path = TryCast(key?.GetValue("Path"), String)
                If Not String.IsNullOrWhiteSpace(path) AndAlso IO.Directory.Exists(path) Then Return path
            End Using
        Catch
        End Try
        ' The default folder is used when the registry path is absent, unreadable or no longer
        ' exists.
        Return If(IO.Directory.Exists(DefaultInstall), DefaultInstall, "")
    End Function

    ''' <summary>Loads the RS3 conventions, or returns Nothing if RS3/settings are unavailable.</summary>
    Public Shared Function Load() As Rs3Settings
        Try
            Dim install = FindInstallFolder()
            If install = "" Then Return Nothing
            Dim ini = IO.Path.Combine(install, "user", "ini", "download_settings.ini")
            If Not IO.File.Exists(ini) Then Return Nothing

            ' The file is parsed as XML despite its .ini extension. Malformed content throws
            ' and is caught below.
            Dim doc = XDocument.Load(ini)
            Dim s As New Rs3Settings()

            ' Each <e c="Section" i="index"> holds <p n="Prop">value</p> entries.
            Dim entries = doc.Descendants("e").Select(Function(e)
                                                          Dim sec = CStr(e.Attribute("c"))
                                                          ' A missing "i" sorts as index 0; a non-numeric one
                                                          ' throws, and Load then returns Nothing.
                                                          Dim idx = CInt(If(CStr(e.Attribute("i")), "0"))
                                                          Dim props = e.Elements("p") _
                                                              .GroupBy(Function(p) CStr(p.Attribute("n"))) _
                                                              .ToDictionary(Function(g) g.Key, Function(g) g.First().Value)
                                                          Return New With {.Section = sec, .Index = idx, .Props = props}
                                                      End Function).ToList()

            ' Only the first Data_general entry is read. Without one, DataRoot stays "" and
            ' the separator stays "_".
            Dim gen = entries.FirstOrDefault(Function(x) x.Section = "Data_general")
            If gen IsNot Nothing Then
                Dim root As String = Nothing
                ' Forward slashes become backslashes, so "D:/Data" becomes "D:\Data".
                If gen.Props.TryGetValue("FolderRoot", root) Then s.DataRoot = root.Replace("/"c, "\"c)
                Dim sep As String = Nothing
                If gen.Props.TryGetValue("SepFile", sep) Then s.FileSeparator = sep
            End If

            ' OrderBy is stable, so entries sharing an index keep their file order.
            s.FolderFields = EnabledFields(entries.Where(Function(x) x.Section = "Data_folder").OrderBy(Function(x) x.Index).Select(Function(x) x.Props))
            s.FileFields = EnabledFields(entries.Where(Function(x) x.Section = "Data_file").OrderBy(Function(x) x.Index).Select(Function(x) x.Props))
            Return s
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function EnabledFields(props As IEnumerable(Of Dictionary(Of String, String))) As List(Of Integer)
        Dim list As New List(Of Integer)()
        For Each p In props
            Dim abil As String = Nothing
            Dim field As String = Nothing
            Dim id As Integer
            If p.TryGetValue("Abil", abil) AndAlso abil = "1" Then
                ' Only entries with Abil exactly "1" and a numeric Field count; Mod 1000 keeps
                ' the last three digits, so Field 2005 becomes 5.
                If p.TryGetValue("Field", field) AndAlso Integer.TryParse(field, id) Then list.Add(id Mod 1000)
            End If
        Next
        Return list
    End Function
End Class
