' Stand-in for the two web services KaLyrBridge calls: Spotify's search API (GET /v1/search) and
' the line-synced lyrics API (GET /?trackid=ID&format=id3). It answers from a catalogue file, on
' 127.0.0.1 only. Start: mono WebStub.exe PORT catalogue.json
Module WebStub
    Sub Main(ByVal args() As String)
        Dim catalogue As JArray = JObject.Parse(IO.File.ReadAllText(args(1)))("tracks")
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("WebStub listening on port " & args(0))
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim query = ctx.Request.QueryString
            Dim status As Integer = 200
            Dim answer As JObject
            If ctx.Request.Url.AbsolutePath = "/v1/search" Then
                ' Any header whose text is not empty once the word Bearer is removed passes this
                ' check, so the made-up token in the tests gets results. Spotify answers 401 to a
                ' token it did not issue.
                If Trim(Replace(ctx.Request.Headers("Authorization") & "", "Bearer", "")) = "" Then
                    status = 401
                    answer = JObject.Parse("{""error"":{""status"":401,""message"":""No token provided""}}")
                Else
                    Dim words() As String = LCase(query("q")).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim items As New JArray
                    For Each track As JObject In catalogue
                        Dim trackWords() As String = LCase(track("name").ToString() & " " & track("artist").ToString()).Split(" "c)
                        ' Matching is by any shared lower-case word, and the type parameter is
                        ' ignored. With no limit parameter, Val gives 0 and no items are returned,
                        ' where Spotify defaults to 20.
                        If items.Count < Val(query("limit")) AndAlso trackWords.Intersect(words).Any() Then
                            items.Add(New JObject From {{"id", track("id")}, {"name", track("name")}, {"type", "track"},
                                {"popularity", track("popularity")}, {"duration_ms", track("duration_ms")}})
                        End If
                    Next
                    answer = New JObject From {{"tracks", New JObject From {{"items", items}}}}
                End If
            Else
                Dim track As JToken = catalogue.FirstOrDefault(Function(t) t("id").ToString() = query("trackid"))
                If track Is Nothing OrElse track("lyrics").Type = JTokenType.Null Then
                    status = 404
                    answer = New JObject From {{"error", True}, {"message", "lyrics for this track is not available"}}
                Else
                    answer = New JObject From {{"error", False}, {"syncType", track("lyrics")("syncType")},
                        {"lines", track("lyrics")("lines")}}
                End If
            End If
            Dim body() As Byte = Text.Encoding.UTF8.GetBytes(answer.ToString())
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        Loop
    End Sub
End Module
