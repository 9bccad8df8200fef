<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The browser's side of a Web Forms page on the running site: cookies, GETs, and postbacks of the form as it was rendered.</summary>
Public Class WebForm
    Public Shared ReadOnly Site As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080")
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    Public Property Html As String
    Public Property Url As Uri

    ''' <summary>A new session signed in through the stand-in, on the page of path.</summary>
    Public Shared Function SignIn(ByVal path As String) As WebForm
        Return New WebForm().Open(path).Post("", "txtUserCode", "ADMIN", "txtHoCode", "H1", "btnSignIn", "Sign in")
    End Function

    Public Function Open(ByVal path As String) As WebForm
        Return Take(Client.GetAsync(Site & path).Result)
    End Function

    ''' <summary>Posts the form back with the event target and the changes (name, value, ...; a value of Nothing is not sent).</summary>
    Public Function Post(ByVal target As String, ByVal ParamArray changes() As String) As WebForm
        Dim values As Dictionary(Of String, String) = Fields()
        values("__EVENTTARGET") = target
        values("__EVENTARGUMENT") = ""
        For i As Integer = 0 To changes.Length - 1 Step 2
            If changes(i + 1) Is Nothing Then values.Remove(changes(i)) Else values(changes(i)) = changes(i + 1)
        Next
        Return Take(Client.PostAsync(Url, New FormUrlEncodedContent(values)).Result)
    End Function

    ''' <summary>Clicks an image button, such as a row's select icon.</summary>
    Public Function Click(ByVal name As String) As WebForm
        Return Post("", name & ".x", "4", name & ".y", "4")
    End Function

    Private Function Take(ByVal response As HttpResponseMessage) As WebForm
        Url = response.RequestMessage.RequestUri
        Html = response.Content.ReadAsStringAsync().Result
        Assert.True(response.IsSuccessStatusCode, Html)
        Return Me
    End Function

    ''' <summary>What the browser would post: enabled text, hidden and ticked inputs, selects and text areas.</summary>
    Public Function Fields() As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        For Each tag As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim type As String = Attr(tag.Value, "type")
            If Attr(tag.Value, "name") = "" OrElse tag.Value.Contains("disabled=") Then Continue For
            If type = "text" OrElse type = "hidden" OrElse (type = "checkbox" AndAlso tag.Value.Contains("checked")) Then
                values(Attr(tag.Value, "name")) = If(type = "checkbox" AndAlso Attr(tag.Value, "value") = "", "on", Attr(tag.Value, "value"))
            End If
        Next
        For Each tag As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            Dim selected As Match = Regex.Match(tag.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            Dim choice As String = If(selected.Success, WebUtility.HtmlDecode(selected.Groups(1).Value), Options(Attr(tag.Value, "name")).FirstOrDefault())
            If choice IsNot Nothing AndAlso Not tag.Groups(1).Value.Contains("disabled=") Then values(Attr(tag.Value, "name")) = choice
        Next
        For Each tag As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.Singleline)
            If Not tag.Groups(1).Value.Contains("disabled=") Then values(Attr(tag.Value, "name")) = WebUtility.HtmlDecode(tag.Groups(2).Value)
        Next
        Return values
    End Function

    ''' <summary>The value of an input or text area as rendered, disabled or not.</summary>
    Public Function Value(ByVal id As String) As String
        Dim tag As Match = Regex.Match(Html, "<(input|textarea)\b[^>]*id=""" & id & """[^>]*>([^<]*)")
        Return If(tag.Groups(1).Value = "input", Attr(tag.Value, "value"), WebUtility.HtmlDecode(tag.Groups(2).Value))
    End Function

    Public Function Options(ByVal selectName As String) As List(Of String)
        Dim list As String = Regex.Match(Html, "<select name=""" & Regex.Escape(selectName) & """.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(list, "value=""([^""]*)""").Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToList()
    End Function

    ''' <summary>Asserts that the form shows the birth date and the age on today: whole years, whole months, and the days after them.</summary>
    Public Sub AssertAge(ByVal dob As DateTime)
        Dim form As Dictionary(Of String, String) = Fields()
        Assert.Equal(dob.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), form("txtDOB"))
        Assert.InRange(CInt(form("txtAgeDays")), 0, 30)
        Assert.Equal(DateTime.Today, dob.AddYears(CInt(form("txtAgeYears"))).AddMonths(CInt(form("txtAgeMonths"))).AddDays(CInt(form("txtAgeDays"))))
    End Sub

    ''' <summary>The inner text of the element with that id.</summary>
    Public Function Text(ByVal id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "id=""" & id & """[^>]*>([^<]*)").Groups(1).Value).Trim()
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(tag, "\b" & name & "=""([^""]*)""").Groups(1).Value)
    End Function
End Class

''' <summary>The site's database, loaded anew from db/ before each test.</summary>
Public Module Db
    Private ReadOnly Connection As String = String.Format("Host={0};Username={1};Password={2};Database={3}",
        If(Environment.GetEnvironmentVariable("PGHOST"), "127.0.0.1"), If(Environment.GetEnvironmentVariable("PGUSER"), "dialysis"),
        If(Environment.GetEnvironmentVariable("PGPASSWORD"), "dialysis"), If(Environment.GetEnvironmentVariable("PGDATABASE"), "dialysis"))

    Public Sub Reset()
        Dim folder As New IO.DirectoryInfo(AppContext.BaseDirectory)
        Do Until IO.Directory.Exists(IO.Path.Combine(folder.FullName, "db"))
            folder = folder.Parent
        Loop
        Scalar(IO.File.ReadAllText(IO.Path.Combine(folder.FullName, "db", "schema.sql")) & IO.File.ReadAllText(IO.Path.Combine(folder.FullName, "db", "sample.sql")))
    End Sub

    Public Function Scalar(ByVal sql As String, ByVal ParamArray args() As Object) As String
        Using con As New NpgsqlConnection(Connection)
            con.Open()
            Using cmd As New NpgsqlCommand(sql, con)
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, args(i))
                Next
                Return Convert.ToString(cmd.ExecuteScalar())
            End Using
        End Using
    End Function
End Module
