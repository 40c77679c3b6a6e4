' Starts the example site with the start command for the tests, in a time zone other than UTC, on an SQLite
' file with two rows (the second with NULL columns), and stops it after them.
Public Class Site
    Implements IDisposable

    Public Shared ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "../../../.."))
    Private ReadOnly Started As Process

    Public Sub New()
        Dim database = IO.Path.GetTempFileName()
        Using connection As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & database), command = connection.CreateCommand()
            connection.Open()
            command.CommandText = "CREATE TABLE Items (Id, Title, Description, Link, PubDate, Creator, Category, ImageURL, ImageHeight, ImageWidth);" &
                "INSERT INTO Items VALUES (2, 'Second', 'Two', 'http://example.com/2?id=2', NULL, NULL, NULL, NULL, NULL, NULL);" &
                "INSERT INTO Items VALUES (1, 'First', 'One', 'http://example.com/1', '2026-12-01 10:00:00', 'Ann', 'News', 'http://example.com/1.png', '40', '60')"
            command.ExecuteNonQuery()
        End Using
        Dim info As New ProcessStartInfo("bash", {IO.Path.Combine(Root, "stubs/start"), database})
        info.Environment("TZ") = "Asia/Kolkata"
        Started = Process.Start(info)
        Dim deadline = Date.Now.AddSeconds(90)
        Do
            Threading.Thread.Sleep(1000)
            Try
                If New Browser().GetPage("Default.aspx?TabID=1").Contains("RSSGen.aspx") Then Exit Do
            Catch ex As HttpRequestException
            End Try
        Loop Until Date.Now > deadline
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Started.Kill(True)
    End Sub
End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class

' A browser with its own cookies: reads pages, fills in and posts their forms.
Public Class Browser
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {
        .BaseAddress = New Uri("http://127.0.0.1:8080/")}
    Public LastUrl As Uri

    Public Function GetPage(ByVal url As String) As String
        Return Read(Client.GetAsync(url).Result)
    End Function

    ' The page that the request ended at, after any redirects.
    Private Function Read(ByVal response As HttpResponseMessage) As String
        LastUrl = response.RequestMessage.RequestUri
        Return response.Content.ReadAsStringAsync().Result
    End Function

    ' What a browser posts from the page's form: hidden and text fields, checked boxes, text areas; disabled ones left out.
    Public Shared Function FormFields(ByVal html As String) As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(html, "<input ([^>]*)/>")
            Dim attrs = input.Groups(1).Value
            Dim name = Regex.Match(attrs, "name=""([^""]*)""").Groups(1).Value
            If attrs.Contains("disabled") OrElse attrs.Contains("type=""submit""") OrElse
                (attrs.Contains("type=""checkbox""") AndAlso Not attrs.Contains("checked")) Then Continue For
            fields(name) = If(attrs.Contains("type=""checkbox"""), "on",
                WebUtility.HtmlDecode(Regex.Match(attrs, "value=""([^""]*)""").Groups(1).Value))
        Next
        For Each area As Match In Regex.Matches(html, "<textarea ([^>]*)>\r?\n?(.*?)</textarea>", RegexOptions.Singleline)
            If Not area.Groups(1).Value.Contains("disabled") Then
                fields(Regex.Match(area.Groups(1).Value, "name=""([^""]*)""").Groups(1).Value) = WebUtility.HtmlDecode(area.Groups(2).Value)
            End If
        Next
        Return fields
    End Function

    ' Reads the page at url, sets the fields whose names end in the given keys (Nothing unchecks a box) and presses the button.
    Public Function Submit(ByVal url As String, ByVal button As String, ByVal changes As Dictionary(Of String, String)) As String
        Dim html = GetPage(url)
        Dim fields = FormFields(html)
        For Each change In changes
            Dim name = Regex.Match(html, "name=""([^""]*" & change.Key & ")""").Groups(1).Value
            If change.Value Is Nothing Then fields.Remove(name) Else fields(name) = change.Value
        Next
        fields(button) = button
        Return Read(Client.PostAsync(url, New FormUrlEncodedContent(fields)).Result)
    End Function

    Public Sub SignIn(ByVal name As String)
        Submit("Login.aspx", "cmdLogin", New Dictionary(Of String, String) From {{"txtUsername", name}, {"txtPassword", name}})
    End Sub
End Class
