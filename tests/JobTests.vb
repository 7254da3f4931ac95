''' <summary>Starts the stand-in in stubs/ once on a free loopback port and points both URL settings at it.</summary>
Public Class StubServer
    Implements IDisposable
    ''' <summary>
    ''' The stub's process, which runs until Dispose kills it.
    ''' </summary>
    Private ReadOnly stub As Process

    Public Sub New()
        ' Port 0 makes the OS choose a free loopback port. The probe is stopped at once so the
        ' stub can bind that port number.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        stub = Process.Start(New ProcessStartInfo("mono", "WebStub.exe " & port & " catalogue.json") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = JobTests.Bin})
        ' The stub prints its only line after listener.Start, so waiting for it keeps the tests
        ' from calling the port before it is served.
        stub.StandardOutput.ReadLine()
        ' Processes started later by RunBridge inherit this process's environment, so they see
        ' both URLs.
        Environment.SetEnvironmentVariable("KALYR_SEARCH_URL", "http://127.0.0.1:" & port & "/v1/search")
        Environment.SetEnvironmentVariable("KALYR_LYRICS_URL", "http://127.0.0.1:" & port & "/")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The stub loops forever and never exits by itself.
        stub.Kill()
    End Sub
End Class

''' <summary>One test a job: KaLyrBridge.exe run as the host runs it, and the window as Main opens it.</summary>
Public Class JobTests
    Implements IClassFixture(Of StubServer)
    ''' <summary>
    ''' The test binary folder, where WebStub.exe, catalogue.json, sample.vtt and KaLyrBridge.exe
    ''' are looked for.
    ''' </summary>
    Public Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' The first three arguments. The quotes keep the search text as one argument, and the trailing
    ''' space lets each test append the rest.
    ''' </summary>
    Private Const Song As String = "sample.vtt ""Paper Lanterns Mira Vale"" a "
    ''' <summary>
    ''' Separator between one word entry and the next in a row; the row text and its first word
    ''' entry are joined by Chr(1) &amp; Chr(2) instead.
    ''' </summary>
    Private Shared ReadOnly Sep As String = Chr(2) & Chr(1)

    Public Sub New(ByVal server As StubServer)
        ' xUnit builds a new instance for each test, but these module globals live for the whole
        ' run. RulesTests turns off parallel runs for the assembly, so these resets do not race.
        gSvantaggi = 0 : gTimeDiff = 0 : gFirstRow = 0 : gWebLyr = "" : gDemo = False : gAutoLine = False
    End Sub

    Private Shared Function NewFolder(ByVal token As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        ' Nothing writes no spp.json, and an empty string writes one with an empty token.
        ' FailuresWriteTheirCode expects 901 for the first and 900 for the second.
        If token IsNot Nothing Then File.WriteAllText(Path.Combine(dir, "spp.json"), "{""accessToken"":""" & token & """}")
        ' Each run gets its own random folder, so one run's spf.vtc cannot be read by another.
        File.Copy(Path.Combine(Bin, "sample.vtt"), Path.Combine(dir, "sample.vtt"))
        Return dir
    End Function

    ''' <summary>Returns the exit code (as Linux keeps it, the low byte), a colon and what spf.vtc holds.</summary>
    Private Shared Function RunBridge(ByVal args As String, Optional ByVal token As String = "made-up") As String
        Dim dir As String = NewFolder(token)
        Dim bridge As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Bin, "KaLyrBridge.exe") & """ " & args) With {
            .UseShellExecute = False, .WorkingDirectory = dir})
        bridge.WaitForExit()
        ' ReadString reads a string preceded by its length; OutputTableAndFile shows spf.vtc
        ' starts with one length byte.
        Using reader As New BinaryReader(File.OpenRead(Path.Combine(dir, "spf.vtc")))
            Return bridge.ExitCode & ":" & reader.ReadString()
        End Using
    End Function

    Private Shared Function Code(ByVal exitCode As Integer, ByVal result As String) As String
        ' Example: 900 And 255 = 132, so Code(900, "erVTT missing ") gives "132:*+*erVTT missing
        ' ". 901, 902, 904 and 911 become 133, 134, 136 and 143.
        Return (exitCode And 255) & ":*+*" & result
    End Function

    <Fact>
    Public Sub AutomaticWordSync()
        ' The mode is x, with 30 as its count, no demo flag, and a track duration of 75000 ms.
        Dim out As String = RunBridge(Song & "x 30 x 75000")
        Assert.StartsWith(Code(0, "ok00020 "), out)
        ' Each row is a six-digit millisecond time, the row text, then one time-plus-word entry
        ' for each word.
        Assert.Contains(vbCrLf & "015000Paper lanterns rise above the bay" & Chr(1) & Chr(2) & "015000Paper " & Sep & "015600lanterns " & Sep, out)
        ' These words have no VTT match, so each takes the time before it, which for the first is
        ' the row's own time.
        Assert.Contains(vbCrLf & "041000Sing it low" & Chr(1) & Chr(2) & "041000Sing " & Sep & "041000it ", out)
    End Sub

    <Fact>
    Public Sub LineModeAndAutoFallbackTimeOnlyEachRowsFirstWord()
        ' "A" with at most 0 unsynced words falls back to line mode: "Sing it low" has no VTT words.
        For Each mode As String In {"L 30", "A 0"}
            Dim out As String = RunBridge(Song & mode & " x 75000")
            Assert.StartsWith(Code(0, "ok"), out)
            ' In line mode only the first word gets the row time; the others stay 000000.
            Assert.Contains(vbCrLf & "020000Every light a wish we sent away" & Chr(1) & Chr(2) & "020000Every " & Sep & "000000light ", out)
        Next
    End Sub

    <Fact>
    Public Sub DemoStopsBeforeSixtySeconds()
        Dim out As String = RunBridge(Song & "x 30 D 75000")
        Assert.StartsWith(Code(0, "ok"), out)
        ' With D, rows from 60000 ms on are dropped, so the last CRLF-separated row is the one at
        ' 51000.
        Assert.StartsWith("051000Paper hearts that never fear the flames" & Chr(1) & Chr(2) & "051000Paper ", out.Split({vbCrLf}, 0).Last())
    End Sub

    <Fact>
    Public Sub TrackChoiceSkipsNoLyricsAndPrefersTheNearerDuration()
        gToken = "made-up" : gSWords = "Paper Lanterns Mira Vale"
        ' Each pair is a duration in ms and the id expected for it: 75000 picks the studio take,
        ' 150000 the live one.
        For Each choice In {({75000L, "3xPaperLanternsMiraVa01"}), ({150000L, "7qPaperLanternsMiraLive"})}
            gDurata = choice(0) : gWebLyr = ""
            GetWebSearch(gSWords)
            Dim best As ClsSpfAlb = Nothing
            For Each xItem As ClsSpfAlb In gSpfSearch.tracks.items
                ' Folds the items pairwise, keeping the better of each item and the best so far,
                ' starting from Nothing.
                best = GetTheBestTrack(xItem, best)
            Next
            ' Salt Road lasts 150000 ms but its title is not in the search text.
            Assert.Equal(choice(1), best.id)
        Next
    End Sub

    <Fact>
    Public Sub FailuresWriteTheirCode()
        ' Failures in order: a missing VTT, too few arguments, no spp.json, an empty token, a
        ' track without lyrics, a non-synced track, and a duration with no close track.
        Assert.StartsWith(Code(900, "erVTT missing "), RunBridge("missing.vtt x a x 30 x 1"))
        Assert.StartsWith(Code(901, "erTok> "), RunBridge("sample.vtt x a"))
        Assert.StartsWith(Code(901, "erTok> "), RunBridge(Song & "x 30 x 1", Nothing))
        Assert.StartsWith(Code(900, "er"), RunBridge(Song & "x 30 x 1", ""))
        Assert.StartsWith(Code(902, "er"), RunBridge("sample.vtt ""Ember Hymn"" a x 30 x 1"))
        Assert.StartsWith(Code(904, "errlyr*Update Lyrics*"), RunBridge("sample.vtt ""Salt Road"" a x 30 x 1"))
        Assert.StartsWith(Code(911, "errlyr*Compare<60="), RunBridge(Song & "x 30 x 190000"))
    End Sub

    <Fact>
    Public Sub WindowDoesEachStep()
        ' Sets directly the globals that Main would set from its arguments.
        gToken = "made-up" : gLinea = "x" : cMaxNoLinea = 30 : gDurata = 75000 : gSWords = "Paper Lanterns Mira Vale"
        gVTTi = Path.Combine(Bin, "sample.vtt")
        LoadVTT(gVTTi)
        Dim dir As String = Environment.CurrentDirectory
        ' The window writes spf.vtc into the current directory, so it is moved to a fresh folder
        ' and restored in Finally.
        Environment.CurrentDirectory = NewFolder(Nothing)
        Try
            Using frm As New Form1
                frm.Show()
                ' Ember Hymn has no lyrics: no track is chosen.
                frm.TxtSearch.Text = "Ember Hymn"
                frm.BtnSearch.PerformClick()
                Assert.Equal("Track: None", frm.LblTrackId.Text)
                frm.TxtSearch.Text = gSWords
                frm.BtnSearch.PerformClick()
                Assert.StartsWith("Track: 3xPaperLanternsMiraVa01", frm.LblTrackId.Text)
                frm.BtnGetLyr.PerformClick()
                Assert.Contains("""syncType"": ""LINE_SYNCED""", frm.TxtPageSearch.Text)
                frm.BtnUpdLyr.PerformClick()
                Assert.Equal("TimeDiff: 3000", frm.LblStatus.Text)
                Assert.Contains("015000>Paper lanterns rise above the bay " & vbCrLf, frm.TxtLyr.Text)
                Assert.Contains("008000>(Intro)" & vbCrLf, frm.TxtSpf.Text)
                frm.BtnWriteLyr.PerformClick()
                Using reader As New BinaryReader(File.OpenRead("spf.vtc"))
                    ' The window writes the same header that the command-line run writes.
                    Assert.StartsWith("*+*ok00020 ", reader.ReadString())
                End Using
            End Using
        Finally
            Environment.CurrentDirectory = dir
        End Try
    End Sub
End Class
