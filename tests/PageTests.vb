' Tests of the site as ./start.sh serves it.
Public Class PageTests

    Private Const PageUrl As String = "http://127.0.0.1:8080/WebForm1.aspx"

    <Fact>
    Public Sub PageOffersTheFileFieldAndTheUploadButton()
        Using client As New HttpClient()
            Dim html As String = client.GetStringAsync(PageUrl).Result
            Assert.Matches("<input[^>]*id=""txtFileToUpload""[^>]*type=""file""", html)
            Assert.Matches("<input[^>]*id=""btnUpLoad""[^>]*type=""submit""", html)
            Assert.DoesNotContain("lblError", html)
        End Using
    End Sub

End Class
