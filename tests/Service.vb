' The tests share one database: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Calls the running web service as the app does: a form POST to BTCheckIn.asmx/<Method>.
Public Module Service
    Public ReadOnly Url As String = If(Environment.GetEnvironmentVariable("SERVICE_URL"), "http://127.0.0.1:8080/BTCheckIn.asmx")
    Private ReadOnly Client As New HttpClient()

    Public Function Post(method As String, ParamArray fields() As String) As String
        Dim form As New List(Of KeyValuePair(Of String, String))
        For i As Integer = 0 To fields.Length - 1 Step 2
            form.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Dim answer = Client.PostAsync(Url & "/" & method, New FormUrlEncodedContent(form)).Result
        Dim body = answer.Content.ReadAsStringAsync().Result
        Assert.True(answer.IsSuccessStatusCode, method & ": " & body)
        Return XElement.Parse(body).Value
    End Function
End Module
