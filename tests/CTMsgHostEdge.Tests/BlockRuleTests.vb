''' <summary>
''' Runs the host exe on settings rows built from Block and checks the blockListInfo of its first
''' message against stored usage rows and the clock. Each test starts with ResetDatabases, which
''' waits until the second lies between 2 and 42. HM and Stamp drop seconds, so a time "10 minutes
''' ahead" is really 9 minutes and 18 to 58 seconds away, which keeps the whole-minute counts
''' asserted below fixed. The lock test reads lockTimeLeft, lock and password. The other tests read
''' allowance, allowanceRemaining and pomodoroPeriodState, and check whether the site sits in
''' blockList or allowanceUrlList.
''' </summary>
Public Class BlockRuleTests

    ''' <summary>
    ''' Builds the form the host sends for a password: "SHA256-" followed by the lowercase hex of
    ''' the UTF-8 hash, with the dashes that BitConverter puts between bytes removed.
    ''' </summary>
    Private Shared Function Sha256(value As String) As String
        Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
            Return "SHA256-" & BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(value))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    <Fact>
    Public Sub LocksReportTheirKindAndMinutesLeft()
        ResetDatabases()
        Dim t As Date = Now
        ' Weekday number of the day before, wrapping Sunday (0) round to 6.
        Dim yesterday As Integer = (t.DayOfWeek + 6) Mod 7
        ' A schedule entry on today's weekday that begins 3 minutes from now and ends 8 minutes
        ' from now.
        Dim entryLater As String = "{'startTime':'" & t.DayOfWeek & "," & HM(t.AddMinutes(3)) & "','endTime':'0," & HM(t.AddMinutes(8)) & "','break':'none'}"
        Dim blocks As String = "{'blocks':{" &
            "'window-inside':" & Block(",'lock':'window','window':'lock@" & HM(t.AddMinutes(-5)) & "@" & HM(t.AddMinutes(10)) & "'") & "," &
            "'window-outside':" & Block(",'lock':'window','window':'lock@" & HM(t.AddMinutes(5)) & "@" & HM(t.AddMinutes(10)) & "'") & "," &
            "'window-overnight':" & Block(",'lock':'window','window':'lock@" & HM(t.AddMinutes(10)) & "@" & HM(t.AddMinutes(5)) & "@" & yesterday & "'") & "," &
            "'unlock-outside':" & Block(",'lock':'window','window':'unlock@" & HM(t.AddMinutes(5)) & "@" & HM(t.AddMinutes(10)) & "'") & "," &
            "'schedule-lead':" & Block(",'type':'scheduled','lock':'schedule,5','schedule':[" & entryLater & "]") & "," &
            "'schedule-no-lead':" & Block(",'type':'scheduled','lock':'schedule,0','schedule':[" & entryLater & "]") & "," &
            "'delay-started':" & Block(",'lock':'delay,5,m,0,delay," & Stamp(MinuteStart(t).AddMinutes(10), True) & "'") & "," &
            "'delay-waiting':" & Block(",'lock':'delay,5,m,0,0,0,0,0,0,0,0'") & "," &
            "'until-date':" & Block(",'lock':'" & Stamp(t.AddMinutes(10)) & "'") & "," &
            "'until-past':" & Block(",'lock':'" & Stamp(t.AddMinutes(-1)) & "'") & "," &
            "'password':" & Block(",'lock':'password','password':'block secret'") & "," &
            "'spassword':" & Block(",'lock':'spassword'") & "," &
            "'random-text':" & Block(",'lock':'randomText','randomTextLength':'40'") & "}," &
            "'loadSettings':{'password':'global secret','passwordStrict':'PASSWORD_STRICT'}}"
        ' The PASSWORD_STRICT placeholder lets the same blocks be stored again below with other
        ' passwordStrict values.
        StoreSettings(blocks.Replace("PASSWORD_STRICT", "false"))
        Dim result As JObject
        Using host As New HostProcess()
            result = host.NextMessage()("blockListInfo")("blocks")
        End Using

        ' The expected values trace as follows. Locks that end 10 minutes ahead (window-inside,
        ' delay-started, until-date) give 9, because the end is 9 minutes and some seconds away.
        ' window-overnight began yesterday and ends 5 minutes ahead, giving 4. schedule-lead gives
        ' 7, counting to its entry's end 8 minutes ahead even though the entry starts only in 3.
        ' With 'schedule,0' the same not-yet-begun entry leaves the field empty.
        Dim expected = {("window-inside", "9"), ("window-outside", ""), ("window-overnight", "4"), ("unlock-outside", "9"),
                        ("schedule-lead", "7"), ("schedule-no-lead", ""), ("delay-started", "9"), ("delay-waiting", ""),
                        ("until-date", "9"), ("until-past", ""), ("password", ""), ("random-text", "")}
        For Each e In expected
            ' The failure message carries the whole block's JSON so a wrong field can be seen in
            ' context.
            Assert.True(e.Item2 = result(e.Item1)("lockTimeLeft").ToString(), e.Item1 & ": " & result(e.Item1).ToString())
        Next
        Assert.Equal("password", result("password")("lock").ToString())
        ' A 'password' lock sends the hash of the block's own password, while 'spassword' below
        ' gets the hash of the global password from loadSettings.
        Assert.Equal(Sha256("block secret"), result("password")("password").ToString())
        Assert.Equal(Sha256("global secret"), result("spassword")("password").ToString())
        Assert.Equal("spassword", result("spassword")("lock").ToString())
        Assert.Equal("randomText", result("random-text")("lock").ToString())
        Assert.Equal("40", result("random-text")("randomTextLength").ToString())
        ' randomTextLength is only filled for the randomText lock and stays empty for others.
        Assert.Equal("", result("password")("randomTextLength").ToString())

        ' Both the plain "true" and a list form of passwordStrict turn the spassword lock into
        ' "no-block-changes" and withhold the hash.
        For Each strict In {"true", "apps,newwebs"}
            StoreSettings(blocks.Replace("PASSWORD_STRICT", strict))
            Using host As New HostProcess()
                Dim spassword = host.NextMessage()("blockListInfo")("blocks")("spassword")
                Assert.Equal("no-block-changes", spassword("lock").ToString())
                Assert.Equal("", spassword("password").ToString())
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Usage of site.test and its apps: 40 s three minutes ago (50 on the site and its subdomains
    ''' less 10 on its exception), 50 s on the app two minutes ago, and 60 s eight minutes ago.
    ''' </summary>
    Private Shared Sub AddAllowanceUsage(t As Date)
        AddUsage("browser", "stats", "domain", t.AddMinutes(-3), "site.test", 40)
        AddUsage("browser", "stats", "domain", t.AddMinutes(-3), "free.site.test", 10)
        ' elsewhere.test matches no block's site, so it must not reduce any allowance.
        AddUsage("browser", "stats", "domain", t.AddMinutes(-3), "elsewhere.test", 60)
        AddUsage("helper", "statsApp", "file", t.AddMinutes(-2), "/usr/bin/game", 50)
        ' Eight minutes back, this row counts only for allowances whose reset lies further back
        ' than that.
        AddUsage("browser", "stats", "domain", t.AddMinutes(-8), "www.site.test/page", 60)
    End Sub

    <Fact>
    Public Sub AllowancesCountStoredUsageSinceTheirReset()
        ResetDatabases()
        Dim t As Date = Now
        AddAllowanceUsage(t)
        ' An entry that began 5 minutes ago and ends in 5, whose allowance resets at the
        ' schedule's start.
        Dim entryNow As String = "{'startTime':'" & t.DayOfWeek & "," & HM(t.AddMinutes(-5)) & "','endTime':'0," & HM(t.AddMinutes(5)) & "','break':'allowance,10,m,schedule,0,0,0'}"
        Dim reset5 As String = HM(t.AddMinutes(-5))
        Dim blocks = FirstBlocks("{'blocks':{" &
            "'rolling':" & Block(",'break':'allowance,10,m,5,0,0,0'") & "," &
            "'hours':" & Block(",'break':'allowance,1,h,5,0,0,0'") & "," &
            "'day':" & Block(",'break':'allowance,10,m,day,0," & HM(t.AddMinutes(-9)) & "'") & "," &
            "'week':" & Block(",'break':'allowance,10,m,week," & t.DayOfWeek & "," & reset5 & "'") & "," &
            "'week-before':" & Block(",'break':'allowance,10,m,week," & (t.DayOfWeek + 1) Mod 7 & ",0,0'") & "," &
            "'month':" & Block(",'break':'allowance,10,m,month,0,0,0'") & "," &
            "'schedule':" & Block(",'type':'scheduled','schedule':[" & entryNow & "]") & "," &
            "'minutes':" & Block(",'break':'10'") & "," &
            "'used-up':" & Block(",'break':'allowance,2,m,day,0," & HM(t.AddMinutes(-9)) & "'") & "," &
            "'minutes-used-up':" & Block(",'break':'2'") & "}}")

        ' In the last 5 minutes the blocks' site and app used 40 + 50 = 90 s, so a 10-minute
        ' allowance (600 s) keeps 510 and 'hours' keeps 3600 − 90. A reset 9 minutes ago, on
        ' tomorrow's weekday (almost a week back), and the month and plain-minutes forms also take
        ' in the 60 s from 8 minutes ago: 600 − 150 = 450. A 2-minute allowance is exceeded (120 −
        ' 150) and shows 0 rather than a negative number.
        Dim remaining = {("rolling", "600", "510"), ("hours", "3600", "3510"), ("day", "600", "450"), ("week", "600", "510"),
                         ("week-before", "600", "450"), ("month", "600", "450"), ("schedule", "600", "510"), ("minutes", "600", "450"),
                         ("used-up", "120", "0"), ("minutes-used-up", "120", "0")}
        For Each e In remaining
            Assert.True(e.Item2 & "/" & e.Item3 = blocks(e.Item1)("allowance").ToString() & "/" & blocks(e.Item1)("allowanceRemaining").ToString(), e.Item1 & ": " & blocks(e.Item1).ToString())
        Next
        ' While allowance is left, the site moves from blockList to allowanceUrlList and the title
        ' rule to allowanceTitleList. Exceptions stay listed. A used-up allowance puts the site
        ' back into blockList.
        Assert.Empty(blocks("rolling")("blockList"))
        Assert.Equal({"site.test"}, blocks("rolling")("allowanceUrlList").Values(Of String)())
        Assert.Equal({"free.site.test"}, blocks("rolling")("exceptionList").Values(Of String)())
        Assert.Equal({"Site*"}, blocks("rolling")("allowanceTitleList").Values(Of String)())
        Assert.Equal("none", blocks("rolling")("lock").ToString())
        Assert.Equal({"site.test"}, blocks("used-up")("blockList").Values(Of String)())
        Assert.Empty(blocks("used-up")("allowanceUrlList"))
    End Sub

    <Fact>
    Public Sub StrictRecordsCountAndUsedAllowancesReplaceTheLock()
        ResetDatabases()
        Dim t As Date = Now
        AddAllowanceUsage(t)
        ' Strict rows for the same site, app and title, kept in their own tables.
        AddUsage("browser", "statsStrict", "domain", t.AddMinutes(-4), "site.test", 15)
        AddUsage("helper", "statsAppStrict", "file", t.AddMinutes(-4), "game", 5)
        AddUsage("helper", "statsTitleStrict", "title", t.AddMinutes(-2), "site news", 30)
        Dim blocks = FirstBlocks("{'blocks':{'rolling':" & Block(",'break':'allowance,10,m,5,0,0,0','lock':'password','password':'p'") & "}," &
                                 "'loadSettings':{'statsStrict':'true','blockAllowance':'true'}}")
        ' 30 s below the 510 that the same rolling allowance keeps without strict rows.
        Assert.Equal("480", blocks("rolling")("allowanceRemaining").ToString())
        ' With blockAllowance on, a block using its allowance reports "break-usage" in place of
        ' its password lock and sends no password.
        Assert.Equal("break-usage", blocks("rolling")("lock").ToString())
        Assert.Equal("", blocks("rolling")("password").ToString())
    End Sub

    <Fact>
    Public Sub EarnedBreaksFollowWorkTimeAgainstBlockTime()
        ResetDatabases()
        Dim t As Date = Now
        ' Five minutes of editor use, 4 to 8 minutes ago (300 s), on an app that no block lists.
        For minute As Integer = 4 To 8
            AddUsage("helper", "statsApp", "file", t.AddMinutes(-minute), "/usr/bin/editor", 60)
        Next
        ' Two minutes on spent.test, which only the 'spent' block lists.
        AddUsage("browser", "stats", "domain", t.AddMinutes(-3), "spent.test", 60)
        AddUsage("browser", "stats", "domain", t.AddMinutes(-2), "spent.test", 60)
        ' The reset 9 minutes ago lets every row above count.
        Dim reward As String = ",'break':'reward,2,1,day,0," & HM(t.AddMinutes(-9)) & "'"
        Dim blocks = FirstBlocks("{'blocks':{'earned':" & Block(reward) & ",'spent':" & Block(reward, "spent.test") & "}}")
        ' earned is in a break with 2 minutes left and its site released. For spent, the 3 work
        ' minutes left equal the five editor minutes less the two spent on its site, and its site
        ' stays blocked.
        Assert.Equal("break", blocks("earned")("pomodoroPeriodState").ToString())
        Assert.Equal("2", blocks("earned")("pomodoroPeriodRemaining").ToString())
        Assert.Equal({"site.test"}, blocks("earned")("allowanceUrlList").Values(Of String)())
        Assert.Equal("work", blocks("spent")("pomodoroPeriodState").ToString())
        Assert.Equal("3", blocks("spent")("pomodoroPeriodRemaining").ToString())
        Assert.Equal({"spent.test"}, blocks("spent")("blockList").Values(Of String)())
    End Sub

    <Fact>
    Public Sub RandomTextAndDelayBreaksReleaseSitesUntilTheyEnd()
        ResetDatabases()
        Dim t As Date = Now
        ' rtInside and delayInside end 3 minutes ahead and rtEnded ended a minute ago. The
        ' 5-minute delay break ending 10 minutes ahead has not yet begun.
        Dim rtInside As String = "randomText,20,5,m,break," & Stamp(t.AddMinutes(3), True)
        Dim rtEnded As String = "randomText,20,5,m,break," & Stamp(t.AddMinutes(-1), True)
        Dim delayInside As String = "delay,x,m,5,delay," & Stamp(t.AddMinutes(3), True)
        Dim delayAhead As String = "delay,x,m,5,delay," & Stamp(t.AddMinutes(10), True)
        Dim blocks = FirstBlocks("{'blocks':{" &
            "'rt-inside':" & Block(",'lock':'password','break':'" & rtInside & "'") & "," &
            "'rt-ended':" & Block(",'break':'" & rtEnded & "'") & "," &
            "'delay-inside':" & Block(",'break':'" & delayInside & "'") & "," &
            "'delay-ahead':" & Block(",'break':'" & delayAhead & "'") & "}}")
        ' The lock field carries the break string unchanged.
        For Each e In {("rt-inside", rtInside), ("rt-ended", rtEnded), ("delay-inside", delayInside), ("delay-ahead", delayAhead)}
            Assert.Equal(e.Item2, blocks(e.Item1)("lock").ToString())
        Next
        ' rt-inside's password lock sends no password while its break runs.
        Assert.Equal("", blocks("rt-inside")("password").ToString())
        For Each released In {"rt-inside", "delay-inside"}
            Assert.Empty(blocks(released)("blockList"))
            Assert.Empty(blocks(released)("allowanceUrlList"))
            Assert.Equal("5", blocks(released)("allowance").ToString())
            ' Seconds left until the end: 3 minutes is 180 s. The range allows for time passing
            ' before the check, since the stamps keep seconds.
            Assert.InRange(CInt(blocks(released)("allowanceRemaining")), 150, 180)
        Next
        For Each held In {"rt-ended", "delay-ahead"}
            Assert.Equal({"site.test"}, blocks(held)("blockList").Values(Of String)())
        Next
    End Sub

    <Fact>
    Public Sub SessionLimitsCountFinishedSessions()
        ResetDatabases()
        Dim t As Date = Now
        ' Usage by minutes ago. two.test runs at 8–7 and at 5, split by idle minute 6.
        ' running.test has a minute at 8 and one in the current minute. long.test has one run at
        ' 8–6.
        For Each usage In {("two.test", 8), ("two.test", 7), ("two.test", 5), ("running.test", 8), ("running.test", 0), ("long.test", 8), ("long.test", 7), ("long.test", 6)}
            AddUsage("browser", "stats", "domain", t.AddMinutes(-usage.Item2), usage.Item1, 30)
        Next
        Dim sessions As String = ",'break':'sessions,2,day,0,0," & HM(t.AddMinutes(-9)) & "'"
        Dim blocks = FirstBlocks("{'blocks':{" &
            "'two':" & Block(sessions, "two.test") & "," &
            "'running':" & Block(sessions, "running.test") & "," &
            "'long':" & Block(sessions, "long.test") & "," &
            "'capped':" & Block(",'break':'sessions,2,day,2,0," & HM(t.AddMinutes(-9)) & "'", "long.test") & "}}")
        ' two has two finished runs against a limit of 2, so nothing is left and its site is
        ' blocked. running counts only the run at 8, because the current minute's run is still
        ' going, so 1 is left. long has one run, so 1 is left. capped differs from long only by
        ' the 2 in its fourth field and shows 0.
        For Each e In {("two", "0"), ("running", "1"), ("long", "1"), ("capped", "0")}
            ' Session limits report allowance as "x".
            Assert.Equal("x", blocks(e.Item1)("allowance").ToString())
            Assert.True(e.Item2 = blocks(e.Item1)("allowanceRemaining").ToString(), e.Item1 & ": " & blocks(e.Item1).ToString())
        Next
        Assert.Equal({"long.test"}, blocks("long")("allowanceUrlList").Values(Of String)())
        Assert.Equal({"two.test"}, blocks("two")("blockList").Values(Of String)())
    End Sub

    <Fact>
    Public Sub WorkBreakCyclesAlternate()
        ResetDatabases()
        Dim t As Date = Now
        ' With '5,1', in-break started 5 minutes ago and is in a 1-minute break. at-work's period
        ' began 2 minutes ago, leaving 5 − 2 = 3 work minutes.
        Dim blocks = FirstBlocks("{'blocks':{" &
            "'in-break':" & Block(",'break':'5,1','startTime':'" & Stamp(t.AddMinutes(-5)) & "'") & "," &
            "'at-work':" & Block(",'break':'5,1','pomodoroTime':'" & Stamp(t.AddMinutes(-2)) & "'") & "}}")
        Assert.Equal("break", blocks("in-break")("pomodoroPeriodState").ToString())
        Assert.Equal("1", blocks("in-break")("pomodoroPeriodRemaining").ToString())
        Assert.Empty(blocks("in-break")("blockList"))
        Assert.Empty(blocks("in-break")("allowanceUrlList"))
        Assert.Equal("work", blocks("at-work")("pomodoroPeriodState").ToString())
        Assert.Equal("3", blocks("at-work")("pomodoroPeriodRemaining").ToString())
        Assert.Equal({"site.test"}, blocks("at-work")("blockList").Values(Of String)())
    End Sub
End Class
