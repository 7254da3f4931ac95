' Drives a search-and-lyrics workflow from a form, passing data between buttons through shared
' module-level variables. A search lists the track items found, takes one as the chosen track and
' stores its id, name, duration and popularity. Fetching lyrics reads that stored id. Updating
' shifts line times and may switch to whole-line timing. Writing saves the results. Option Compare
' Text makes the string comparisons here case-insensitive.
Option Compare Text
Public Class Form1
    Private Sub Button1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub BtnSearch_Click(sender As Object, e As EventArgs) Handles BtnSearch.Click
        Dim strReply As String
        Dim idx As Integer
        Dim top As ClsSpfAlb
        LblTrackId.Text = "Track: None"
        TxtTracks.Text = ""
        strReply = GetWebSearch(TxtSearch.Text)
        TxtPageSearch.Text = strReply
        ' A reply starting with "**err**" marks a failed search, and gSpfSearch is read only when
        ' the reply does not start that way.
        If (Mid(strReply, 1, 7) <> "**err**") Then
            idx = 0 : top = Nothing
            For Each Alb As ClsSpfAlb In gSpfSearch.tracks.items
                If (Alb.type = "track") Then
                    ' GetTheBestTrack is called only while top is still Nothing, so once it
                    ' returns a track, the remaining items are only listed.
                    If (top Is Nothing) Then
                        top = GetTheBestTrack(Alb, top)
                    End If
                    idx += 1
                    TxtTracks.Text &= "Tk:" & Format(idx) & " " & Alb.id & " - " &
                    "Durata: " & Format(Alb.duration_ms) & "  " & Alb.name & "/ pop:" & Format(Alb.popularity) & vbCrLf
                End If
            Next
            ' When no track was chosen, the label shows None but gTrackId and the related values
            ' keep what the previous search set.
            If (top Is Nothing) Then Exit Sub
            gTrackId = top.id
            gPopSPF = top.popularity
            gNameSPF = top.name
            gDurationSPF = top.duration_ms

            LblTrackId.Text = "Track: " & gTrackId &
            "  **" & Format(gDurationSPF) & "/" & gNameSPF & "/ pop:" & Format(gPopSPF) & "**"
        End If
    End Sub

    Private Sub BtnDF_Click(sender As Object, e As EventArgs)
        Dim url As String = "https://open.spotify.com/get_access_token/"

        Try
            Using webClient As New System.Net.WebClient
                webClient.DownloadFile(url, "D:\qqq.json")
            End Using
        Catch ex As Exception
            Stop
        End Try

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Width = 920 : Me.Height = 550
        ' The search box starts with the text stored in gSWords.
        TxtSearch.Text = gSWords
    End Sub

    Private Sub BtnGetLyr_Click(sender As Object, e As EventArgs) Handles BtnGetLyr.Click
        Dim strReply As String = ""

        ' A non-empty gWebLyr is shown instead of fetching the lyrics for gTrackId.
        If (gWebLyr <> "") Then
            strReply = gWebLyr
        Else
            strReply = GetWebLyrics(gTrackId)
        End If
        TxtPageSearch.Text = strReply

    End Sub

    Private Sub BtnUpdLyr_Click(sender As Object, e As EventArgs) Handles BtnUpdLyr.Click
        Dim l As Integer = 0, l1 As Integer = 0
        Dim Ris As Long

        Ris = UpdateLyrics() ' Parsifica le lyricss 
        If (Ris <> 0) Then Stop
        ' A word-comparison score below 60 writes an "errlyr" file and ends the process with exit
        ' code 911.
        If (CompareSortedWords() < 60) Then
            Call WriteFileSPC("errlyr", "*Compare<60*", "")
            Environment.ExitCode = 911
            Environment.Exit(Environment.ExitCode)
        End If
        Ris = BeccaLaDiff() : If (Ris <> 0) Then Stop
        LblStatus.Text = "TimeDiff: " & Format(gTimeDiff)

        Dim t1Spf = gTSpf

        ' The loop starts at 1, so element 0 is never shifted. For example, a line at 1000 with
        ' gTimeDiff 250 moves to 1250, and in line mode its first element gets the same time.
        For l = 1 To UBound(gTSpf)
            gTSpf(l).Time += gTimeDiff
            If (gLinea = "L") Then gTSpf(l).EL(0).Time = gTSpf(l).Time
        Next
        If (gLinea <> "L") Then
            Ris = SyncRecoSpf() : If (Ris < 0) Then Stop
            If (Ris > 0) Then
                LblTrackId.Text &= " Zero:" & Format(Ris)
                ' Above cMaxNoLinea, with gAutoLine set, timing falls back to whole lines: each
                ' line's first element takes the line time and the rest are zeroed.
                If (Ris > cMaxNoLinea AndAlso gAutoLine) Then
                    ' Riconverte tutto a Linea
                    gLinea = "L" : gTSpf = t1Spf
                    For l = 1 To UBound(gTSpf)
                        gTSpf(l).EL(0).Time = gTSpf(l).Time
                        For l1 = 1 To UBound(gTSpf(l).EL)
                            gTSpf(l).EL(l1).Time = 0
                        Next
                    Next
                End If
            End If
        End If

        Ris = DisplayLyr(gTLyr, TxtLyr) : If (Ris <> 0) Then Stop
        Ris = DisplayLyr(gTSpf, TxtSpf) : If (Ris <> 0) Then Stop

    End Sub


    Private Sub BtnWriteLyr_Click(sender As Object, e As EventArgs) Handles BtnWriteLyr.Click
        If (WriteTbSPF() < 0) Then Stop
        ' The gSvantaggi value is padded to five digits, so 42 becomes "00042".
        If (WriteFileSPC("ok", Format(gSvantaggi, "00000"), gTextSpf) < 0) Then Stop

    End Sub
End Class
