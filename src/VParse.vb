Module VParse
    ' One HttpClient serves every request of the program.
    Friend ReadOnly Client As New HttpClient
    Public Function GetPOST(URL As String, POST As String) As Task(Of String)
        Return Load(URL, POST, False)
    End Function
    Public Function HTML_Load(URL As String, NoCache As Boolean) As Task(Of String)
        Return Load(URL, Nothing, NoCache)
    End Function
    ' A GET, or a POST of the text in POST; a request that fails gives "".
    Private Async Function Load(URL As String, POST As String, NoCache As Boolean) As Task(Of String)
        Try
            Using Request As New HttpRequestMessage(If(POST?.Length > 0, HttpMethod.Post, HttpMethod.Get), URL)
                If POST?.Length > 0 Then Request.Content = New StringContent(POST)
                If NoCache Then Request.Headers.CacheControl = New CacheControlHeaderValue With {.NoCache = True}
                Using Reply As HttpResponseMessage = Await Client.SendAsync(Request)
                    Return Await Reply.EnsureSuccessStatusCode().Content.ReadAsStringAsync()
                End Using
            End Using
        Catch ex As Exception
            Error_Message(ex, "VParse " & URL)
            Return ""
        End Try
    End Function
End Module
