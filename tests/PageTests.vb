' Tests of the site as ./start.sh serves it, through the page as a browser posts it.
Public Class PageTests

    Private Const PageUrl As String = "http://127.0.0.1:8080/WebForm1.aspx"
    Private ReadOnly client As New HttpClient()

    <Fact>
    Public Sub PageOffersTheFileFieldAndTheUploadButton()
        Dim html As String = client.GetStringAsync(PageUrl).Result
        Assert.Matches("<input[^>]*id=""txtFileToUpload""[^>]*type=""file""", html)
        Assert.Matches("<input[^>]*id=""btnUpLoad""[^>]*type=""submit""", html)
        Assert.DoesNotContain("lblError", html)
    End Sub

    <Fact>
    Public Sub UploadStoresEachProviderOfTheFile()
        Dim id As String = NewId()
        Assert.Equal(HttpStatusCode.OK, Upload("IfProv,License" & vbLf & id & "A,LIC-1" & vbLf & id & "B,""LIC, 2""" & vbLf).StatusCode)
        Assert.Equal(id & "A LIC-1|" & id & "B LIC, 2", CStr(Query("SELECT string_agg(trim(IfProv) || ' ' || trim(License), '|' ORDER BY IfProv) FROM PROVIDER WHERE IfProv LIKE @id", id & "%")))
    End Sub

    <Fact>
    Public Sub UploadOfOnlyTheHeaderStoresNothing()
        Dim before As Long = CLng(Query("SELECT count(*) FROM PROVIDER", Nothing))
        Assert.Equal(HttpStatusCode.OK, Upload("IfProv,License" & vbLf).StatusCode)
        Assert.Equal(before, CLng(Query("SELECT count(*) FROM PROVIDER", Nothing)))
    End Sub

    <Fact>
    Public Sub UploadOfATooLongLicenseEndsInTheErrorPageAndStoresNothing()
        Dim id As String = NewId()
        Dim response As HttpResponseMessage = Upload("IfProv,License" & vbLf & id & ",123456789012345678901" & vbLf)
        Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode)
        Assert.Contains("value too long", response.Content.ReadAsStringAsync().Result)
        Assert.Equal(0L, CLng(Query("SELECT count(*) FROM PROVIDER WHERE IfProv = @id", id)))
    End Sub

    Private Shared Function NewId() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Private Function Upload(ByVal csv As String) As HttpResponseMessage
        Dim html As String = client.GetStringAsync(PageUrl).Result
        Dim form As New MultipartFormDataContent()
        For Each field As String In {"__VIEWSTATE", "__EVENTVALIDATION"}
            form.Add(New StringContent(Regex.Match(html, "id=""" & field & """ value=""([^""]*)""").Groups(1).Value), field)
        Next
        form.Add(New StringContent(csv), "txtFileToUpload", "providers.csv")
        form.Add(New StringContent("Upload"), "btnUpLoad")
        Return client.PostAsync(PageUrl, form).Result
    End Function

    Private Shared Function Query(ByVal sql As String, ByVal id As String) As Object
        Using connection As New NpgsqlConnection("Host=/var/run/postgresql;Database=Test_DataBase")
            connection.Open()
            Using command As New NpgsqlCommand(sql, connection)
                command.Parameters.AddWithValue("id", If(id, ""))
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

End Class
