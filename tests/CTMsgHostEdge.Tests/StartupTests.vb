''' <summary>
''' Each test resets the databases, stores settings, then starts the host and reads the first
''' message it writes. Settings have to be stored before HostProcess is constructed, because the
''' checked message is the one the host sends at startup. The tests cover plain and shifted-hex
''' settings, and which blocks count as active for the current user and time. They also check that
''' bad input is ignored, that closing standard input ends the process, and that failures are
''' logged, with an oversized log starting over.
''' </summary>
Public Class StartupTests

    ''' <summary>
    ''' The hex test swaps these single quotes for double quotes before encoding, so both quote
    ''' styles reach the host.
    ''' </summary>
    Private Const Plain As String = "{'blocks':{'Social':{'enabled':'true','users':'all','type':'continuous','startTime':'2020,1,1,0,0','break':'none','lock':'none','web':['example.com','example.org'],'exceptions':[],'apps':[]}},'loadSettings':{'statsEnabled':'true','blockCharity':'true'},'additional':{'paused':'true','proStatus':'pro'}}"

    ''' <summary>
    ''' Both settings formats must give these values. blockEmbedded and ignoreIncognito are false
    ''' although Plain never sets them, and isPro carries the proStatus text unchanged.
    ''' </summary>
    Private Shared Sub AssertStartMessage(message As JObject)
        Assert.Equal("5", message("version").ToString())
        Assert.Equal({"example.com", "example.org"}, message("blockListInfo")("blocks")("Social")("blockList").Values(Of String)())
        Assert.Equal("true", message("statsEnabled").ToString())
        Assert.Equal("true", message("blockCharity").ToString())
        Assert.Equal("false", message("blockEmbedded").ToString())
        Assert.Equal("true", message("paused").ToString())
        Assert.Equal("pro", message("isPro").ToString())
        Assert.Equal("false", message("ignoreIncognito").ToString())
    End Sub

    <Fact>
    Public Sub FirstMessageCarriesTheStoredBlocksAndFlags()
        ResetDatabases()
        StoreSettings(Plain)
        Using host As New HostProcess()
            AssertStartMessage(host.NextMessage())
        End Using
    End Sub

    <Fact>
    Public Sub SettingsInTheShiftedHexFormAreRead()
        ResetDatabases()
        Dim key As Integer = 7
        ' Each UTF-8 byte is shifted by the key, wrapping at 256, and written as two hex digits.
        ' For example, '{' (0x7B) becomes 0x82, written "82", and 0xFB wraps to "02".
        Dim hex = String.Concat(Text.Encoding.UTF8.GetBytes(Plain.Replace("'", """")).Select(Function(b) ((b + key) Mod 256).ToString("X2")))
        ' Written with Execute rather than StoreSettings, so the stored value is the "CTB07"
        ' prefix followed by the shifted hex.
        Execute("app", "INSERT INTO settings (key, value) VALUES ('settings', @p0)", "CTB07" & hex)
        Using host As New HostProcess()
            AssertStartMessage(host.NextMessage())
        End Using
    End Sub

    <Fact>
    Public Sub OnlyActiveBlocksForThisUserListTheirSites()
        ResetDatabases()
        ' Times are relative to Now. DayOfWeek gives Sunday as 0, so "tomorrow" after Saturday (6)
        ' wraps to 0. entryNow runs from 5 minutes ago to 5 minutes ahead, while entryLater only
        ' starts in 3 minutes.
        Dim t As Date = Now
        Dim today As Integer = t.DayOfWeek
        Dim entryNow As String = "{'startTime':'" & today & "," & HM(t.AddMinutes(-5)) & "','endTime':'0," & HM(t.AddMinutes(5)) & "','break':'none'}"
        Dim entryLater As String = "{'startTime':'" & today & "," & HM(t.AddMinutes(3)) & "','endTime':'0," & HM(t.AddMinutes(8)) & "','break':'none'}"
        Dim entryTomorrow As String = "{'startTime':'" & (today + 1) Mod 7 & "," & HM(t.AddMinutes(-5)) & "','endTime':'0," & HM(t.AddMinutes(5)) & "','break':'none'}"
        ' The 70000-site block is missing from the names expected below, as are both blocks keyed
        ' by ReservedId.
        Dim huge As String = String.Join("','", Enumerable.Range(0, 70000).Select(Function(i) "site" & i & ".test"))
        Dim blocks = FirstBlocks("{'blocks':{" &
            "'continuous':" & Block() & "," &
            "'huge':" & Block("", huge) & "," &
            "'scheduled-now':" & Block(",'type':'scheduled','schedule':[" & entryLater & "," & entryNow & "]") & "," &
            "'scheduled-later':" & Block(",'type':'scheduled','schedule':[" & entryLater & "]") & "," &
            "'scheduled-tomorrow':" & Block(",'type':'scheduled','schedule':[" & entryTomorrow & "]") & "," &
            "'disabled':" & Block(",'enabled':'false'") & "," &
            "'custom-me':" & Block(",'users':'custom','customUsers':['" & UserName & "']") & "," &
            "'custom-other':" & Block(",'users':'custom','customUsers':['someone-else']") & "," &
            "'allcustom-me':" & Block(",'users':'allcustom','customUsers':['" & UserName & "']") & "," &
            "'allcustom-other':" & Block(",'users':'allcustom','customUsers':['someone-else']") & "," &
            "'" & ReservedId & "':" & Block() & ",'" & ReservedId & ",2':" & Block() & "}}")

        ' Assert.Equal compares sequences, so the order of the block names matters as well as
        ' their presence.
        Assert.Equal({"continuous", "scheduled-now", "scheduled-later", "scheduled-tomorrow", "disabled", "custom-me", "custom-other", "allcustom-me", "allcustom-other"},
                     blocks.Properties().Select(Function(p) p.Name))
        ' The active blocks include allcustom-other but not allcustom-me, so a listed user is
        ' excluded under 'allcustom'. scheduled-now counts as active even though its current entry
        ' is second in the schedule.
        For Each active In {"continuous", "scheduled-now", "custom-me", "allcustom-other"}
            Assert.Equal({"site.test"}, blocks(active)("blockList").Values(Of String)())
            Assert.Equal({"free.site.test"}, blocks(active)("exceptionList").Values(Of String)())
            Assert.Equal({"Site*"}, blocks(active)("titleList").Values(Of String)())
            Assert.Equal("none", blocks(active)("lock").ToString())
        Next
        ' Inactive blocks still appear, but with an empty blockList and an empty lock.
        For Each inactive In {"scheduled-later", "scheduled-tomorrow", "disabled", "custom-other", "allcustom-me"}
            Assert.Empty(blocks(inactive)("blockList"))
            Assert.Equal("", blocks(inactive)("lock").ToString())
        Next
    End Sub

    <Fact>
    Public Sub HostIgnoresBadMessagesAndStopsWhenThePipeCloses()
        ResetDatabases()
        StoreSettings(Plain)
        Dim commandLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "blocker-commands.txt")
        File.Delete(commandLog)
        Using host As New HostProcess()
            Assert.NotNull(host.NextMessage())
            ' Three bad inputs: an empty message, text without quotes, and 2046 a's that
            ' JsonConvert.ToString quotes to 2048 bytes. The host must still be running one second
            ' later.
            host.SendRaw(New Byte() {})
            host.SendRaw(Text.Encoding.UTF8.GetBytes("no-quotes"))
            host.SendRaw(Text.Encoding.UTF8.GetBytes(JsonConvert.ToString(New String("a"c, 2046))))
            Thread.Sleep(1000)
            Assert.False(host.Process.HasExited)
            ' Back to back in one write: an oversized message, a name with multibyte characters.
            host.Send(New String("a"c, 2047), "start-block@Büro", "pause")
            Dim waited As Integer = 0
            ' Polls every 100 ms for up to 100 rounds, about ten seconds, until the log has two
            ' lines.
            While (Not File.Exists(commandLog) OrElse File.ReadAllLines(commandLog).Length < 2) AndAlso waited < 100
                Thread.Sleep(100)
                waited += 1
            End While
            ' The lines are sorted because the host may write them in either order. The name with
            ' the multibyte 'ü' must arrive intact.
            Assert.Equal({"-pause" & vbTab & "CTMsgHostOrServiceHubHelper" & vbTab & "start", "-start" & vbTab & "Büro"}, File.ReadAllLines(commandLog).OrderBy(Function(l) l))
            ' Closing standard input must make the host exit within five seconds.
            host.Process.StandardInput.Close()
            Assert.True(host.Process.WaitForExit(5000))
        End Using
    End Sub

    <Fact>
    Public Sub FailuresAreLoggedAndAnOversizedLogStartsAgain()
        ResetDatabases()
        Dim logFolder As String = DataPath("logs")
        Dim logFile As String = logFolder & "\error.log"
        Directory.CreateDirectory(logFolder)
        ' A preset log one character over a million.
        File.WriteAllText(logFile, New String("x"c, 1000001))
        ' Invalid JSON still yields a start message, but with no blocks.
        StoreSettings("{not json")
        Using host As New HostProcess()
            Dim message = host.NextMessage()
            Assert.Empty(message("blockListInfo")("blocks"))
        End Using
        ' The log now begins with the host's header, so the old content was dropped. It also names
        ' Newtonsoft.Json from the parse failure.
        Dim log As String = File.ReadAllText(logFile)
        Assert.StartsWith("CTMsgHostEdge [", log)
        Assert.Contains("Newtonsoft.Json", log)

        ' "[]" is valid JSON but not an object. The log must keep the first run's text as its
        ' prefix and grow, so a log below the limit is appended to.
        StoreSettings("[]")
        Using host As New HostProcess()
            host.NextMessage()
        End Using
        Assert.StartsWith(log, File.ReadAllText(logFile))
        Assert.True(File.ReadAllText(logFile).Length > log.Length)
    End Sub
End Class
