' Aligns a karaoke VTT lyric file with line-synced lyrics fetched from a web service, and writes
' the result to spf.vtc. Main reads command-line arguments and a bearer token from spp.json,
' parses the VTT into gTLyr, searches for the track and picks one whose lyrics load. It then turns
' those lyrics into gTSpf rows of words, checks that the two word sets overlap enough, and shifts
' gTSpf by the offset between the first matching lines. Finally it gives each gTSpf word a time
' from the VTT words that fall in its line's window. The steps share module-level globals and must
' run in this order; each failure writes an error header to spf.vtc and exits with its own code.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Module Module1

    ''' <summary>
    ''' One lyric line: Time is its start in milliseconds, Text is the whole line and EL holds its
    ''' word elements, each with a trailing space. Both gTLyr and gTSpf keep rows from index 1 and
    ''' leave slot 0 empty. During SyncRecoSpf, Clr marks a line whose words are all placed or that
    ''' is a bracketed label.
    ''' </summary>
    Public Structure tLyr
        Dim Voice As Byte
        Dim Clr As Boolean
        Dim Row As Integer
        Dim Time As Long
        Dim TimePre As Long
        Dim Text As String
        Dim Work As Long
        Dim EL() As tLyrEL
    End Structure
    ''' <summary>
    ''' One word of a line. Time is in milliseconds on the same base as its line, and SyncRecoSpf
    ''' reads a Time of 0 as a word not yet placed.
    ''' </summary>
    Public Structure tLyrEL
        Dim Clr As Boolean
        Dim Prg As Long
        Dim Time As Long
        Dim Text As String
        Dim Bar As Integer
        Dim Beat As Integer
        Dim Tick As Integer
    End Structure
    ''' <summary>
    ''' Bearer token read from the accessToken field of spp.json and sent with the search and lyric
    ''' requests.
    ''' </summary>
    Public gToken As String = ""
    Public gTrackId As String = ""
    ''' <summary>
    ''' gTLyr holds the VTT rows built by LoadVTT; gTSpf holds the fetched lyric rows built by
    ''' UpdateLyrics, which are later timed and written out.
    ''' </summary>
    Public gTLyr() As tLyr
    Public gTSpf() As tLyr
    Public gPopSPF As Integer = 0
    Public gNameSPF As String = ""
    Public gDurationSPF As Long = 0
    Public gSyncreader As String = ""
    Public gSWords As String = ""
    ''' <summary>
    ''' Offset in milliseconds, VTT time minus lyric time, found by BeccaLaDiff and added by Main to
    ''' every gTSpf line time.
    ''' </summary>
    Public gTimeDiff As Long = 0
    Public gFirstRow As Long = 0
    Public gTextSpf As String = ""
    ''' <summary>
    ''' Penalty total, fed by the offset found in BeccaLaDiff and by unplaced words, and written
    ''' zero-padded into the header of the ok result.
    ''' </summary>
    Public gSvantaggi As Long = 0
    Public gTxtSearch As String = ""
    ''' <summary>
    ''' Line mode from args(4). "L" keeps only line-level times; "A" sets gAutoLine so that too many
    ''' unplaced words switch the run to "L".
    ''' </summary>
    Public gLinea As String = ""
    Public gAutoLine As Boolean = False
    ''' <summary>
    ''' Largest count of unplaced words accepted before auto mode falls back to line-level timing;
    ''' args(5) replaces the default of 30.
    ''' </summary>
    Public cMaxNoLinea As Integer = 30
    ''' <summary>
    ''' Set by "D" in args(6); UpdateLyrics then stops at the first line starting at 60000 ms or
    ''' later.
    ''' </summary>
    Public gDemo As Boolean = False
    ''' <summary>
    ''' Target duration in ms from args(7), compared by GetTheBestTrack against each candidate's
    ''' duration_ms.
    ''' </summary>
    Public gDurata As Long = 0

    ''' <summary>
    ''' Raw response of the first lyric fetch that succeeded inside GetTheBestTrack; when set, Main
    ''' reuses it instead of fetching again.
    ''' </summary>
    Public gWebLyr As String = ""
    ''' <summary>
    ''' Last lyric response parsed by GetWebLyrics or GetSpotifyLyric; UpdateLyrics reads its lines.
    ''' </summary>
    Public gSL As ClsLyr
    Public gVTTi As String
    Public Const cClientId As String = "YOUR_SPOTIFY_CLIENT_ID"
    Public Const cSecret As String = "YOUR_SPOTIFY_CLIENT_SECRET"

    ''' <summary>
    ''' Search result parsed by GetWebSearch; Main walks its tracks.items.
    ''' </summary>
    Public gSpfSearch As ClsSpfSer
    ''' <summary>
    ''' Arguments are read by position from GetCommandLineArgs, where args(0) is the program path: 1
    ''' is the VTT file, 2 the search words, 3 "m" for the interactive form, 4 the line mode, 5 the
    ''' unplaced-word limit, 6 the demo flag and 7 the target duration in ms. Each failing step
    ''' writes spf.vtc through WriteFileSPC and exits with its own code: 900 for input or search,
    ''' 901 for the token, 902 for lyrics or any uncaught error, 904 to 908 for the later steps, and
    ''' 911 for low overlap.
    ''' </summary>
    Sub Main()
        Dim wYN As String = ""
        Try
            Dim args() As String = System.Environment.GetCommandLineArgs
            If Debugger.IsAttached Then
                For idx As Integer = 0 To args.Length - 1
                    Console.WriteLine("Arg: " & idx & " is " & args(idx))
                Next
            End If
            ''Start point
            Try
                If Debugger.IsAttached Then
                    ChDrive("d:")
                    ChDir("d:\Musica\0-Prog\Karall")
                End If
                gToken = ""
                ' Too few arguments fail on this index inside the token Try, so they end with code
                ' 901, the same as a bad token file.
                gLinea = args(4)
                If gLinea = "A" Then gAutoLine = True
                cMaxNoLinea = Val(args(5))
                If args(6) = "D" Then gDemo = True
                gDurata = Val(args(7))

                ' spp.json must hold a JSON object with an accessToken field; any read or parse
                ' failure ends with code 901.
                gToken = JsonConvert.DeserializeObject(Of ClsToken)(My.Computer.FileSystem.ReadAllText("spp.json")).accessToken

            Catch ex As Exception
                WriteFileSPC("er", "Tok> " & ex.Message, "")
                System.Environment.ExitCode = 901
                Console.WriteLine("er - Tok:" & ex.Message)
                Environment.Exit(Environment.ExitCode)

            End Try
            gVTTi = args(1)
            ' ReadInp returns "" for a missing or unreadable file, so both cases end here with
            ' code 900, as does an empty file.
            Dim wVTT As String = ReadInp(gVTTi)
            If wVTT = "" Then
                WriteFileSPC("er", "VTT missing", "")
                System.Environment.ExitCode = 900
                Environment.Exit(Environment.ExitCode)
            End If
            LoadVTT(wVTT)

            gSWords = args(2)
            ' In "m" mode the dialog takes the place of the search; the steps below then need
            ' gTrackId or gWebLyr to hold a value when it closes.
            If args(3) = "m" Then
                Dim mfrm As New Form1
                mfrm.ShowDialog()
            Else
                ' On success GetWebSearch has already filled gSpfSearch; on failure it returns
                ' "**err** " plus the message, which is written out from character 8 on.
                wYN = GetWebSearch(gSWords)
                If Mid(wYN, 1, 7) = "**err**" Then
                    WriteFileSPC("er", Mid(wYN, 8), "")
                    System.Environment.ExitCode = 900
                    Environment.Exit(Environment.ExitCode)
                End If

                Dim wBestTrack As ClsSpfAlb = Nothing
                ' Candidates are checked in result order. The first whose lyrics load becomes the
                ' baseline, and later ones replace it only by passing GetTheBestTrack's name and
                ' duration tests.
                For Each xItem As ClsSpfAlb In gSpfSearch.tracks.items
                    If xItem.type = "track" Then
                        wBestTrack = GetTheBestTrack(xItem, wBestTrack)
                    End If
                Next
                ' If no track yields lyrics, wBestTrack stays Nothing and this throws, ending with
                ' exit code 902.
                gTrackId = wBestTrack.id
                gPopSPF = wBestTrack.popularity
                gNameSPF = wBestTrack.name
                gDurationSPF = wBestTrack.duration_ms
            End If

            ' gWebLyr is set when a first candidate's lyrics loaded, so the second request is
            ' skipped. Either way, gSL already holds the parsed lyrics of the track that was
            ' returned last.
            If gWebLyr <> "" Then
                wYN = gWebLyr
            Else
                wYN = GetWebLyrics(gTrackId)
            End If

            If Mid(wYN, 1, Len("**errlyr**")) = "**errlyr**" Then
                WriteFileSPC("erlyr", Mid(wYN, Len("**errlyr**") + 1), "")
                System.Environment.ExitCode = 902
                Environment.Exit(Environment.ExitCode)
            End If
            ' UpdateLyrics returns 0, or -800 for a service error, -801 for lyrics without line
            ' sync and -1 for an exception; every non-zero result ends with 904.
            wYN = UpdateLyrics()
            If wYN <> 0 Then
                WriteFileSPC("errlyr", "*Update Lyrics*", "")
                System.Environment.ExitCode = 904
                Environment.Exit(Environment.ExitCode)
            End If
            ' Percentage of VTT words also found among the lyric words; a result below 60 stops
            ' the run with code 911.
            Dim pCont As Integer = CompareSortedWords()
            If pCont < 60 Then
                WriteFileSPC("errlyr", "*Compare<60=" & Format(pCont, "#0"), "")
                System.Environment.ExitCode = 911
                Environment.Exit(Environment.ExitCode)
            End If

            ' BeccaLaDiff sets gTimeDiff. If no early line matches, gTimeDiff stays 0 and the
            ' lyric lines keep their own times.
            wYN = BeccaLaDiff()
            If wYN <> 0 Then
                WriteFileSPC("errlyr", "*Becc Diff*", "")
                System.Environment.ExitCode = 905
                Environment.Exit(Environment.ExitCode)
            End If
            ' This keeps a reference to the current array. SyncRecoSpf first re-dimensions gTSpf
            ' with ReDim Preserve, which allocates a new array, so tSpfNo keeps the line times
            ' from before syncing. The EL arrays inside each structure are still shared between
            ' the two arrays.
            Dim tSpfNo As tLyr() = gTSpf
            For i As Integer = 1 To UBound(gTSpf)
                ' Moves each lyric line onto the VTT time base. In "L" mode only the first word
                ' gets a time, the line start.
                gTSpf(i).Time += gTimeDiff
                If gLinea = "L" Then gTSpf(i).EL(0).Time = gTSpf(i).Time
            Next
            If gLinea <> "L" Then
                ' Returns the number of words that got no time of their own, or -1 on an
                ' exception.
                wYN = SyncRecoSpf()
                If wYN < 0 Then
                    WriteFileSPC("errlyr", "*Sync 2 Lyr*", "")
                    System.Environment.ExitCode = 906
                    Environment.Exit(Environment.ExitCode)
                End If
                If wYN > 0 Then
                    ' Every four unplaced words add one penalty point, so 14 unplaced words add 3.
                    gSvantaggi += wYN \ 4
                    If wYN > cMaxNoLinea Then  'Se così elevati i no sync passa a no linea
                        If gAutoLine Then
                            gLinea = "L"
                            ' Restores the array saved before syncing, whose line times
                            ' SyncRecoSpf did not move. Because its word arrays are shared with
                            ' the synced copy, every word time is rewritten: the first word to the
                            ' line start and the rest to 0.
                            gTSpf = tSpfNo
                            For i As Integer = 1 To UBound(gTSpf)
                                gTSpf(i).EL(0).Time = gTSpf(i).Time
                                For j As Integer = 1 To UBound(gTSpf(i).EL)
                                    gTSpf(i).EL(j).Time = 0
                                Next
                            Next
                        End If
                    End If
                End If
            End If


            ' WriteTbSPF only builds gTextSpf in memory; WriteFileSPC below writes it to disk.
            If WriteTbSPF() < 0 Then
                WriteFileSPC("er", "*Write Tb SPF*", "")
                System.Environment.ExitCode = 907
                Environment.Exit(Environment.ExitCode)
            End If
            ' The header carries "ok" and the penalty padded to five digits, so 37 becomes
            ' "00037", followed by the table text. If the write fails, any partly written file is
            ' deleted so that no result is left behind.
            If WriteFileSPC("ok", Format(gSvantaggi, "00000"), gTextSpf) < 0 Then
                If System.IO.File.Exists("spf.vtc") Then File.Delete("spf.vtc")
                System.Environment.ExitCode = 908
                Environment.Exit(Environment.ExitCode)
            End If

        Catch ex As Exception
            ' Any unhandled error lands here with 902, including a search that returned no usable
            ' track; Finally then ends the process with the current exit code.
            WriteFileSPC("er", ex.Message, "")
            System.Environment.ExitCode = 902
        Finally
            ' Under a debugger the console waits for Enter so the exit code can be read.
            If Diagnostics.Debugger.IsAttached Then
                Console.WriteLine("Exit code = " & Format(System.Environment.ExitCode, ""))
                Console.WriteLine("Enter to Exit")
                Console.ReadLine()
            End If

            Environment.Exit(Environment.ExitCode)
        End Try
    End Sub
    ''' <summary>
    ''' Sends a GET to the token endpoint and throws the body away. It returns "ok" when any
    ''' response arrives and the exception message otherwise, so it reports only whether the
    ''' endpoint can be reached.
    ''' </summary>
    Public Function syncGetToken() As String
        Try
            Dim web As WebRequest
            Dim res As WebResponse
            Dim url As String
            url = "https://open.spotify.com/get_access_token"
            Dim postData As String = ""
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            web = HttpWebRequest.Create(url)
            web.Method = "GET"
            web.ContentType = "application/json; charset=utf-8"
            web.ContentLength = byteArray.Length
            res = web.GetResponse
            Using dataerSt As Stream = res.GetResponseStream()
            End Using
            res.Close()
            Return "ok"

        Catch e As Exception
            Return e.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns "z" when the request completes and the WebException message when it fails; other
    ''' exception types reach the caller.
    ''' </summary>
    Public Function TestWeb() As String
        Try
            Dim MyRequest As System.Net.HttpWebRequest = System.Net.WebRequest.Create(New Uri("https://open.spotify.com/get_access_token"))
            If MyRequest.GetResponse.ContentLength > 0 Then
                Dim MyReader As New StreamReader(MyRequest.GetResponse.GetResponseStream)
                MyReader.Close()
            End If
        Catch ex As WebException
            Return ex.Message
        End Try
        Return "z"
    End Function
    ''' <summary>
    ''' Invia richiesta asincrona al sito richiesto
    ''' </summary>
    ''' <param name="url">Indirizzo da interrogare</param>
    ''' <returns>La risposta emessa dal sito o il messaggio di errore</returns>
    Public Function GetWebDataNew(ByVal url As String) As String
        ' Returns the body on success. A WebException gives only its message, and any other error
        ' gives a text with the method name, message and stack trace, so callers cannot tell an
        ' error from a body by a prefix.
        Dim vGetDataWeb As String = String.Empty
        Dim myWebResponse As WebResponse = Nothing
        Dim myStreamReader As StreamReader = Nothing

        Try
            '---dichiarazione oggetti---
            Dim myWebRequest As WebRequest = WebRequest.Create(url)

            '---formattazione dati---
            myWebRequest.ContentType = "application/x-www-form-urlencoded"
            myWebRequest.Method = "GET"

            '---richiesta---
            myWebResponse = myWebRequest.GetResponse()
            myStreamReader = New StreamReader(myWebResponse.GetResponseStream())

            '---risultato---
            vGetDataWeb = String.Empty
            If myStreamReader IsNot Nothing Then
                vGetDataWeb = myStreamReader.ReadToEnd()
            End If
            myStreamReader.Close()
            myStreamReader.Dispose()
        Catch exs As System.Net.WebException
            vGetDataWeb = exs.Message
        Catch ex As Exception
            vGetDataWeb = "Errore in [" & _
            System.Reflection.MethodBase.GetCurrentMethod.Name & _
            "]" & vbCrLf & _
            ex.Message & vbCrLf & _
            ex.StackTrace

        End Try
        Return vGetDataWeb
    End Function


    ''' <summary>
    ''' Adds trackid and format as query-string parameters to pUrl and returns the body, or error
    ''' text in the same two forms as GetWebDataNew.
    ''' </summary>
    Public Function GetWebNew(ByVal pUrl As String, ByVal pTrackId As String, ByVal pFormat As String) As String
        Try
            Dim client As New WebClient
            client.QueryString.Add("trackid", pTrackId)
            client.QueryString.Add("format", pFormat)
            Dim strReply As String = client.DownloadString(pUrl)
            Return strReply
        Catch exs As System.Net.WebException
            Return exs.Message
        Catch ex As Exception
            Dim strReply As String = "Errore in [" &
                                     Reflection.MethodBase.GetCurrentMethod.Name &
                                     "]" & vbCrLf &
                                     ex.Message & vbCrLf &
                                     ex.StackTrace
            Return strReply
        End Try
    End Function
    ''' <summary>
    ''' Downloads pUrl as given and returns the body, or error text in the same forms as GetWebNew.
    ''' </summary>
    Public Function GetToken(ByVal pUrl As String, ByVal pTrackId As String, ByVal pFormat As String) As String
        Try
            Dim client As New WebClient
            Dim strReply As String = client.DownloadString(pUrl)
            Return strReply
        Catch exs As System.Net.WebException
            Return exs.Message
        Catch ex As Exception
            Dim strReply As String = "Errore in [" &
                                     Reflection.MethodBase.GetCurrentMethod.Name &
                                     "]" & vbCrLf &
                                     ex.Message & vbCrLf &
                                     ex.StackTrace
            Return strReply
        End Try
    End Function
    ''' <summary>
    ''' Searches tracks matching pSearch, at most 10 results from offset 0, with gToken as the
    ''' bearer token; KALYR_SEARCH_URL can replace the endpoint. On success it stores the parsed
    ''' result in gSpfSearch and returns the raw JSON. On any failure gSpfSearch is left as it was
    ''' and the return starts with "**err** ".
    ''' </summary>
    Public Function GetWebSearch(ByVal pSearch As String) As String
        Dim vGetDataWeb As String = ""  'Send Request
        Dim myWebResponse As WebResponse = Nothing
        Dim myStreamReader As StreamReader = Nothing
        Dim url As String = If(Environment.GetEnvironmentVariable("KALYR_SEARCH_URL"), "https://api.spotify.com/v1/search")
        Try
            ' UrlEncode turns spaces into plus signs, so "let it be" is sent as "let+it+be".
            Dim vWWW As String = Trim(WebUtility.UrlEncode(pSearch))
            'Create Request 
            Dim MyWebRequest As System.Net.HttpWebRequest = System.Net.WebRequest.Create(New Uri(url & "?q=" & vWWW & "&type=track&offset=0&limit=10"))
            MyWebRequest.Headers.Add("Authorization", "Bearer " & gToken)

            MyWebRequest.Headers.Add("app-platform", "WebPlayer")
            MyWebRequest.ContentType = "application/json"
            MyWebRequest.Method = "GET"

            'Get Responce as Stream 
            myWebResponse = MyWebRequest.GetResponse()
            myStreamReader = New StreamReader(myWebResponse.GetResponseStream())

            vGetDataWeb = ""
            If myStreamReader IsNot Nothing Then
                vGetDataWeb = myStreamReader.ReadToEnd()
            End If
            myStreamReader.Close()
            myStreamReader.Dispose()
            gSpfSearch = JsonConvert.DeserializeObject(Of ClsSpfSer)(vGetDataWeb)
        Catch exs As System.Net.WebException
            vGetDataWeb = "**err** " & exs.Message
            Return vGetDataWeb
        Catch ex As Exception
            vGetDataWeb = "**err** " & ex.Message
            Return vGetDataWeb
        End Try
        Return vGetDataWeb

    End Function
    ''' <summary>
    ''' Builds a Basic header from "user:password" encoded in Base64 with Encoding.Default,
    ''' replacing any Authorization header already set.
    ''' </summary>
    Private Sub SetBasicAuthHeader(ByRef request As WebRequest, ByVal userName As String, ByVal userPassword As String)
        Dim authInfo As String = String.Format("{0}:{1}", userName, userPassword)
        authInfo = Convert.ToBase64String(Encoding.Default.GetBytes(authInfo))
        request.Headers("Authorization") = "Basic " & authInfo
    End Sub

    ''' <summary>
    ''' Requests lyrics for pTrackId in id3 format; KALYR_LYRICS_URL can replace the default
    ''' service. The body is parsed into gSL before the method returns, so a successful return
    ''' leaves gSL holding this response. Failures return "**errlyr**" plus the message and leave
    ''' gSL unchanged, and GetTheBestTrack detects them by the "**err" prefix.
    ''' </summary>
    Public Function GetWebLyrics(ByVal pTrackId As String) As String
        Dim vGetDataWeb As String = ""  'Send Request
        Dim myWebResponse As System.Net.WebResponse = Nothing
        Dim myStreamReader As IO.StreamReader = Nothing
        Dim url As String = If(Environment.GetEnvironmentVariable("KALYR_LYRICS_URL"), "https://spotify-lyrics-api-pi.vercel.app/")

        Try
            'Create Request 
            Dim MyWebRequest As System.Net.HttpWebRequest = System.Net.WebRequest.Create(New Uri(url & "?trackid=" & pTrackId & "&format=id3"))
            MyWebRequest.ContentType = "application/json"
            MyWebRequest.Method = "GET"

            'Get Responce as Stream 
            myWebResponse = MyWebRequest.GetResponse()
            myStreamReader = New System.IO.StreamReader(myWebResponse.GetResponseStream())

            vGetDataWeb = ""
            If myStreamReader IsNot Nothing Then
                vGetDataWeb = myStreamReader.ReadToEnd()
            End If
            gSL = JsonConvert.DeserializeObject(Of ClsLyr)(vGetDataWeb)

            myStreamReader.Close()
            myStreamReader.Dispose()
        Catch exs As System.Net.WebException
            vGetDataWeb = "**errlyr**" & exs.Message
            Return vGetDataWeb
        Catch ex As Exception
            vGetDataWeb = "**errlyr**" & ex.Message
            Return vGetDataWeb
        End Try
        Return vGetDataWeb

    End Function
    ''' <summary>
    ''' Same flow as GetWebLyrics, but against the color-lyrics endpoint with the bearer token, and
    ''' it also parses into gSL. Its error prefix is "**errLyrSpf** ", which GetTheBestTrack's
    ''' "**err" test also matches.
    ''' </summary>
    Public Function GetSpotifyLyric(ByVal pTrackId As String) As String
        Dim vGetDataWeb As String = ""  'Send Request
        Dim myWebResponse As WebResponse = Nothing
        Dim myStreamReader As StreamReader = Nothing
        Dim url As String = "https://spclient.wg.spotify.com/color-lyrics/v2/track/"
        Try
            'Create Request 
            Dim MyWebRequest As System.Net.HttpWebRequest = System.Net.WebRequest.Create(New Uri(url & pTrackId & "?format=json&vocalRemoval=true"))
            MyWebRequest.Headers.Add("Authorization", "Bearer " & gToken)
            MyWebRequest.Headers.Add("app-platform", "WebPlayer")
            MyWebRequest.ContentType = "application/json"
            MyWebRequest.Method = "GET"

            'Get Responce as Stream 
            myWebResponse = MyWebRequest.GetResponse()
            myStreamReader = New StreamReader(myWebResponse.GetResponseStream())

            vGetDataWeb = ""
            If myStreamReader IsNot Nothing Then
                vGetDataWeb = myStreamReader.ReadToEnd()
            End If

            gSL = JsonConvert.DeserializeObject(Of ClsLyr)(vGetDataWeb)
            myStreamReader.Close()
            myStreamReader.Dispose()
        Catch exs As System.Net.WebException
            vGetDataWeb = "**errLyrSpf** " & exs.Message
            Return vGetDataWeb
        Catch ex As Exception
            vGetDataWeb = "**errLyrSpf** " & ex.Message
            Return vGetDataWeb
        End Try
        Return vGetDataWeb

    End Function
    ''' <summary>
    ''' Reads the file named by gVTTi and builds gTLyr only when the text contains both &lt;u&gt;
    ''' and &lt;/u&gt;; otherwise gTLyr keeps just slot 0. Each cue timing line sets the current
    ''' start time, and each text line with an underlined span adds that span, plus a space, as one
    ''' word of the current row. In this way, cues that underline one word at a time are rebuilt
    ''' into whole lines, each word carrying its cue's start time.
    ''' </summary>
    Function LoadVTT(ByVal pFile As String) As Integer
        Dim wVTT As String = ReadInp(gVTTi)
        ReDim gTLyr(0)
        Dim a() As String = Split(wVTT, vbLf)
        Dim i As Integer

        Dim W As String
        Dim Qa, Qb As Integer
        Dim wT As Long
        Dim wNEl As Integer
        Dim wNRow As Integer = 0  'Id linea
        If InStr(wVTT, "<u>") > 0 And InStr(wVTT, "</u>") > 0 Then
            For i = 0 To UBound(a)
                If InStr(a(i), "-->") > 0 Then
                    ' The start time is the text before the first space, read with three
                    ' millisecond digits, so "00:12.345 --> 00:13.000" gives 12345.
                    W = Left(a(i), InStr(a(i), " ") - 1)
                    wT = BrackInTime(W, 3)
                ElseIf InStr(a(i), "<u>") > 0 And InStr(a(i), "</u>") > 0 Then
                    W = a(i)
                    Qa = InStr(W, "<u>") + 3
                    Qb = InStr(W, "</u>")
                    W = Mid(W, Qa, Qb - Qa) & " "
                    ' A new row begins only when no word is pending, and the row takes the time of
                    ' its first word.
                    If wNEl = 0 Then  'tempo e linea principale
                        wNRow += 1
                        ReDim Preserve gTLyr(wNRow)
                        gTLyr(wNRow).Time = wT
                        gTLyr(wNRow).Row = wNRow
                    End If
                    ReDim Preserve gTLyr(wNRow).EL(wNEl)
                    gTLyr(wNRow).EL(wNEl).Text = W
                    gTLyr(wNRow).EL(wNEl).Time = wT
                    gTLyr(wNRow).Text &= W
                    W = Right(Trim(W), 1)
                    ' The row closes only when </u> is followed directly by the CR of a CRLF
                    ' ending; otherwise the next underlined word joins the same row.
                    If Right(RTrim(a(i)), Len("</u>" & vbCr)) = "</u>" & vbCr Then
                        wNEl = 0
                    Else
                        wNEl += 1
                    End If
                End If
            Next i
        End If

        Return 0
    End Function
    ''' <summary>
    ''' Reads the file as UTF-8 and turns any exception into "", which callers treat as missing
    ''' input.
    ''' </summary>
    Public Function ReadInp(ByVal pFileInp As String) As String
        Try
            If Debugger.IsAttached Then Console.WriteLine(CurDir())
            Return System.IO.File.ReadAllText(pFileInp, System.Text.Encoding.UTF8)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Strips optional square brackets and accepts ":" or "." after the minutes. With pCifreMs 1,
    ''' one digit of tenths is read, so "[01:23.4]" gives 60000 + 23000 + 400 = 83400. With any
    ''' other value the whole fraction counts as milliseconds, so "01:23.456" gives 83456. A value
    ''' with no separator gives 0.
    ''' </summary>
    Public Function BrackInTime(ByVal pTime As String, Optional pCifreMs As Integer = 1) As Long
        'Ipotizza parentesi quadre
        Dim cp As Long
        Dim W As String = pTime
        If Left(W, 1) = "[" Then W = Mid(W, 2)
        If Right(W, 1) = "]" Then W = Left(W, Len(W) - 1)
        Dim cMin As Long = 0
        Dim cSec As Long = 0
        Dim cMs As Long = 0
        cp = InStr(W, ":")
        If cp = 0 Then cp = InStr(W, ".")
        If cp > 0 Then
            cMin = Val(Left(W, cp - 1))
            W = Mid(W, cp + 1)
            cp = InStr(W, ".")
            If cp > 0 Then
                cSec = Val(Left(W, cp - 1))
                W = Mid(W, cp + 1)
                If pCifreMs = 1 Then
                    cMs = Val(Left(W, 1))
                Else
                    cMs = Val(W)
                End If
            Else
                cSec = Val(W)
            End If
        End If

        If pCifreMs = 1 Then
            Return cMs * 100 + cSec * 1000 + cMin * 60 * 1000
        Else
            Return cMs + cSec * 1000 + cMin * 60 * 1000
        End If

    End Function
    ''' <summary>
    ''' Rebuilds gTSpf from gSL.lines, one row per non-blank line with startTimeMs as its time. Each
    ''' line is split into words unless the whole line is wrapped in parentheses, in which case it
    ''' stays as one element.
    ''' </summary>
    Public Function UpdateLyrics() As Long
        ReDim gTSpf(0)
        Try
            If gSL._error Then Return -800
            If UCase(gSL.syncType) <> "LINE_SYNCED" Then Return -801
            Dim a() As String  'a parole
            Dim cESp As Long = 0  'conta el delle linee
            cESp = 0
            For Each vrow As ClsLyrRow In gSL.lines
                vrow.words = vrow.words.Replace("♪", "")
                If vrow.words.Trim <> "" Then
                    ' In demo mode only lines starting before 60000 ms are kept.
                    If gDemo AndAlso vrow.startTimeMs > 59999 Then Exit For
                    cESp += 1
                    ReDim Preserve gTSpf(cESp)
                    gTSpf(cESp).Text = vrow.words
                    gTSpf(cESp).Time = vrow.startTimeMs
                    ' Collapsing repeated spaces keeps the split below from producing empty words.
                    Do While InStr(gTSpf(cESp).Text, "  ") > 0
                        gTSpf(cESp).Text = Replace(gTSpf(cESp).Text, "  ", " ")
                    Loop
                    ' A line that starts with "(" and ends with ")" becomes a single label
                    ' element. It is never split into words and never counts as the first row.
                    If Mid(gTSpf(cESp).Text.TrimStart, 1, 1) = "(" _
                    AndAlso Right(gTSpf(cESp).Text.TrimEnd, 1) = ")" Then
                        ReDim Preserve gTSpf(cESp).EL(0)
                        gTSpf(cESp).EL(0).Text = gTSpf(cESp).Text

                    Else
                        ' gFirstRow is set once, to the first row that is not a label, and only if
                        ' nothing set it before.
                        If gFirstRow = 0 Then gFirstRow = cESp
                        a = Split(Trim(gTSpf(cESp).Text), " ") 'la linea è composta da parole
                        For wPar As Long = 0 To UBound(a)
                            If a(wPar).Trim <> "" Then
                                ' Element indexes follow the word positions of the split, so each
                                ' word keeps its place in the line.
                                ReDim Preserve gTSpf(cESp).EL(wPar)
                                gTSpf(cESp).EL(wPar).Text = a(wPar) & " "
                            End If
                        Next
                    End If

                End If
            Next

        Catch ex As Exception
            Return -1
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Scans at most the first five lyric rows, skipping any row that starts with "(" or ends with
    ''' ")". Because of the c &lt; 5 test, only rows 1 to 4 are actually compared with VTT row 1.
    ''' The first row sharing at least one normalized word with VTT row 1 sets gTimeDiff. It returns
    ''' -1 only on an exception; finding no match still returns 0.
    ''' </summary>
    Public Function BeccaLaDiff() As Long   'Ritorna in gTimediff (la diff tra il tlyr(1) e gTspf(x) )
        'a partire dalla riga 5 o successivi cerca di indivduare 
        'una riga che esista sia in gTlyr(1) che in gTspf(x)
        'Se esiste, valorizza gTimeDiff
        Dim pDiff As Long = 0
        Dim wChDa1, wChDaX As String
        wChDa1 = ""
        wChDaX = ""
        Dim tmpFound As Integer
        Try
            For c As Integer = 1 To Math.Min(5, UBound(gTSpf))
                If Mid(gTSpf(c).Text.TrimStart, 1, 1) <> "(" _
           AndAlso Right(gTSpf(c).Text.TrimEnd, 1) <> ")" Then
                    tmpFound = False
                    If c < 5 Then
                        ' arr marks with "*", by position, each VTT word already matched, so every
                        ' VTT word can be matched only once.
                        Dim arr As String = Space(100)
                        tmpFound = 0
                        For u1 As Integer = 0 To UBound(gTSpf(c).EL)
                            wChDaX = JustXcompare(LCase(Trim(gTSpf(c).EL(u1).Text)))
                            If wChDaX <> "" Then
                                For u2 As Integer = 0 To UBound(gTLyr(1).EL)
                                    If Mid(arr, u2 + 1, 1) <> "*" Then
                                        wChDa1 = JustXcompare(LCase(Trim(gTLyr(1).EL(u2).Text)))
                                        If wChDaX = wChDa1 Then
                                            'beccata
                                            Mid(arr, u2 + 1, 1) = "*"
                                            tmpFound = 1
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    If tmpFound Then
                        ' With VTT row 1 at 15200 and lyric row 2 at 12000, gTimeDiff is 3200. The
                        ' penalty 3200/300 ≈ 10.7 is raised to the minimum of 20, while a 9000 ms
                        ' offset adds 30.
                        gTimeDiff = gTLyr(1).Time - gTSpf(c).Time
                        gSvantaggi += Math.Max(Math.Abs(gTimeDiff / 300), 20)
                        Exit For
                    End If
                End If
            Next
            Return 0
        Catch ex As Exception
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Keeps only ASCII digits and letters, lowercased, so "Don't," becomes "dont". A word made
    ''' only of punctuation becomes "", which BeccaLaDiff skips.
    ''' </summary>
    Public Function JustXcompare(ByVal pW As String) As String
        Dim ch As String = ""
        Dim i As Integer
        For i = 1 To Len(pW)
            Select Case Asc(Mid(pW, i, 1))
                Case 48 To 57
                    ch &= Mid(pW, i, 1)
                Case 65 To 90
                    ch &= Mid(pW, i, 1)
                Case 97 To 122
                    ch &= Mid(pW, i, 1)
            End Select
        Next i
        Return LCase(ch)
    End Function
    ''' <summary>
    ''' "Love!" and "love" both reduce to "love", so they return 0.
    ''' </summary>
    Public Function ComparaWord(ByVal pW1 As String, ByVal pw2 As String) As Integer 'leva eventuali aa e ritorna 0 se identiche
        Dim W1 As String = JustXcompare(pW1)
        Dim W2 As String = JustXcompare(pw2)
        If LCase(W1) = LCase(W2) Then
            Return 0
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Joins up to pNr normalized words, each followed by a comma, starting at row pR. The start
    ''' index pE is used for every row visited, and an empty string comes back when pR is past the
    ''' last row.
    ''' </summary>
    Public Function GetText(ByVal pT() As tLyr, ByVal pR As Integer, ByVal pE As Integer, _
                     ByVal pNr As Integer) As String
        Dim pText As String = ""
        Dim pcnt As Integer = 0
        For c As Integer = pR To UBound(pT)
            For e As Integer = pE To UBound(pT(c).EL)
                pText &= JustXcompare(pT(c).EL(e).Text) & ","
                pcnt += 1
                If pcnt >= pNr Then Return pText

            Next
        Next
        Return pText
    End Function
    ''' <summary>
    ''' For each VTT word in order, finds the lyric line whose time window contains the word's time
    ''' and gives the word's time to that line's first word not yet placed. Lines whose words are
    ''' all placed, and labels, are marked Clr. Afterwards, unplaced words inherit nearby times. It
    ''' returns how many words did so, or -1 on an exception.
    ''' </summary>
    Public Function SyncRecoSpf() As Integer  ': imposta i tempi delle parole dello spf 
        Dim i, j As Integer
        Dim pCon As Integer = 0    'ritornam il numero degli el() dello spf senzatempo
        Try
            ' Adds a sentinel row at 999999 ms so that the last real line also has a next-line
            ' time that closes its window; it is removed again after the loop.
            ReDim Preserve gTSpf(UBound(gTSpf) + 1)
            gTSpf(UBound(gTSpf)).Time = 999999

            '  Variante 2
            Dim wT As Long
            'Prima inserisce nello spf tutte le parole del lyr (gTlyr(Is).EL(Ie) nella giusta posizione temporale 
            'lo fa confrontando il time di gTLyr e il time delle righe dello spf. 
            'Per completezza occorrerebbe confrontare anche gli el().time, ma per ora ci accontentiamo
            '----
            Dim [Is], Ie As Integer
            For [Is] = 1 To UBound(gTLyr)
                For Ie = 0 To UBound(gTLyr([Is]).EL)
                    wT = gTLyr([Is]).EL(Ie).Time
                    ' A line's window runs from its own time up to, but not including, the next
                    ' line's time.
                    For i = 1 To UBound(gTSpf) - 1 'le righe prima dell'ultima di gTspf
                        If Not gTSpf(i).Clr Then
                            ' A label line is marked done the first time it is visited, whatever
                            ' the word's time.
                            If Mid(gTSpf(i).Text.TrimStart, 1, 1) = "(" _
                            AndAlso Right(gTSpf(i).Text.TrimEnd, 1) = ")" Then
                                'la label viene sempre accettata
                                gTSpf(i).Clr = True
                            Else
                                'Le (celle) el delle righe (gTlyr) di testo con tempo.time e domande
                                If wT >= gTSpf(i).Time AndAlso wT < gTSpf(i + 1).Time Then
                                    'certamente dovrà cadere in quella linea
                                    For j = 0 To UBound(gTSpf(i).EL) 'la linea ciclo nelle parole
                                        ' Words wrapped in parentheses at both ends are passed
                                        ' over and get no VTT time here.
                                        If Mid(gTSpf(i).EL(j).Text.TrimStart, 1, 1) <> "(" _
                                        OrElse Right(gTSpf(i).EL(j).Text.TrimEnd, 1) <> ")" Then
                                            If gTSpf(i).EL(j).Time = 0 Then
                                                gTSpf(i).EL(j).Time = wT
                                                ' Placing the first word also moves the line start
                                                ' to that word's time.
                                                If j = 0 Then gTSpf(i).Time = wT
                                                If j = UBound(gTSpf(i).EL) Then gTSpf(i).Clr = True
                                                GoTo NextWord
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next i
' After a word is placed, the scan moves to the next VTT word instead of offering it to later
' lines.
NextWord:
                Next
            Next
            '--------------------
            'eliminare la giunta

            ReDim Preserve gTSpf(UBound(gTSpf) - 1)
            ' Once the sentinel is removed, each unfinished line's unplaced words take the time of
            ' the word before, or the line start for the first word, and each counts once in pCon.
            ' For example, in a five-word line where only three VTT words fell in its window, the
            ' last two words take the third word's time and pCon grows by 2.
            For i = 1 To UBound(gTSpf)
                If Not gTSpf(i).Clr Then
                    For j = 0 To UBound(gTSpf(i).EL)
                        If gTSpf(i).EL(j).Time = 0 Then
                            pCon += 1
                            If j > 0 Then
                                gTSpf(i).EL(j).Time = gTSpf(i).EL(j - 1).Time
                            Else
                                gTSpf(i).EL(j).Time = gTSpf(i).Time
                            End If
                        End If
                    Next
                End If
            Next


        Catch ex As Exception
            Return -1
        End Try
        Return pCon
    End Function
    ''' <summary>
    ''' Writes each row as "time&gt;text", then a tab and one "&lt;&gt;time&gt;word" entry per
    ''' element, with times as six digits.
    ''' </summary>
    Public Function DisplayLyr(ByVal ptlyr() As tLyr, ByVal ptxtLyr As RichTextBox) As Integer 'uso solo in debug
        Try
            ptxtLyr.Clear()
            For rw As Integer = 1 To UBound(ptlyr)
                ptxtLyr.Text &= Format(ptlyr(rw).Time, "000000") & ">" & ptlyr(rw).Text & vbCrLf
                ptxtLyr.Text &= vbTab
                For el As Integer = 0 To UBound(ptlyr(rw).EL)
                    ptxtLyr.Text &= "<>"
                    ptxtLyr.Text &= Format(ptlyr(rw).EL(el).Time, "000000") & ">" & ptlyr(rw).EL(el).Text
                Next
                ptxtLyr.Text &= vbCrLf
            Next
        Catch ex As Exception
            Return -1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Serializes gTSpf into gTextSpf: each row is the time as six digits plus the text, then
    ''' Chr(1)Chr(2), then its elements as time plus word separated by Chr(2)Chr(1), with rows
    ''' joined by CRLF. For example, "012345Hello world " + Chr(1)Chr(2) + "012345Hello " +
    ''' Chr(2)Chr(1) + "012800world ".
    ''' </summary>
    Public Function WriteTbSPF() As Long 'crea il file spf x io

        Dim pText As String = ""
        Try
            For rw As Integer = 1 To UBound(gTSpf)
                ' The "000000" format gives a fixed width only for times below 1000000 ms; longer
                ' times take more digits.
                pText &= Format(gTSpf(rw).Time, "000000") & gTSpf(rw).Text & Chr(1) & Chr(2)
                For el As Integer = 0 To UBound(gTSpf(rw).EL)
                    pText &= Format(gTSpf(rw).EL(el).Time, "000000") & gTSpf(rw).EL(el).Text
                    If el < UBound(gTSpf(rw).EL) Then pText &= Chr(2) & Chr(1)
                Next
                If rw < UBound(gTSpf) Then pText &= vbCrLf
            Next
            gTextSpf = pText

            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes "*+*", then pCod, then pAdd padded or cut to exactly 60 characters, then pSpc, into
    ''' spf.vtc. It returns 0, or -1 on any I/O error.
    ''' </summary>
    Public Function WriteFileSPC(ByVal pCod As String, ByVal pAdd As String, ByVal pSpc As String) As Integer

        Dim pText As String = ""
        Try
            Dim W As String = Space(60)
            ' Padding before cutting makes the message field exactly 60 characters, whether pAdd
            ' is shorter or longer than that.
            W = (pAdd & W).Substring(0, 60)
            pText = "*+*" & pCod & W
            pText &= pSpc

            ' Crea un UTF8Encoding che non utilizza BOM
            Dim encoding As New UTF8Encoding(False) ' False indica che non vogliamo il BOM

            ' BinaryWriter.Write(String) puts a length prefix before the UTF-8 bytes, so readers
            ' must skip it. FileMode.Create replaces any earlier spf.vtc, so the last call in a
            ' run decides the file's content.
            Using writer As BinaryWriter = New BinaryWriter(File.Open("spf.vtc", FileMode.Create), encoding)
                writer.Write(pText)
            End Using
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Called once per search result with the best track so far. With no best track yet, it returns
    ''' pItem only if its lyrics load, storing the response in gWebLyr; otherwise it returns
    ''' Nothing, so the next result is tried as the first. Later candidates must pass a name test
    ''' against the search words and lie closer to gDurata, and their lyrics must load before they
    ''' replace pLast.
    ''' </summary>
    Public Function GetTheBestTrack(ByVal pItem As ClsSpfAlb, ByVal pLast As ClsSpfAlb) As ClsSpfAlb
        Dim nPar As Integer = 0
        Dim nPar2 As Integer = 0
        If pLast Is Nothing Then 'primo giro prima triade
            Dim wLy As String = GetWebLyrics(pItem.id)
            If wLy.Substring(0, 5) <> "**err" Then
                'trovato il primo
                gWebLyr = wLy
                Return pItem
            End If
            Return Nothing
        End If
        nPar = 0
        Dim aW() As String = Split(pItem.name.Trim, " ")
        For i As Integer = 0 To UBound(aW)
            If aW(i).Trim <> "" Then
                nPar2 += 1
                If InStr(gSWords.ToLower, aW(i).ToLower) > 0 Then nPar += 1
            End If
        Next
        ' A name word counts when it appears anywhere inside the search words. A 4-word name needs
        ' at least 2 hits, since 1 < 4 - 2 rejects it, and no hits always keeps pLast.
        If nPar = 0 Or nPar < nPar2 - 2 Then Return pLast
        Dim wDiff As Long = Math.Abs(pLast.duration_ms - gDurata)
        ' A candidate replaces pLast only when strictly closer to the target duration. With
        ' gDurata 200000, pLast at 203000 and pItem at 201000, pItem is tried.
        If Math.Abs(pItem.duration_ms - gDurata) < wDiff Then 'se è più vicino alla lunghezza del vtc
            Dim wLy As String = GetWebLyrics(pItem.id)
            If wLy.Substring(0, 5) <> "**err" Then
                Return pItem
            Else
                Return pLast
            End If
        End If
        Return pLast

    End Function
    ''' <summary>
    ''' Collects the VTT and lyric words whose normalized form is longer than two characters,
    ''' uppercases and sorts both lists, and counts matching pairs in one merge pass. Each word is
    ''' paired at most once, so duplicates count only as often as they appear in both lists. The
    ''' result is the matched share of VTT words in whole percent.
    ''' </summary>
    Public Function CompareSortedWords() As Integer ' pcs.0 di parole omogenee Restituisce le % di omogeneità
        Dim lstVttWords As New List(Of String)
        Dim lstSPTWords As New List(Of String)
        Dim wW As String

        For iV As Integer = 1 To UBound(gTLyr)
            For iv2 As Integer = 0 To UBound(gTLyr(iV).EL)
                wW = NormalizzaKey(gTLyr(iV).EL(iv2).Text)
                If Len(wW) > 2 Then
                    wW = UCase(wW)
                    lstVttWords.Add(wW)
                End If
            Next
        Next
        For iV As Integer = 1 To UBound(gTSpf)
            For iv2 As Integer = 0 To UBound(gTSpf(iV).EL)
                wW = NormalizzaKey(gTSpf(iV).EL(iv2).Text)
                If Len(wW) > 2 Then
                    wW = UCase(wW)
                    lstSPTWords.Add(wW)
                End If
            Next
        Next

        ' Contatore per le parole in comune
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim indexSegnaposto As Integer = 0


        ' Ordina le liste
        lstVttWords.Sort()
        lstSPTWords.Sort()

        ' Confronta le liste e cerca le parole in comune
        While i <= lstVttWords.Count - 1 AndAlso j <= lstSPTWords.Count - 1

            If lstVttWords(i) < lstSPTWords(j) Then
                ' La parola in list1 viene prima di quella in list2
                i += 1
            ElseIf lstVttWords(i) > lstSPTWords(j) Then
                ' La parola in list2 viene prima di quella in list1
                j += 1
            Else
                ' Le parole sono uguali, quindi sono parole in comune
                indexSegnaposto += 1
                i += 1
                j += 1

            End If
        End While
        ' With integer division, 40 matches out of 50 VTT words give 80, and 29 out of 50 give 58.
        indexSegnaposto = (indexSegnaposto * 100) \ lstVttWords.Count

        Return indexSegnaposto
    End Function
    ''' <summary>
    ''' Keeps digits and any character whose upper and lower case differ, so accented letters
    ''' survive, unlike in JustXcompare. For example, "l'Amore," becomes "lAmore".
    ''' </summary>
    Public Function NormalizzaKey(ByVal ppS As String) As String
        Dim pSn As String = ""
        Dim ic As Integer
        Dim pC As String
        Dim pS As String = Trim(ppS)

        For ic = 1 To Len(pS)
            Select Case Asc(Mid(pS, ic))
                Case 48 To 57  ' Numeri
                    pC = Mid(pS, ic, 1)
                    pSn &= pC
                Case Else
                    pC = Mid(pS, ic, 1)
                    ' Punctuation, spaces and symbols have no separate case forms, so this test
                    ' drops them.
                    If UCase(pC) <> LCase(pC) Then
                        pSn &= pC
                    End If
            End Select
        Next ic
        pS = pSn
        Return pS
    End Function

End Module
