<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The rules the jobs rest on, called on Module1 in the order Main calls them.</summary>
Public Class RulesTests
    Public Sub New()
        ' Tests here share Module1's globals, so every one starts from the same values.
        gSvantaggi = 0 : gTimeDiff = 0 : gFirstRow = 0 : gDemo = False
    End Sub

    Private Shared Sub LoadVttText(ByVal ParamArray lines() As String)
        gVTTi = Path.GetTempFileName()
        ' Joins with CRLF and ends with one, as a VTT file saved on Windows would.
        File.WriteAllText(gVTTi, String.Join(vbCrLf, lines) & vbCrLf)
        LoadVTT(gVTTi)
    End Sub

    Private Shared Function Lyrics(ByVal syncType As String, ByVal ParamArray rows() As String) As ClsLyr
        Dim lyr As New ClsLyr With {.syncType = syncType, .lines = New List(Of ClsLyrRow)}
        For Each row As String In rows
            ' Each row is "milliseconds|words".
            Dim parts() As String = row.Split("|"c)
            lyr.lines.Add(New ClsLyrRow With {.startTimeMs = CLng(parts(0)), .words = parts(1)})
        Next
        Return lyr
    End Function

    <Fact>
    Public Sub VttCuesBecomeRowsOfUnderlinedWords()
        LoadVttText("WEBVTT", "", "00:01.500 --> 00:02.000", "<u>Sun</u> rises", "",
                    "00:02.250 --> 00:03.000", "Sun <u>rises</u>", "", "01:02.100 --> 01:03.000", "<u>Night</u>")
        ' The two cues with the same words merge into row 1, so three cues give rows 1 and 2.
        Assert.Equal(2, UBound(gTLyr))
        Assert.Equal(1500L, gTLyr(1).Time)
        Assert.Equal("Sun rises ", gTLyr(1).Text)
        ' Each underlined word becomes an element carrying its cue's start time: 00:02.250 gives
        ' 2250.
        Assert.Equal(2250L, gTLyr(1).EL(1).Time)
        Assert.Equal("rises ", gTLyr(1).EL(1).Text)
        Assert.Equal(62100L, gTLyr(2).Time)
        ' 01:02.100 gives 60000 + 2100 = 62100 ms.
        Assert.Equal("Night ", gTLyr(2).EL(0).Text)
    End Sub

    <Fact>
    Public Sub LyricRowsKeepLabelsDropNotesAndStopForTheDemo()
        gSL = Lyrics("LINE_SYNCED", "1000|(Chorus two)", "2000|♪", "3000|♪ Go  far away", "60000|Late")
        ' A row that is only ♪ is dropped, a leading ♪ and doubled spaces are removed, and a
        ' bracketed label stays one element.
        Assert.Equal(0L, UpdateLyrics())
        Assert.Equal(3, UBound(gTSpf))
        Assert.Equal("(Chorus two)", gTSpf(1).EL(0).Text)
        Assert.Equal(0, UBound(gTSpf(1).EL))
        Assert.Equal(3000L, gTSpf(2).Time)
        Assert.Equal({"Go ", "far ", "away "}, gTSpf(2).EL.Select(Function(e) e.Text))
        gDemo = True
        UpdateLyrics()
        ' Demo mode drops the row at 60000.
        Assert.Equal(2, UBound(gTSpf))
        gSL.syncType = "UNSYNCED"
        ' Only LINE_SYNCED lyrics are accepted; anything else returns -801.
        Assert.Equal(-801L, UpdateLyrics())
    End Sub

    <Fact>
    Public Sub MatchOffsetAndSync()
        LoadVttText("WEBVTT", "", "00:04.000 --> 00:04.500", "<u>Go</u> far away", "00:04.500 --> 00:05.000", "Go <u>far</u> away",
                    "00:05.000 --> 00:05.500", "Go far <u>away</u>", "00:07.000 --> 00:07.500", "<u>come</u> back now",
                    "00:07.500 --> 00:08.000", "come <u>back</u> now", "00:08.000 --> 00:08.500", "come back <u>now</u>")
        gSL = Lyrics("LINE_SYNCED", "1000|(Chorus)", "3000|Go far away", "6000|come back home again")
        UpdateLyrics()
        ' far, away, come and back of the VTT's five words longer than two characters are sung.
        Assert.Equal(80, CompareSortedWords())
        Assert.Equal(0L, BeccaLaDiff())
        ' The lyric row at 3000 against the VTT's "Go" at 4000 gives a 1000 ms shift.
        Assert.Equal(1000L, gTimeDiff)
        Assert.Equal(20L, gSvantaggi)
        For i As Integer = 1 To UBound(gTSpf)
            ' The test applies the shift itself before syncing, in Main's order.
            gTSpf(i).Time += gTimeDiff
        Next
        ' "again" gets no VTT word and takes the time of the word before it.
        Assert.Equal(1, SyncRecoSpf())
        Assert.Equal({4000L, 4500L, 5000L}, gTSpf(2).EL.Select(Function(e) e.Time))
        ' "home" and "again" both end up at 8000, the time of the last matched word.
        Assert.Equal({7000L, 7500L, 8000L, 8000L}, gTSpf(3).EL.Select(Function(e) e.Time))
    End Sub

    <Fact>
    Public Sub OutputTableAndFile()
        gSL = Lyrics("LINE_SYNCED", "12000|Hi you", "15000|(Bye)")
        UpdateLyrics()
        ' Sets the word times by hand in place of SyncRecoSpf.
        gTSpf(1).EL(0).Time = 12000 : gTSpf(1).EL(1).Time = 12500
        Assert.Equal(0L, WriteTbSPF())
        Assert.Equal("012000Hi you" & Chr(1) & Chr(2) & "012000Hi " & Chr(2) & Chr(1) & "012500you " & vbCrLf &
                     "015000(Bye)" & Chr(1) & Chr(2) & "000000(Bye)", gTextSpf)
        Dim dir As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = Path.GetTempPath()
        Try
            Assert.Equal(0, WriteFileSPC("ok", "00020", gTextSpf))
            Dim bytes() As Byte = File.ReadAllBytes("spf.vtc")
            ' The status is padded to 60 characters after the "*+*" marker and the two-letter
            ' result.
            Dim expected As String = "*+*ok" & "00020".PadRight(60) & gTextSpf
            ' A single length byte prefixes the text, holding its UTF-8 byte count.
            Assert.Equal(Text.Encoding.UTF8.GetByteCount(expected), CInt(bytes(0)))
            Assert.Equal(expected, Text.Encoding.UTF8.GetString(bytes, 1, bytes.Length - 1))
            WriteFileSPC("er", New String("x"c, 70), "")
            ' 5 + 60 = 65: the 70-character status is cut to 60.
            Assert.Equal(65, File.ReadAllBytes("spf.vtc")(0))
        Finally
            Environment.CurrentDirectory = dir
        End Try
    End Sub
End Class
