''' <summary>
''' Checks when the host sends its block message again, and what it writes to data-browser.db from
''' stats, title and blocked messages. The recording tests send within one minute through
''' SendAndFlush and read the rows after the minute turns. The resend test reads messages with
''' MessageWhere until one matches.
''' </summary>
Public Class RecordingTests

    ''' <summary>
    ''' Reads messages until one passes the check, or Nothing when none does within the time.
    ''' </summary>
    Private Shared Function MessageWhere(host As HostProcess, check As Func(Of JObject, Boolean), seconds As Double) As JObject
        Dim deadline As Date = Now.AddSeconds(seconds)
        While Now < deadline
            ' Each wait gets only the time left, so the loop never runs past the deadline.
            ' Messages that fail the check are skipped.
            Dim message = host.NextMessage((deadline - Now).TotalSeconds)
            If message IsNot Nothing AndAlso check(message) Then Return message
        End While
        Return Nothing
    End Function

    <Fact>
    Public Sub MessageIsResentWhenSettingsChangeAndWhenABreakBegins()
        ResetDatabases()
        StoreSettings("{'blocks':{'first':" & Block() & "}}")
        Using host As New HostProcess()
            host.NextMessage()
            Thread.Sleep(1500)
            StoreSettings("{'blocks':{'second':" & Block() & "}}")
            ' After the row is replaced, a message naming the new block must arrive within 4 s
            ' without restarting the host.
            Assert.NotNull(MessageWhere(host, Function(m) m("blockListInfo")("blocks")("second") IsNot Nothing, 4))
        End Using

        ' A delay break of one minute that begins a few seconds from now.
        Dim breakStarts As Date = Now.AddSeconds(6)
        ' The one-minute delay break ends one minute after breakStarts, so it begins at
        ' breakStarts.
        StoreSettings("{'blocks':{'delayed':" & Block(",'break':'delay,x,m,1,delay," & Stamp(breakStarts.AddMinutes(1), True) & "'") & "}}")
        Using host As New HostProcess()
            ' Before the break the site is still blocked. The release message must come between 1
            ' s before and 2 s after breakStarts, with the break's length of 1 as its allowance.
            Assert.NotEmpty(host.NextMessage()("blockListInfo")("blocks")("delayed")("blockList"))
            Dim released = MessageWhere(host, Function(m) Not m("blockListInfo")("blocks")("delayed")("blockList").Any(), 12)
            Assert.NotNull(released)
            Assert.InRange(Now, breakStarts.AddSeconds(-1), breakStarts.AddSeconds(2))
            Assert.Equal("1", released("blockListInfo")("blocks")("delayed")("allowance").ToString())
        End Using
    End Sub

    ''' <summary>
    ''' Sends the messages within the minute and waits until the host has flushed them, after
    ''' the minute turns. Returns the start of the minute that they were sent in.
    ''' </summary>
    Private Shared Function SendAndFlush(ParamArray payloads As String()) As Long
        ' ResetDatabases waits until the second is at most 42, so the sends below fall within one
        ' minute.
        ResetDatabases()
        StoreSettings("{'blocks':{}}")
        Using host As New HostProcess()
            host.NextMessage()
            Dim sent As Date = MinuteStart(Now)
            For Each payload In payloads
                host.Send(payload)
            Next
            ' Sleeps until 63 s after the minute began, by which time the minute has turned and
            ' the host has written its rows.
            Thread.Sleep(sent.AddSeconds(63) - Now)
            Return Epoch(sent)
        End Using
    End Function

    <Fact>
    Public Sub UsageIsStoredOncePerKeyForTheMinute()
        ' Each message adds 2 seconds. The three spellings of example.com give 6 and other.test
        ' gives 2. Keys and titles are lowercased, and text after a second "@" is dropped.
        Dim minute As Long = SendAndFlush("stats@Example.com", "stats@example.com@ignored", "stats@EXAMPLE.com", "stats@other.test",
                                          "strictStats@strict.test", "titleStats@My Title", "titleStats@my title", "titleStrictStats@Strict Title")
        Dim rowsOf = Function(table As String, column As String) Rows("browser", "SELECT date, " & column & ", seconds, user FROM " & table & " ORDER BY " & column)
        Assert.Equal({minute & "|example.com|6|" & UserName, minute & "|other.test|2|" & UserName}, rowsOf("stats", "domain"))
        Assert.Equal({minute & "|strict.test|2|" & UserName}, rowsOf("statsStrict", "domain"))
        Assert.Equal({minute & "|my title|4|" & UserName}, rowsOf("statsTitle", "title"))
        Assert.Equal({minute & "|strict title|2|" & UserName}, rowsOf("statsTitleStrict", "title"))
    End Sub

    <Fact>
    Public Sub BlockedVisitsAreStoredWithTheirSecond()
        Dim minute As Long = SendAndFlush("blocked@Blocked.test", "blocked@other.test")
        Dim visits = Rows("browser", "SELECT domain, date, user FROM statsBlocked ORDER BY domain")
        ' Domains are stored lowercased, and each visit's date falls within the minute of sending,
        ' to the second.
        Assert.Equal({"blocked.test", "other.test"}, visits.Select(Function(v) v.Split("|"c)(0)))
        For Each visit In visits
            Assert.InRange(CLng(visit.Split("|"c)(1)), minute, minute + 59)
            Assert.Equal(UserName, visit.Split("|"c)(2))
        Next
    End Sub
End Class
