Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports System.Data.SQLite
Imports System.DirectoryServices.AccountManagement
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' All state lives in this module's shared fields. Main opens the three databases, loads settings,
''' builds and sends the first message, starts a one-second timer, and then blocks reading stdin
''' messages from the extension. Usage and blocked-visit messages only update in-memory
''' dictionaries. The timer thread flushes them to the browser database once a minute, and rebuilds
''' and resends the JSON message whenever the minute turns, the settings database file changes, or a
''' second listed in magicSeconds comes round. Commands from the extension are passed as
''' command-line arguments to the desktop blocker executable in the application folder.
''' </summary>
Module CTMsgHostChromeModule

    ''' <summary>
    ''' Replaced as a whole by LoadSettings on every refresh. SetBrowserString, GetSecondsSpentOn
    ''' and GetSessionsFor all read block definitions and global flags from it. A failed load keeps
    ''' the previous object.
    ''' </summary>
    Dim settings As New Settings()
    ''' <summary>
    ''' Holds the text "true" or "false" because it is pasted straight into the JSON sent to the
    ''' browser. Only SetIncognito changes it, and only ever to "true".
    ''' </summary>
    Dim ignoreIncognito As String = "false"
    ''' <summary>
    ''' Fallback message with an empty block list and every flag off. It is sent if SetBrowserString
    ''' never gets past its first step. Its ignoreIncognito part is taken from the field's initial
    ''' value at start-up, not from SetIncognito. SetBrowserString rebuilds the whole string from
    ''' settings.
    ''' </summary>
    Dim browserString As String = "{""version"": ""5"", ""blockListInfo"": {""blocks"":{}}, ""paused"": ""false"", ""statsEnabled"": ""false"", ""statsEnabledIncognito"": ""false"", ""statsStrict"": ""false"", ""blockEmbedded"": ""false"", ""blockCharity"": ""false"", ""blockInactive"": ""false"", ""forceAllowFile"": ""false"", ""isPro"": ""free"", ""ignoreIncognito"": """ + ignoreIncognito + """}"
    ''' <summary>
    ''' Per-domain usage counters for the minute in progress, keyed by the lowercased payload after
    ''' "@". Each incoming message adds 2, so thirty messages for one domain within a minute total
    ''' 60. WriteStatsToDatabase copies and clears this and the three dictionaries below it.
    ''' </summary>
    Dim stats As New Dictionary(Of String, Integer)
    Dim statsTitle As New Dictionary(Of String, Integer)
    Dim statsStrict As New Dictionary(Of String, Integer)
    Dim statsTitleStrict As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Blocked visits keyed by lowercased domain. Each list holds one epoch-seconds string per
    ''' reported visit, so two visits in the same second add the same string twice.
    ''' </summary>
    Dim blocked As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Held by the stdin loop while it adds to the dictionaries above, and by WriteStatsToDatabase
    ''' on the timer thread while it copies and clears them.
    ''' </summary>
    Dim statsLock As New Object
    ''' <summary>
    ''' Last observed write time of the settings database file. Any change forces LoadSettings and a
    ''' resend on the next timer tick. The initial default value guarantees a refresh on the first
    ''' tick.
    ''' </summary>
    Dim lastSettingsWriteTime As Date
    ''' <summary>
    ''' Seconds-of-the-minute (0 to 59) at which UpdateBrowserString forces a rebuild. This lets a
    ''' break that ends, or begins, at an exact second take effect in that second instead of at the
    ''' next minute. SetBrowserString rebuilds the list from scratch each time.
    ''' </summary>
    Dim magicSeconds As New List(Of Integer)
    ''' <summary>
    ''' Starts at -1, which never equals Now.Minute, so the first tick at second 3 or later always
    ''' counts as a new minute.
    ''' </summary>
    Dim lastBrowserStringUpdateMinute As Integer = -1
    ''' <summary>
    ''' Starts at the current minute, so the first flush to the database happens when the next
    ''' minute begins rather than on the first tick.
    ''' </summary>
    Dim lastStatsUpdateMinute As Integer = Now.Minute
    ''' <summary>
    ''' Drives UpdateBrowserString once a second; configured and started by StartTimers.
    ''' </summary>
    Dim updateBrowserStringTimer As New Timers.Timer
    ''' <summary>
    ''' Browser usage database. WriteStatsToDatabase inserts into its stats, statsTitle,
    ''' statsStrict, statsTitleStrict and statsBlocked tables, and the usage queries read from it.
    ''' The path is under the machine-wide common application data folder, so every user writes to
    ''' the same files.
    ''' </summary>
    Dim dbBrowser As New SQLiteConnection("Data Source=" & Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Cold Turkey\data-browser.db;Version=3;")
    ''' <summary>
    ''' Holds the application and window-title usage tables (statsApp, statsTitle and their strict
    ''' variants). This module only reads them.
    ''' </summary>
    Dim dbHelper As New SQLiteConnection("Data Source=" & Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Cold Turkey\data-helper.db;Version=3;")
    ''' <summary>
    ''' Holds the settings row read by LoadSettings. UpdateBrowserString watches this file's write
    ''' time.
    ''' </summary>
    Dim dbApp As New SQLiteConnection("Data Source=" & Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Cold Turkey\data-app.db;Version=3;")
    ''' <summary>
    ''' Last raw message read from stdin by the loop in Main.
    ''' </summary>
    Dim input As String = ""

    ''' <summary>
    ''' The order matters: LoadSettings queries dbApp, so the databases must be open first.
    ''' SetIncognito must run before SetBrowserString so the flag is included. One message is sent
    ''' before the timer starts, so the extension gets data without waiting for the first tick.
    ''' </summary>
    Sub Main()

        OpenDatabases()
        LoadSettings()
        SetIncognito()
        SetBrowserString()
        SendDataToBrowser()
        StartTimers()

        ' The loop only stops when an empty read leads to EndGracefully, which ends the process.
        Do
            input = Read()
            ' Any exception while handling one message, such as a payload with no double quotes
            ' making Substring fail, is discarded. The loop simply goes on to the next message.
            Try
                ' Read returns an empty string only when zero length bytes could be read, meaning
                ' stdin has closed.
                If input <> "" Then
                    ' "error" comes back for messages of 2048 bytes or more, zero-length bodies,
                    ' and read failures. Such messages are ignored and do not end the host.
                    If input <> "error" Then
                        Dim stringValue As String = input.Substring(input.IndexOf(""""), input.LastIndexOf("""") - input.IndexOf("""")).Trim(""""c).Replace("\""", """").Replace("\\@", "\\")
                        If stringValue.StartsWith("blocked@") Then
                            Dim domain As String = Split(stringValue, "@")(1).ToLowerInvariant()
                            ' The current local time, cut to whole seconds, counted from
                            ' 1970-01-01 with no time-zone conversion, and formatted without
                            ' decimals. For example, local 1970-01-02 00:00:05 gives "86405".
                            ' Stored dates and query bounds all use this same local-time count, so
                            ' they stay comparable.
                            Dim time As String = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second).Subtract(New Date(1970, 1, 1)).TotalSeconds.ToString("F0")
                            SyncLock statsLock
                                If blocked.ContainsKey(domain) Then
                                    blocked(domain).Add(time)
                                Else
                                    blocked.Add(domain, ({time}).ToList)
                                End If
                            End SyncLock
                        ElseIf stringValue.StartsWith("stats@") Then
                            ' Everything after the first "@" up to the next one is the key;
                            ' anything after a second "@" is dropped. The key is lowercased, so
                            ' differently cased reports share one counter.
                            Dim key As String = Split(stringValue, "@")(1).ToLowerInvariant()
                            SyncLock statsLock
                                If stats.ContainsKey(key) Then
                                    ' Each report counts as two seconds of use. WriteStatsToDatabase
                                    ' adds the total to the row for the minute when it flushes.
                                    stats(key) = stats(key) + 2
                                Else
                                    stats.Add(key, 2)
                                End If
                            End SyncLock
                        ElseIf stringValue.StartsWith("strictStats@") Then
                            Dim key As String = Split(stringValue, "@")(1).ToLowerInvariant()
                            SyncLock statsLock
                                If statsStrict.ContainsKey(key) Then
                                    statsStrict(key) = statsStrict(key) + 2
                                Else
                                    statsStrict.Add(key, 2)
                                End If
                            End SyncLock
                        ElseIf stringValue.StartsWith("titleStats@") Then
                            Dim key As String = Split(stringValue, "@")(1).ToLowerInvariant()
                            SyncLock statsLock
                                If statsTitle.ContainsKey(key) Then
                                    statsTitle(key) = statsTitle(key) + 2
                                Else
                                    statsTitle.Add(key, 2)
                                End If
                            End SyncLock
                        ElseIf stringValue.StartsWith("titleStrictStats@") Then
                            Dim key As String = Split(stringValue, "@")(1).ToLowerInvariant()
                            SyncLock statsLock
                                If statsTitleStrict.ContainsKey(key) Then
                                    statsTitleStrict(key) = statsTitleStrict(key) + 2
                                Else
                                    statsTitleStrict.Add(key, 2)
                                End If
                            End SyncLock
                        ElseIf stringValue.StartsWith("open-blocker") Then
                            ' These checks use StartsWith, so their order decides which one wins.
                            ' None of the prefixes here is a prefix of a later one, so each
                            ' command reaches its own branch.
                            Process.Start(AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe")
                        ElseIf stringValue.StartsWith("pause") Then
                            ' Any payload beginning with "pause" asks the desktop blocker to
                            ' pause, using fixed arguments; the rest of the payload is ignored.
                            Process.Start(AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe", "-pause CTMsgHostOrServiceHubHelper start")
                        ElseIf stringValue.StartsWith("add-block@") Then
                            ' Field 1 is the block name and field 2 the domain; only the domain is
                            ' lowercased. Both are wrapped by QuoteArgument, so spaces, quotes and
                            ' backslashes reach the blocker as single arguments.
                            Dim blockName As String = Split(stringValue, "@")(1)
                            Dim domain As String = Split(stringValue, "@")(2).ToLowerInvariant()
                            Process.Start(AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe", "-add " & QuoteArgument(blockName.Replace("\\", "@")) & " -web " & QuoteArgument(domain.Replace("\\", "@")))
                        ElseIf stringValue.StartsWith("start-block@") Then
                            Dim blockName As String = Split(stringValue, "@")(1)
                            ' The start, delay-break and random-text commands below all take only
                            ' the block name from field 1 and pass it as one quoted argument after
                            ' their flag.
                            Process.Start(AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe", "-start " & QuoteArgument(blockName.Replace("\\", "@")))
                        ElseIf stringValue.StartsWith("start-delay-break@") Then
                            Dim blockName As String = Split(stringValue, "@")(1)
                            Process.Start(AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe", "-start-delay-break " & QuoteArgument(blockName.Replace("\\", "@")))
                        ElseIf stringValue.StartsWith("stop-delay-break@") Then
                            Dim blockName As String = Split(stringValue, "@")(1)
                            Process.Start(AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe", "-stop-delay-break " & QuoteArgument(blockName.Replace("\\", "@")))
                        ElseIf stringValue.StartsWith("start-random-text-unblock@") Then
                            Dim blockName As String = Split(stringValue, "@")(1)
                            Process.Start(AppDomain.CurrentDomain.BaseDirectory & "Cold Turkey Blocker.exe", "-start-random-text-unblock " & QuoteArgument(blockName.Replace("\\", "@")))
                        End If
                    End If
                Else
                    ' An empty read means the extension closed the pipe, so the host shuts down.
                    EndGracefully()
                End If
            Catch ex As Exception
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Stops the timer first, so no tick starts new queries while the connections are being
    ''' cancelled and closed. Errors during shutdown are ignored, and End terminates the process
    ''' whatever happens.
    ''' </summary>
    Private Sub EndGracefully()
        Try
            updateBrowserStringTimer.Stop()
            dbApp.Cancel()
            dbBrowser.Cancel()
            dbHelper.Cancel()
            dbApp.Close()
            dbBrowser.Close()
            dbHelper.Close()
        Catch ex As Exception
        End Try
        End
    End Sub

    ''' <summary>
    ''' Elapsed fires on a thread-pool thread. UpdateBrowserString therefore runs alongside the
    ''' stdin loop in Main, which shares the usage dictionaries with it under statsLock. A tick
    ''' waits for the one before it to finish, so rebuilds and sends never overlap. AutoReset
    ''' keeps it firing every 1000 ms until EndGracefully stops it.
    ''' </summary>
    Private Sub StartTimers()
        Try
            updateBrowserStringTimer.Interval = 1000
            updateBrowserStringTimer.AutoReset = True
            AddHandler updateBrowserStringTimer.Elapsed, Sub(sender As Object, e As Timers.ElapsedEventArgs)
                                                             SyncLock updateBrowserStringTimer
                                                                 UpdateBrowserString()
                                                             End SyncLock
                                                         End Sub
            updateBrowserStringTimer.Start()
        Catch ex As Exception
            WriteError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the connections in order inside one Try. If one Open throws, the remaining connections
    ''' stay closed, and every later query on them fails inside its caller's own Try.
    ''' </summary>
    Private Sub OpenDatabases()
        Try
            dbBrowser.Open()
            dbHelper.Open()
            dbApp.Open()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets ignoreIncognito to "true" if any one of five independent checks matches, and never sets
    ''' it back. The checks are: a private-browsing availability policy value of 1, or a
    ''' private-browsing-enabled policy value of 0, each under the machine and the user policy key;
    ''' or the current user being a managed child account with activity reporting in the
    ''' parental-controls settings file. Each check has its own Try, so one failure does not skip
    ''' the others.
    ''' </summary>
    Private Sub SetIncognito()
        Try
            ' A missing key or value gives Nothing, and AndAlso stops before CInt. A value that
            ' cannot be converted makes CInt throw, and that is caught here without changing the
            ' flag.
            If GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge") IsNot Nothing _
                AndAlso GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateModeAvailability") IsNot Nothing _
                AndAlso CInt(GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateModeAvailability")) = 1 Then
                ignoreIncognito = "true"
            End If
        Catch ex As Exception
        End Try

        Try
            ' The same test against the current user's hive, which holds per-user policy values.
            If GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge") IsNot Nothing _
                AndAlso GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateModeAvailability") IsNot Nothing _
                AndAlso CInt(GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateModeAvailability")) = 1 Then
                ignoreIncognito = "true"
            End If
        Catch ex As Exception
        End Try

        Try
            If GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge") IsNot Nothing _
                AndAlso GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateEnabled") IsNot Nothing _
                AndAlso CInt(GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateEnabled")) = 0 Then
                ignoreIncognito = "true"
            End If
        Catch ex As Exception
        End Try

        Try
            If GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge") IsNot Nothing _
                AndAlso GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateEnabled") IsNot Nothing _
                AndAlso CInt(GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateEnabled")) = 0 Then
                ignoreIncognito = "true"
            End If
        Catch ex As Exception
        End Try


        Try
            ' The file is read as text and NUL characters are removed before JSON parsing. An
            ' unreadable file becomes "{}". With "{}", the ChildAccounts lookup gives Nothing and
            ' the next index throws, which the outer Catch absorbs.
            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\Windows\Parental Controls\settings\settings.bin") Then
                Dim jsonContents = Nothing
                Try
                    jsonContents = File.ReadAllText(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\Windows\Parental Controls\settings\settings.bin").Replace(Chr(0), "")
                Catch ex As Exception
                    jsonContents = "{}"
                End Try
                Dim jsonSettings As JObject = JsonConvert.DeserializeObject(Of JObject)(jsonContents)

                ' The account entry is found by the current user's SID string. A missing SID entry
                ' or flag throws and leaves the flag unchanged. All three flags must be true.
                Dim currentUserSID As String = UserPrincipal.Current.Sid.ToString()
                If CBool(jsonSettings("ChildAccounts")(currentUserSID)("IsManagedUser")) AndAlso
                    CBool(jsonSettings("ChildAccounts")(currentUserSID)("Enabled")) AndAlso
                    CBool(jsonSettings("ChildAccounts")(currentUserSID)("ActivityReportingEnabled")) Then
                    ignoreIncognito = "true"
                End If

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Cuts the input into two-character hex pairs; with integer division, an odd trailing
    ''' character is ignored. Each byte has key subtracted, wrapping modulo 256, and the bytes are
    ''' read as UTF-8. For example, pair "4A" (74) with key 3 gives 71, and pair "01" with key 3
    ''' gives (1 - 3 + 256) mod 256 = 254. An invalid hex pair makes Convert.ToInt32 throw to the
    ''' caller.
    ''' </summary>
    Private Function DeobfuscateString(ByVal obfuscated As String, ByVal key As Integer) As String
        Dim pairs As String() = Enumerable.Range(0, obfuscated.Length \ 2).Select(Function(i) obfuscated.Substring(i * 2, 2)).ToArray()
        Dim bytes As New List(Of Byte)()

        For Each pair In pairs
            Dim unshiftedValue As Integer = ((Convert.ToInt32(pair, 16) - key) + 256) Mod 256
            bytes.Add(CByte(unshiftedValue))
        Next

        Return Encoding.UTF8.GetString(bytes.ToArray())
    End Function

    Private Sub LoadSettings()
        Try
            Dim dbUserVersionCommandApp As New SQLiteCommand("PRAGMA user_version", dbApp)
            Dim dbUserVersionApp As Integer = dbUserVersionCommandApp.ExecuteScalar()
            If dbUserVersionApp = 4 Then
                Dim settingsJson As New SQLiteCommand("SELECT value from settings where key = 'settings'", dbApp)
                Dim settingsValue As String = TryCast(settingsJson.ExecuteScalar(), String)
                If settingsValue IsNot Nothing AndAlso settingsValue <> "" Then
                    Dim settingsContent As String = settingsValue
                    If settingsValue.StartsWith("CTB") Then
                        Dim unshiftNum As Integer = Integer.Parse(settingsValue.Substring(3, 2))
                        settingsContent = DeobfuscateString(settingsValue.Substring(5), unshiftNum)
                    End If
                    ' The existing object is only used to tell Json.NET the target type; a new
                    ' Settings object replaces it. A stored JSON null would leave settings as
                    ' Nothing, which SetBrowserString and WriteStatsToDatabase test for.
                    settings = JsonConvert.DeserializeAnonymousType(Of Settings)(settingsContent, settings)
                End If

            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs every second on the timer thread. The database flush and the message refresh are
    ''' decided separately, so a new minute first writes the previous minute's counts. For example,
    ''' if the minute turns at 10:15, counts are flushed on the first tick of 10:15, and the message
    ''' is rebuilt on the first tick at 10:15:03 or later. A settings file change or a second listed
    ''' in magicSeconds rebuilds at once.
    ''' </summary>
    Private Sub UpdateBrowserString()
        Try
            Dim lastWriteTime As Date = File.GetLastWriteTime(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Cold Turkey\data-app.db")
            If Now.Minute <> lastStatsUpdateMinute Then
                lastStatsUpdateMinute = Now.Minute
                WriteStatsToDatabase()
            End If
            ' lastBrowserStringUpdateMinute is set only when a rebuild happens, so the minute rule
            ' fires once per minute. A magicSeconds match fires every minute at that second for as
            ' long as the value stays in the list.
            If (Now.Minute <> lastBrowserStringUpdateMinute AndAlso Now.Second >= 3) OrElse lastWriteTime <> lastSettingsWriteTime OrElse magicSeconds.Contains(Now.Second) Then
                lastBrowserStringUpdateMinute = Now.Minute
                lastSettingsWriteTime = lastWriteTime
                LoadSettings()
                SetBrowserString()
                SendDataToBrowser()
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Expects windowData as type@HH,MM@HH,MM, with an optional fourth field of weekday digits (0 =
    ''' Sunday, as DayOfWeek). Without it, all seven days are allowed. For each weekday it builds
    ''' that day's occurrence of the window. It returns the occurrence that contains tn, or else the
    ''' one with the earliest future start. It returns Nothing only when the weekday field is empty.
    ''' A non-digit weekday or a missing part throws to the caller.
    ''' </summary>
    Public Function GetClosestTimeRange(tn As DateTime, windowData As String) As Tuple(Of DateTime, DateTime)

        Dim validWeekdays As String = "0123456"
        Dim timeRanges As New List(Of Tuple(Of DateTime, DateTime))
        Dim windowDataParts As String() = windowData.Split("@"c)
        Dim startTimeValues As String() = windowDataParts(1).Split(","c)
        Dim endTimeValues As String() = windowDataParts(2).Split(","c)

        If windowDataParts.Length > 3 Then
            validWeekdays = windowDataParts(3)
        End If

        Dim tr As Tuple(Of DateTime, DateTime)
        For Each wdChar As Char In validWeekdays
            Dim wd As Integer = Integer.Parse(wdChar)
            Dim startDateTime As New DateTime(tn.Year, tn.Month, tn.Day, Integer.Parse(startTimeValues(0)), Integer.Parse(startTimeValues(1)), 0)
            Dim endDateTime As New DateTime(tn.Year, tn.Month, tn.Day, Integer.Parse(endTimeValues(0)), Integer.Parse(endTimeValues(1)), 0)

            ' Example: tn is Wednesday 05:00 and the window is lock@22,00@06,00@2. The weekday is
            ' 2 and diff is -1. The window ends at or before its start, and 05:00 is before 06:00,
            ' so diff stays -1. That gives Tuesday 22:00 to Tuesday 06:00. The end then moves to
            ' Wednesday 06:00, and tn falls inside the window.
            Dim diff As Integer = If(wd - tn.DayOfWeek = 6, -1, wd - tn.DayOfWeek) ' Get difference between current day of the week and allowed weekday; on Sunday, Saturday is yesterday
            If diff < 0 Then ' If weekday is behind current day....
                ' Keeps yesterday's overnight window, the only past occurrence that can still
                ' contain tn. At Wednesday 10:00 in the example, 10:00 is after 06:00, so diff
                ' becomes 6 and the window starts next Tuesday at 22:00.
                If Not (diff = -1 AndAlso endDateTime <= startDateTime AndAlso tn <= endDateTime) Then
                    diff += 7 '....add 7 to get to next weekday
                End If
            End If
            startDateTime = startDateTime.AddDays(diff)
            endDateTime = endDateTime.AddDays(diff)

            ' An end time at or before the start time means the window crosses midnight. Equal
            ' times make a full 24-hour window.
            If endDateTime <= startDateTime Then
                endDateTime = endDateTime.AddDays(1)
            End If

            If diff = 0 AndAlso tn >= endDateTime Then ' Same weekday and already past weekly event, so go to next week
                startDateTime = startDateTime.AddDays(7)
                endDateTime = endDateTime.AddDays(7)
            End If

            timeRanges.Add(New Tuple(Of DateTime, DateTime)(startDateTime, endDateTime))
        Next

        tr = Nothing
        Dim closestDateTime As Nullable(Of DateTime) = Nothing

        ' The first range containing tn is returned at once. Otherwise tr ends as the range with
        ' the smallest future start; ranges already in the past are skipped.
        For Each timeRange As Tuple(Of DateTime, DateTime) In timeRanges
            If tn >= timeRange.Item1 AndAlso tn < timeRange.Item2 Then
                tr = timeRange
                Exit For
            Else
                If tn < timeRange.Item1 Then
                    If closestDateTime Is Nothing OrElse timeRange.Item1 < closestDateTime Then
                        closestDateTime = timeRange.Item1
                        tr = timeRange
                    End If
                End If
            End If
        Next
        Return tr
    End Function

    ''' <summary>
    ''' Returns the SHA-256 digest of the UTF-8 bytes as 64 lowercase hex characters. The browser
    ''' gets this digest, prefixed with "SHA256-", in place of the plain password.
    ''' </summary>
    Public Function EncryptString(input As String) As String
        Using sha256 As SHA256 = SHA256.Create()
            Dim inputBytes As Byte() = Encoding.UTF8.GetBytes(input)
            Dim hashBytes As Byte() = sha256.ComputeHash(inputBytes)
            Return BitConverter.ToString(hashBytes).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Builds the message for the browser. For every block except the reserved ids, it decides
    ''' whether the block is active now, what lock applies and how much is left, and whether a break
    ''' or allowance currently releases the sites. The result is collected into a BlockListInfo that
    ''' is serialized into browserString. Allowance and session figures come from usage stored in
    ''' the databases by earlier flushes. SendDataToBrowser sends whatever this leaves in
    ''' browserString.
    ''' </summary>
    Private Sub SetBrowserString()
        Try
            Dim bli As New BlockListInfo
            ' Cleared on every rebuild, so only the random-text and delay breaks found below
            ' schedule exact-second refreshes.
            magicSeconds = New List(Of Integer)
            If settings IsNot Nothing Then
                For Each block In settings.Blocks
                    ' The reserved block id, and ids that begin with it followed by a comma, are
                    ' never sent. GetSecondsSpentOn uses that id to mean total application time.
                    If block.Key <> "Frozen Turkey" AndAlso Not block.Key.StartsWith("Frozen Turkey,") Then
                        Dim obj As New BlockInfo

                        ' The block must be enabled and apply to this Windows user. "all" covers
                        ' everyone, "custom" covers only the listed users, and "allcustom" covers
                        ' everyone except the listed users. Blocks that fail this test still reach
                        ' the size check below and are added with an empty BlockInfo.
                        If block.Value.Enabled = "true" AndAlso
                            (block.Value.Users = "all" _
                                Or (block.Value.Users = "custom" AndAlso block.Value.CustomUsers.Contains(System.Environment.UserName)) _
                                Or (block.Value.Users = "allcustom" AndAlso Not block.Value.CustomUsers.Contains(System.Environment.UserName))) Then

                            Dim blockingIntervention As Boolean = False
                            Dim relevantBreak As String = "none"
                            Dim startTimeParts As String() = Split(block.Value.StartTime, ",")
                            ' StartTime is "year,month,day,hour,minute" in local time. It is the
                            ' earliest moment whose usage counts toward allowances, rewards and
                            ' sessions.
                            Dim unblockTimeStart As DateTime = New Date(Integer.Parse(startTimeParts(0)), Integer.Parse(startTimeParts(1)), Integer.Parse(startTimeParts(2)), Integer.Parse(startTimeParts(3)), Integer.Parse(startTimeParts(4)), 0, 0)
                            Dim scheduleTimeStart As DateTime = Nothing
                            Dim unblockTimeEnd As DateTime = Nothing
                            Dim pomodoroStart As DateTime = Nothing
                            ' PomodoroTime uses the same five-part format. When it is empty,
                            ' pomodoroStart stays Nothing (DateTime.MinValue), and the cycle branch
                            ' below then ignores it.
                            If block.Value.PomodoroTime <> "" Then
                                Dim pomodoroTimeParts As String() = Split(block.Value.PomodoroTime, ",")
                                pomodoroStart = New Date(Integer.Parse(pomodoroTimeParts(0)), Integer.Parse(pomodoroTimeParts(1)), Integer.Parse(pomodoroTimeParts(2)), Integer.Parse(pomodoroTimeParts(3)), Integer.Parse(pomodoroTimeParts(4)), 0, 0)
                            End If
                            Dim randomText As Object = Nothing
                            Dim breakUsage As Object = Nothing
                            Dim breakUsed As Boolean = False

                            ' A continuous block is always active and uses the block's own break
                            ' rule. A scheduled block is active only inside one of today's
                            ' schedule entries, and then uses that entry's break rule.
                            If block.Value.Type = "continuous" Then
                                blockingIntervention = True
                                relevantBreak = block.Value.Break
                            Else
                                ' StartTime is "weekday,hour,minute" and EndTime is
                                ' "x,hour,minute"; the first part of EndTime is not read. An end
                                ' of 0,0 means midnight at the end of today. Example: entry
                                ' "1,9,0" to "1,17,30" on a Monday at 10:00 makes the block
                                ' active, with scheduleTimeStart 09:00 and unblockTimeEnd 17:30.
                                ' The first matching entry wins.
                                For Each sc In block.Value.Schedule
                                    Dim startTimeP As String() = Split(sc.StartTime, ",")
                                    Dim endTimeP As String() = Split(sc.EndTime, ",")
                                    If Integer.Parse(startTimeP(0)) = Now.DayOfWeek Then
                                        Dim eh As Integer = Integer.Parse(endTimeP(1))
                                        Dim em As Integer = Integer.Parse(endTimeP(2))
                                        Dim sdt As Date = New Date(Now.Year, Now.Month, Now.Day, Integer.Parse(startTimeP(1)), Integer.Parse(startTimeP(2)), 0)
                                        Dim edt As Date = New Date(Now.Year, Now.Month, Now.Day, eh, em, 0)
                                        If eh = 0 AndAlso em = 0 Then
                                            edt = edt.AddDays(1)
                                        End If
                                        If sdt <= Now AndAlso Now < edt Then
                                            blockingIntervention = True
                                            relevantBreak = sc.Break
                                            scheduleTimeStart = sdt
                                            unblockTimeEnd = edt
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If

                            ' LockTimeLeft is always whole minutes, rounded down. For example, a
                            ' lock ending at 12:30 seen at 12:00:40 gives 29. A "lock" window is
                            ' locked inside the nearest range. Any other window type is locked
                            ' outside it, and then also counts down to the end of that range.
                            If block.Value.Lock = "window" Then
                                Dim windowType As String = Split(block.Value.Window, "@")(0)
                                Dim nextLock As Tuple(Of Date, Date) = GetClosestTimeRange(Now, block.Value.Window)
                                If nextLock IsNot Nothing Then
                                    If windowType = "lock" Then
                                        If Now >= nextLock.Item1 AndAlso Now < nextLock.Item2 Then
                                            obj.LockTimeLeft = Convert.ToInt32(Math.Floor(nextLock.Item2.Subtract(Now).TotalMinutes)).ToString()
                                        End If
                                    Else
                                        If Now < nextLock.Item1 OrElse Now >= nextLock.Item2 Then
                                            obj.LockTimeLeft = Convert.ToInt32(Math.Floor(nextLock.Item2.Subtract(Now).TotalMinutes)).ToString()
                                        End If
                                    End If
                                End If
                            ElseIf block.Value.Lock.StartsWith("schedule") Then
                                ' The number after "schedule," (0 if it does not parse) moves each
                                ' of today's entries that many minutes earlier. For example,
                                ' "schedule,15" with an entry from 9:00 to 17:00 locks from 8:45
                                ' and reports minutes until 17:00. There is no Exit For, so a
                                ' later matching entry overwrites an earlier one.
                                Dim lockInfoParts As String() = Split(block.Value.Lock.Substring(block.Value.Lock.IndexOf(",") + 1), ",")
                                Dim schedMod As Integer = 0
                                If lockInfoParts.Length > 0 Then
                                    Integer.TryParse(lockInfoParts(0), schedMod)
                                End If
                                For Each sc In block.Value.Schedule
                                    Dim startTimeP As String() = Split(sc.StartTime, ",")
                                    Dim endTimeP As String() = Split(sc.EndTime, ",")
                                    If Integer.Parse(startTimeP(0)) = Now.DayOfWeek Then
                                        Dim eh As Integer = Integer.Parse(endTimeP(1))
                                        Dim em As Integer = Integer.Parse(endTimeP(2))
                                        Dim sdt As Date = New Date(Now.Year, Now.Month, Now.Day, Integer.Parse(startTimeP(1)), Integer.Parse(startTimeP(2)), 0, 0)
                                        Dim edt As Date = New Date(Now.Year, Now.Month, Now.Day, eh, em, 0, 0)
                                        sdt = sdt.AddMinutes(-schedMod)
                                        If eh = 0 AndAlso em = 0 Then
                                            edt = edt.AddDays(1)
                                        End If
                                        If sdt <= Now AndAlso Now < edt Then
                                            obj.LockTimeLeft = Convert.ToInt32(Math.Floor(edt.Subtract(Now).TotalMinutes)).ToString()
                                        End If
                                    End If
                                Next
                            ElseIf block.Value.Lock.StartsWith("delay") Then
                                ' After the first comma, part 3 reads "delay" once a countdown has
                                ' started, and parts 4 to 9 give the year, month, day, hour,
                                ' minute and second when it ends. Time left is reported only while
                                ' that moment is in the future. Fewer than ten parts makes the
                                ' indexing throw, which ends the whole rebuild in the Catch below.
                                Dim lockInfoParts As String() = Split(block.Value.Lock.Substring(block.Value.Lock.IndexOf(",") + 1), ",")
                                Dim lockState As String = lockInfoParts(3)
                                Dim lockReductionYear As String = lockInfoParts(4)
                                Dim lockReductionMonth As String = lockInfoParts(5)
                                Dim lockReductionDay As String = lockInfoParts(6)
                                Dim lockReductionHour As String = lockInfoParts(7)
                                Dim lockReductionMinute As String = lockInfoParts(8)
                                Dim lockReductionSeconds As String = lockInfoParts(9)
                                Dim lockReductionYearInt As Integer = 0
                                Dim lockReductionMonthInt As Integer = 0
                                Dim lockReductionDayInt As Integer = 0
                                Dim lockReductionHourInt As Integer = 0
                                Dim lockReductionMinuteInt As Integer = 0
                                Dim lockReductionSecondsInt As Integer = 0
                                Integer.TryParse(lockReductionYear, lockReductionYearInt)
                                Integer.TryParse(lockReductionMonth, lockReductionMonthInt)
                                Integer.TryParse(lockReductionDay, lockReductionDayInt)
                                Integer.TryParse(lockReductionHour, lockReductionHourInt)
                                Integer.TryParse(lockReductionMinute, lockReductionMinuteInt)
                                Integer.TryParse(lockReductionSeconds, lockReductionSecondsInt)
                                If lockState = "delay" Then
                                    Dim breakTime As DateTime = New Date(lockReductionYearInt, lockReductionMonthInt, lockReductionDayInt, lockReductionHourInt, lockReductionMinuteInt, lockReductionSecondsInt, 0)
                                    If breakTime > Now Then
                                        obj.LockTimeLeft = Convert.ToInt32(Math.Floor(breakTime.Subtract(Now).TotalMinutes)).ToString()
                                    End If
                                End If
                            ElseIf block.Value.Lock.Contains(",") Then
                                ' Any other lock that contains a comma is an absolute end time,
                                ' "year,month,day,hour,minute". The block stays locked until that
                                ' minute.
                                Dim lockMinuteParts As String() = Split(block.Value.Lock, ",")
                                Dim lockMinute As DateTime = New Date(Integer.Parse(lockMinuteParts(0)), Integer.Parse(lockMinuteParts(1)), Integer.Parse(lockMinuteParts(2)), Integer.Parse(lockMinuteParts(3)), Integer.Parse(lockMinuteParts(4)), 0, 0)
                                If lockMinute > Now Then
                                    obj.LockTimeLeft = Convert.ToInt32(Math.Floor(lockMinute.Subtract(Now).TotalMinutes)).ToString()
                                End If
                            End If

                            ' Break rules only matter while the block is active. sitesReleased
                            ' true means the sites are released right now. useAllowanceLists
                            ' additionally sends them as allowance lists, so the extension can
                            ' keep counting time against them. accumulationStartTime and
                            ' accumulationEndTime bound the usage counted by the rule.
                            If blockingIntervention Then
                                Dim sitesReleased As Boolean = False
                                Dim accumulationStartTime As DateTime = unblockTimeStart
                                Dim accumulationEndTime As DateTime = Now
                                Dim useAllowanceLists As Boolean = False
                                ' Format: allowance,length,unit,interval,weekday,hour,minute.
                                ' Length is in minutes, or in hours when unit is "h". A numeric
                                ' interval above zero is a rolling window in minutes. Otherwise
                                ' "day", "week", "month" or "schedule" chooses when the count
                                ' resets.
                                If relevantBreak.StartsWith("allowance,") Then
                                    Dim breakInfoParts As String() = Split(relevantBreak.Substring(relevantBreak.IndexOf(",") + 1), ",")
                                    Dim breakLength As String = breakInfoParts(0)
                                    Dim breakLengthUnit As String = breakInfoParts(1)
                                    Dim breakInterval As String = breakInfoParts(2)
                                    Dim breakWeekday As String = breakInfoParts(3)
                                    Dim breakHour As String = breakInfoParts(4)
                                    Dim breakMinute As String = breakInfoParts(5)
                                    Dim breakLengthInt As Integer = 0
                                    Dim breakIntervalInt As Integer = 0
                                    Integer.TryParse(breakLength, breakLengthInt)
                                    Integer.TryParse(breakInterval, breakIntervalInt)
                                    If breakLengthUnit = "h" Then
                                        breakLengthInt = breakLengthInt * 60
                                    End If
                                    If breakIntervalInt > 0 Then
                                        ' Rolling window: it counts the last interval minutes, but
                                        ' never before the schedule entry started (for scheduled
                                        ' blocks) or before the block's start time. For example,
                                        ' interval 120 at 15:00 in an entry that started at 14:00
                                        ' counts from 14:00.
                                        accumulationStartTime = Now.AddMinutes(-breakIntervalInt)
                                        ' A DateTime compared with Nothing is compared with
                                        ' DateTime.MinValue, so this is false for continuous
                                        ' blocks, which never set scheduleTimeStart.
                                        If scheduleTimeStart <> Nothing Then
                                            If accumulationStartTime < scheduleTimeStart Then
                                                accumulationStartTime = scheduleTimeStart
                                            End If
                                        Else
                                            If accumulationStartTime < unblockTimeStart Then
                                                accumulationStartTime = unblockTimeStart
                                            End If
                                        End If
                                        accumulationEndTime = Now
                                    ElseIf breakInterval = "day" Then
                                        Dim bhInt As Integer = 0
                                        Dim bmInt As Integer = 0
                                        Integer.TryParse(breakHour, bhInt)
                                        Integer.TryParse(breakMinute, bmInt)
                                        ' Daily reset at hour:minute. Example: with a reset at
                                        ' 06:00 and the time now 05:00, today's 06:00 is still
                                        ' ahead, so counting starts at yesterday's 06:00, but
                                        ' never before the block's start time.
                                        accumulationStartTime = New Date(Now.Year, Now.Month, Now.Day, bhInt, bmInt, 0, 0)
                                        If accumulationStartTime > Now Then
                                            accumulationStartTime = accumulationStartTime.AddDays(-1)
                                        End If
                                        If accumulationStartTime < unblockTimeStart Then
                                            accumulationStartTime = unblockTimeStart
                                        End If
                                        accumulationEndTime = Now
                                    ElseIf breakInterval = "week" Then
                                        Dim bwInt As Integer = 0
                                        Dim bhInt As Integer = 0
                                        Dim bmInt As Integer = 0
                                        Integer.TryParse(breakWeekday, bwInt)
                                        Integer.TryParse(breakHour, bhInt)
                                        Integer.TryParse(breakMinute, bmInt)
                                        ' Days back to the most recent reset weekday. Example: on
                                        ' Wednesday (3) with a Monday (1) reset, diff is 2, so
                                        ' counting starts at Monday's hour:minute. On the reset
                                        ' weekday itself, before the reset time, diff becomes 7
                                        ' and reaches back to last week's reset.
                                        Dim diff As Integer = (7 + (Now.DayOfWeek - bwInt)) Mod 7
                                        If diff = 0 AndAlso New Date(Now.Year, Now.Month, Now.Day, bhInt, bmInt, 0, 0) > Now Then
                                            diff = 7
                                        End If
                                        accumulationStartTime = Now.AddDays(-diff).Date.AddHours(bhInt).AddMinutes(bmInt)
                                        If accumulationStartTime < unblockTimeStart Then
                                            accumulationStartTime = unblockTimeStart
                                        End If
                                        accumulationEndTime = Now
                                    ElseIf breakInterval = "month" Then
                                        accumulationStartTime = New Date(Now.Year, Now.Month, 1, 0, 0, 0, 0)
                                        If accumulationStartTime < unblockTimeStart Then
                                            accumulationStartTime = unblockTimeStart
                                        End If
                                        accumulationEndTime = Now
                                    ElseIf breakInterval = "schedule" Then
                                        ' For continuous blocks scheduleTimeStart is
                                        ' DateTime.MinValue, so this counts all stored usage up to
                                        ' now.
                                        accumulationStartTime = scheduleTimeStart
                                        accumulationEndTime = Now
                                    End If
                                    ' Allowance in seconds is the limit minus the time spent on
                                    ' the block's sites and apps in the window. Example: a 1-hour
                                    ' limit with 1500 seconds used gives 3600 - 1500 = 2100
                                    ' remaining. The browser gets the total and the remaining
                                    ' seconds either way. When BlockAllowance is "true", breakUsed
                                    ' later replaces the lock with "break-usage".
                                    Dim allowance As Integer = breakLengthInt * 60 - GetSecondsSpentOn(block.Key, block.Value.Users, accumulationStartTime, accumulationEndTime)
                                    If allowance > 0 Then
                                        sitesReleased = True
                                        useAllowanceLists = True
                                        If settings.loadSettings.BlockAllowance = "true" Then
                                            breakUsed = True
                                        End If
                                        obj.Allowance = (breakLengthInt * 60).ToString()
                                        obj.AllowanceRemaining = allowance.ToString()
                                    Else
                                        obj.Allowance = (breakLengthInt * 60).ToString()
                                        obj.AllowanceRemaining = "0"
                                    End If
                                ElseIf relevantBreak.StartsWith("reward,") Then
                                    ' Format:
                                    ' reward,earnMinutes,breakMinutes,interval,weekday,hour,minute.
                                    ' Time on the reserved block (all application use) is work,
                                    ' and time on this block is break. Every breakLength minutes
                                    ' of work earns breakReduction minutes of break. Resets follow
                                    ' the same rules as allowances, except that scheduled blocks
                                    ' always count from the schedule entry's start.
                                    Dim breakInfoParts As String() = Split(relevantBreak.Substring(relevantBreak.IndexOf(",") + 1), ",")
                                    Dim breakLength As String = breakInfoParts(0)
                                    Dim breakReduction As String = breakInfoParts(1)
                                    Dim breakInterval As String = breakInfoParts(2)
                                    Dim breakWeekday As String = breakInfoParts(3)
                                    Dim breakHour As String = breakInfoParts(4)
                                    Dim breakMinute As String = breakInfoParts(5)
                                    Dim breakLengthInt As Integer = 0
                                    Dim breakReductionInt As Integer = 0
                                    Integer.TryParse(breakLength, breakLengthInt)
                                    Integer.TryParse(breakReduction, breakReductionInt)
                                    If breakInterval = "day" Then
                                        Dim bhInt As Integer = 0
                                        Dim bmInt As Integer = 0
                                        Integer.TryParse(breakHour, bhInt)
                                        Integer.TryParse(breakMinute, bmInt)
                                        accumulationStartTime = New Date(Now.Year, Now.Month, Now.Day, bhInt, bmInt, 0, 0)
                                        If accumulationStartTime > Now Then
                                            accumulationStartTime = accumulationStartTime.AddDays(-1)
                                        End If
                                        If accumulationStartTime < unblockTimeStart Then
                                            accumulationStartTime = unblockTimeStart
                                        End If
                                        accumulationEndTime = Now
                                    ElseIf breakInterval = "week" Then
                                        Dim bwInt As Integer = 0
                                        Dim bhInt As Integer = 0
                                        Dim bmInt As Integer = 0
                                        Integer.TryParse(breakWeekday, bwInt)
                                        Integer.TryParse(breakHour, bhInt)
                                        Integer.TryParse(breakMinute, bmInt)
                                        Dim diff As Integer = (7 + (Now.DayOfWeek - bwInt)) Mod 7
                                        If diff = 0 AndAlso New Date(Now.Year, Now.Month, Now.Day, bhInt, bmInt, 0, 0) > Now Then
                                            diff = 7
                                        End If
                                        accumulationStartTime = Now.AddDays(-diff).Date.AddHours(bhInt).AddMinutes(bmInt)
                                        If accumulationStartTime < unblockTimeStart Then
                                            accumulationStartTime = unblockTimeStart
                                        End If
                                        accumulationEndTime = Now
                                    ElseIf breakInterval = "month" Then
                                        accumulationStartTime = New Date(Now.Year, Now.Month, 1, 0, 0, 0, 0)
                                        If accumulationStartTime < unblockTimeStart Then
                                            accumulationStartTime = unblockTimeStart
                                        End If
                                        accumulationEndTime = Now
                                    End If
                                    If block.Value.Type = "scheduled" Then
                                        accumulationStartTime = scheduleTimeStart
                                        accumulationEndTime = Now
                                    End If
                                    Dim totalWorktime As Integer = GetSecondsSpentOn("Frozen Turkey", block.Value.Users, accumulationStartTime, accumulationEndTime)
                                    Dim totalBreaktime As Integer = GetSecondsSpentOn(block.Key, block.Value.Users, accumulationStartTime, accumulationEndTime)

                                    ' Break earned, in seconds: complete work periods times the
                                    ' break length. Example: breakLength 25 and breakReduction 5,
                                    ' with 3000 s of work and no break used. That is floor(3000 /
                                    ' 1500) = 2 periods, so nextBreak = 600 s, breakLeft = 600 s,
                                    ' and 10 minutes of break remain.
                                    Dim nextBreak As Integer = Convert.ToInt32(Math.Floor((Math.Max(0, totalWorktime - totalBreaktime) / (breakLengthInt * 60))) * breakReductionInt * 60)
                                    Dim breakLeft As Integer = 0
                                    If nextBreak > totalBreaktime Then
                                        breakLeft = nextBreak - totalBreaktime
                                        breakLeft = Convert.ToInt32(Math.Ceiling((breakLeft / 60)))
                                    Else
                                        ' Once the earned break is used up, breakLeft becomes minus
                                        ' the minutes of work still needed. Example: 3000 s of work
                                        ' and 600 s of break. Net work is 2400 s, earned is 300 s,
                                        ' and the next target is (floor(600 / 300) + 1) × 1500 =
                                        ' 4500. That gives breakLeft = -(4500 - 2400) = -2100 s,
                                        ' which is -35 minutes: work, with 35 minutes to go.
                                        Dim nextWorkTarget As Double = ((Math.Floor((totalBreaktime / (breakReductionInt * 60))) + 1) * (breakLengthInt * 60))
                                        breakLeft = -(nextWorkTarget - Math.Max(0, totalWorktime - totalBreaktime))
                                        breakLeft = Convert.ToInt32(Math.Floor((breakLeft / 60)))
                                    End If

                                    If breakLeft > 0 Then
                                        sitesReleased = True
                                        useAllowanceLists = True
                                        If settings.loadSettings.BlockAllowance = "true" Then
                                            breakUsed = True
                                        End If
                                        obj.PomodoroPeriodState = "break"
                                        obj.PomodoroPeriodRemaining = Math.Abs(breakLeft).ToString()
                                    Else
                                        obj.PomodoroPeriodState = "work"
                                        obj.PomodoroPeriodRemaining = Math.Abs(breakLeft).ToString()
                                    End If
                                ElseIf relevantBreak.StartsWith("randomText,") Then
                                    ' Split into at most 13 parts, so anything after the twelfth
                                    ' comma stays in the last part. Part 3 reads "break" once a
                                    ' break has been granted, and parts 4 to 9 give its end time.
                                    ' The whole rule string is kept in randomText and replaces
                                    ' obj.Lock below, so the extension receives the rule's
                                    ' details.
                                    Dim breakInfoParts As String() = relevantBreak.Substring(relevantBreak.IndexOf(",") + 1).Split({","c}, 13)
                                    Dim breakCharacterCount As String = breakInfoParts(0)
                                    Dim breakLength As String = breakInfoParts(1)
                                    Dim breakLengthUnit As String = breakInfoParts(2)
                                    Dim breakType As String = breakInfoParts(3)
                                    randomText = relevantBreak
                                    If breakType = "break" Then
                                        Dim breakEndYear As String = breakInfoParts(4)
                                        Dim breakEndMonth As String = breakInfoParts(5)
                                        Dim breakEndDay As String = breakInfoParts(6)
                                        Dim breakEndHour As String = breakInfoParts(7)
                                        Dim breakEndMin As String = breakInfoParts(8)
                                        Dim breakEndSec As String = breakInfoParts(9)
                                        Dim breakEndYearInt As Integer = 0
                                        Dim breakEndMonthInt As Integer = 0
                                        Dim breakEndDayInt As Integer = 0
                                        Dim breakEndHourInt As Integer = 0
                                        Dim breakEndMinInt As Integer = 0
                                        Dim breakEndSecInt As Integer = 0

                                        Integer.TryParse(breakEndYear, breakEndYearInt)
                                        Integer.TryParse(breakEndMonth, breakEndMonthInt)
                                        Integer.TryParse(breakEndDay, breakEndDayInt)
                                        Integer.TryParse(breakEndHour, breakEndHourInt)
                                        Integer.TryParse(breakEndMin, breakEndMinInt)
                                        Integer.TryParse(breakEndSec, breakEndSecInt)

                                        Dim breakEnds As DateTime = New Date(breakEndYearInt, breakEndMonthInt, breakEndDayInt, breakEndHourInt, breakEndMinInt, breakEndSecInt, 0)
                                        ' Adding the end second makes the timer rebuild in the
                                        ' exact second the break ends. For example, a break ending
                                        ' at 14:05:37 adds 37; at 14:05:37 Now is no longer before
                                        ' breakEnds, so the block is enforced again.
                                        magicSeconds.Add(breakEndSecInt)

                                        If Now < breakEnds Then
                                            sitesReleased = True
                                            magicSeconds.Add(breakEndSecInt)
                                            obj.Allowance = breakLength
                                            obj.AllowanceRemaining = Convert.ToInt32((breakEnds - Now).TotalSeconds).ToString()
                                        End If
                                    End If
                                ElseIf relevantBreak.StartsWith("delay,") Then
                                    ' Format:
                                    ' delay,type,unit,length,state,year,month,day,hour,minute,second.
                                    ' When state reads "delay", parts 4 to 9 give the moment the
                                    ' break ends. The break starts length minutes earlier; the
                                    ' unit is not read. The whole rule string replaces obj.Lock
                                    ' below.
                                    Dim breakInfoParts As String() = Split(relevantBreak.Substring(relevantBreak.IndexOf(",") + 1), ",")
                                    Dim breakType As String = breakInfoParts(0)
                                    Dim breakLengthUnit As String = breakInfoParts(1)
                                    Dim breakLength As String = breakInfoParts(2)
                                    Dim delayStarted As Boolean = breakInfoParts(3) = "delay"
                                    breakUsage = relevantBreak
                                    If delayStarted Then
                                        Dim breakEndYear As String = breakInfoParts(4)
                                        Dim breakEndMonth As String = breakInfoParts(5)
                                        Dim breakEndDay As String = breakInfoParts(6)
                                        Dim breakEndHour As String = breakInfoParts(7)
                                        Dim breakEndMin As String = breakInfoParts(8)
                                        Dim breakEndSec As String = breakInfoParts(9)
                                        Dim breakLengthInt As Integer = 0
                                        Dim breakEndYearInt As Integer = 0
                                        Dim breakEndMonthInt As Integer = 0
                                        Dim breakEndDayInt As Integer = 0
                                        Dim breakEndHourInt As Integer = 0
                                        Dim breakEndMinInt As Integer = 0
                                        Dim breakEndSecInt As Integer = 0
                                        Integer.TryParse(breakLength, breakLengthInt)
                                        Integer.TryParse(breakEndYear, breakEndYearInt)
                                        Integer.TryParse(breakEndMonth, breakEndMonthInt)
                                        Integer.TryParse(breakEndDay, breakEndDayInt)
                                        Integer.TryParse(breakEndHour, breakEndHourInt)
                                        Integer.TryParse(breakEndMin, breakEndMinInt)
                                        Integer.TryParse(breakEndSec, breakEndSecInt)
                                        Dim timeNow As DateTime = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second, 0)
                                        Dim breakEnds As DateTime = New Date(breakEndYearInt, breakEndMonthInt, breakEndDayInt, breakEndHourInt, breakEndMinInt, breakEndSecInt, 0)
                                        ' Example: a break ends at 15:30:20 with length 10, so it
                                        ' starts at 15:20:20. At 15:10, second 20 is added to
                                        ' magicSeconds. The rebuild at 15:20:20 finds the time
                                        ' inside the break, releases the sites and reports the
                                        ' seconds left.
                                        Dim breakStarts As DateTime = breakEnds.AddMinutes(-breakLengthInt)
                                        If breakStarts <= timeNow AndAlso timeNow < breakEnds Then
                                            magicSeconds.Add(breakEndSecInt)
                                            sitesReleased = True
                                            obj.Allowance = breakLength
                                            obj.AllowanceRemaining = Convert.ToInt32((breakEnds - Now).TotalSeconds).ToString()
                                        Else
                                            magicSeconds.Add(breakStarts.Second)
                                        End If
                                    End If
                                ElseIf relevantBreak.StartsWith("sessions,") Then
                                    ' Format:
                                    ' sessions,count,interval,minDownTime,weekday,hour,minute. The
                                    ' interval and reset fields work as for allowances.
                                    ' minDownTime is passed to GetSessionsFor as its
                                    ' maxSessionDurationInMinutes. The allowance sent is "x" with
                                    ' the number of sessions left.
                                    Dim breakInfoParts As String() = Split(relevantBreak.Substring(relevantBreak.IndexOf(",") + 1), ",")
                                    Dim breakCount As String = breakInfoParts(0)
                                    Dim breakInterval As String = breakInfoParts(1)
                                    Dim minDownTime As String = breakInfoParts(2)
                                    Dim breakWeekday As String = breakInfoParts(3)
                                    Dim breakHour As String = breakInfoParts(4)
                                    Dim breakMinute As String = breakInfoParts(5)
                                    Dim breakCountInt As Integer = 0
                                    Dim breakIntervalInt As Integer = 0
                                    Dim minDownTimeInt As Integer = 0
                                    Integer.TryParse(breakCount, breakCountInt)
                                    Integer.TryParse(breakInterval, breakIntervalInt)
                                    Integer.TryParse(minDownTime, minDownTimeInt)
                                    If breakIntervalInt > 0 Then
                                        accumulationStartTime = Now.AddMinutes(-breakIntervalInt)
                                        If scheduleTimeStart <> Nothing Then
                                            If accumulationStartTime < scheduleTimeStart Then
                                                accumulationStartTime = scheduleTimeStart
                                            End If
                                        Else
                                            If accumulationStartTime < unblockTimeStart Then
                                                accumulationStartTime = unblockTimeStart
                                            End If
                                        End If
                                        accumulationEndTime = Now
                                    ElseIf breakInterval = "day" Then
                                        Dim bhInt As Integer = 0
                                        Dim bmInt As Integer = 0
                                        Integer.TryParse(breakHour, bhInt)
                                        Integer.TryParse(breakMinute, bmInt)
                                        accumulationStartTime = New Date(Now.Year, Now.Month, Now.Day, bhInt, bmInt, 0, 0)
                                        If accumulationStartTime > Now Then
                                            accumulationStartTime = accumulationStartTime.AddDays(-1)
                                        End If
                                        If accumulationStartTime < unblockTimeStart Then
                                            accumulationStartTime = unblockTimeStart
                                        End If
                                        accumulationEndTime = Now
                                    ElseIf breakInterval = "week" Then
                                        Dim bwInt As Integer = 0
                                        Dim bhInt As Integer = 0
                                        Dim bmInt As Integer = 0
                                        Integer.TryParse(breakWeekday, bwInt)
                                        Integer.TryParse(breakHour, bhInt)
                                        Integer.TryParse(breakMinute, bmInt)
                                        Dim diff As Integer = (7 + (Now.DayOfWeek - bwInt)) Mod 7
                                        If diff = 0 AndAlso New Date(Now.Year, Now.Month, Now.Day, bhInt, bmInt, 0, 0) > Now Then
                                            diff = 7
                                        End If
                                        accumulationStartTime = Now.AddDays(-diff).Date.AddHours(bhInt).AddMinutes(bmInt)
                                        If accumulationStartTime < unblockTimeStart Then
                                            accumulationStartTime = unblockTimeStart
                                        End If
                                        accumulationEndTime = Now
                                    ElseIf breakInterval = "month" Then
                                        accumulationStartTime = New Date(Now.Year, Now.Month, 1, 0, 0, 0, 0)
                                        If accumulationStartTime < unblockTimeStart Then
                                            accumulationStartTime = unblockTimeStart
                                        End If
                                        accumulationEndTime = Now
                                    ElseIf breakInterval = "schedule" Then
                                        accumulationStartTime = scheduleTimeStart
                                        accumulationEndTime = Now
                                    End If

                                    Dim allowance As Integer = breakCountInt - GetSessionsFor(block.Key, accumulationStartTime, accumulationEndTime, minDownTimeInt)
                                    If allowance > 0 Then
                                        sitesReleased = True
                                        useAllowanceLists = True
                                        If settings.loadSettings.BlockAllowance = "true" Then
                                            breakUsed = True
                                        End If
                                        obj.Allowance = "x"
                                        obj.AllowanceRemaining = allowance.ToString()
                                    Else
                                        obj.Allowance = "x"
                                        obj.AllowanceRemaining = "0"
                                    End If
                                Else
                                    ' Break rules without a type prefix. For continuous blocks,
                                    ' usage counts from the block's start time, but not before
                                    ' today's midnight. For scheduled blocks it covers the whole
                                    ' schedule entry.
                                    If block.Value.Type = "continuous" Then
                                        accumulationStartTime = unblockTimeStart
                                        If unblockTimeStart < New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0) Then
                                            accumulationStartTime = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0)
                                        End If
                                        accumulationEndTime = Now
                                    Else
                                        accumulationStartTime = scheduleTimeStart
                                        accumulationEndTime = unblockTimeEnd
                                    End If
                                    ' "work,break" in minutes describes a repeating cycle. The
                                    ' cycle starts at the later of the window start and
                                    ' PomodoroTime. Example: with "50,10" and 55 minutes elapsed,
                                    ' 55 mod 60 = 55, which is 91.6667% and at least 83.3333%, so
                                    ' it is break with 60 - 55 = 5 minutes left. With 20 minutes
                                    ' elapsed it is work, with 60 - 10 - 20 = 30 minutes left.
                                    If relevantBreak.Contains(",") Then
                                        If pomodoroStart <> Nothing AndAlso pomodoroStart > accumulationStartTime Then
                                            accumulationStartTime = pomodoroStart
                                        End If

                                        Dim nowDate As New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0, 0)
                                        Dim totalWork As Integer = Integer.Parse(Split(relevantBreak, ",")(0))
                                        Dim totalBreak As Integer = Integer.Parse(Split(relevantBreak, ",")(1))
                                        Dim totalCycle As Integer = totalWork + totalBreak
                                        ' nowDate is truncated to the minute, and DateDiff counts
                                        ' minute boundaries crossed, so elapsedMins is a whole
                                        ' number of minutes.
                                        Dim elapsedMins As Integer = Convert.ToInt32(DateDiff(DateInterval.Minute, accumulationStartTime, nowDate))
                                        Dim currentPhasePercentage As Double = Math.Round((elapsedMins Mod totalCycle) / totalCycle * 100, 4)
                                        Dim breakPhasePercentage As Double = Math.Round(totalWork / totalCycle * 100, 4)

                                        If currentPhasePercentage >= breakPhasePercentage Then
                                            sitesReleased = True
                                            obj.PomodoroPeriodState = "break"
                                            obj.PomodoroPeriodRemaining = (totalCycle - (elapsedMins Mod totalCycle)).ToString()
                                        Else
                                            obj.PomodoroPeriodState = "work"
                                            obj.PomodoroPeriodRemaining = (totalCycle - totalBreak - (elapsedMins Mod totalCycle)).ToString()
                                        End If
                                    ElseIf relevantBreak = "none" Then
                                    Else
                                        ' A plain number is a daily (continuous) or per-entry
                                        ' (scheduled) allowance in minutes. For example, "30"
                                        ' gives 1800 seconds minus the time used in the window. A
                                        ' value that is not a number throws, which ends the whole
                                        ' rebuild in the Catch below.
                                        Dim allowance As Integer = Integer.Parse(relevantBreak)
                                        Dim allowanceRemaining As Integer = (allowance * 60) - GetSecondsSpentOn(block.Key, block.Value.Users, accumulationStartTime, accumulationEndTime)
                                        If allowanceRemaining > 0 Then
                                            sitesReleased = True
                                            useAllowanceLists = True
                                            If settings.loadSettings.BlockAllowance = "true" Then
                                                breakUsed = True
                                            End If
                                            obj.Allowance = (allowance * 60).ToString()
                                            obj.AllowanceRemaining = allowanceRemaining.ToString()
                                        Else
                                            obj.Allowance = (allowance * 60).ToString()
                                            obj.AllowanceRemaining = "0"
                                        End If
                                    End If
                                End If
                                ' While blocking, sites, exceptions and "title:" app entries go
                                ' into the block lists. During an allowance they go into the
                                ' allowance lists instead. During a break with no allowance
                                ' tracking (random text, delay or cycle break), nothing is listed,
                                ' so the block releases everything.
                                If Not sitesReleased Then
                                    obj.BlockList.AddRange(block.Value.Web)
                                    obj.ExceptionList.AddRange(block.Value.Exceptions)
                                    For Each app In block.Value.Apps
                                        If app.StartsWith("title:") Then
                                            obj.TitleList.Add(app.Substring(app.IndexOf(":") + 1))
                                        End If
                                    Next
                                ElseIf useAllowanceLists Then
                                    obj.AllowanceUrlList.AddRange(block.Value.Web)
                                    obj.ExceptionList.AddRange(block.Value.Exceptions)
                                    For Each app In block.Value.Apps
                                        If app.StartsWith("title:") Then
                                            obj.AllowanceTitleList.Add(app.Substring(app.IndexOf(":") + 1))
                                        End If
                                    Next
                                End If

                                ' For a password lock the browser gets only the SHA-256 digest. A
                                ' strict-password lock becomes "no-block-changes", with no
                                ' password at all, when PasswordStrict is "true" or its comma list
                                ' contains "newwebs". Otherwise it carries the global password's
                                ' digest.
                                obj.Lock = block.Value.Lock
                                If block.Value.Lock = "password" Then
                                    obj.Password = "SHA256-" & EncryptString(block.Value.Password)
                                ElseIf block.Value.Lock = "spassword" AndAlso (settings.loadSettings.PasswordStrict = "true" OrElse Split(settings.loadSettings.PasswordStrict, ",").Contains("newwebs")) Then
                                    obj.Lock = "no-block-changes"
                                ElseIf block.Value.Lock = "spassword" Then
                                    obj.Password = "SHA256-" & EncryptString(settings.loadSettings.Password)
                                ElseIf block.Value.Lock = "randomText" Then
                                    obj.RandomTextLength = block.Value.RandomTextLength
                                End If

                                ' Break state takes priority over the lock. A random-text rule
                                ' comes first, then a delay rule, then a used allowance. Each
                                ' clears the password and the text length, so they never reach the
                                ' browser alongside a break.
                                If randomText <> Nothing Then
                                    obj.Lock = randomText
                                    obj.RandomTextLength = ""
                                    obj.Password = ""
                                ElseIf breakUsage <> Nothing Then
                                    obj.Lock = breakUsage
                                    obj.RandomTextLength = ""
                                    obj.Password = ""
                                ElseIf breakUsed Then
                                    obj.Lock = "break-usage"
                                    obj.RandomTextLength = ""
                                    obj.Password = ""
                                End If
                            End If
                        End If
                        ' The next block is added only if the serialized list so far plus this
                        ' block stays within 999000 bytes. This keeps the whole message under the
                        ' 1 MB limit browsers place on one native message. A block that does not
                        ' fit is skipped, and later smaller blocks may still be added.
                        Dim stringSizeCurrent As Integer = Encoding.UTF8.GetByteCount(JsonConvert.SerializeObject(bli))
                        Dim stringSizeNextBlock As Integer = Encoding.UTF8.GetByteCount(JsonConvert.SerializeObject(obj))
                        If stringSizeCurrent + stringSizeNextBlock <= 999000 Then
                            bli.Blocks.Add(block.Key, obj)
                        End If
                    End If
                Next
            End If

            ' Setting values are placed between quotes as they are, with no JSON escaping. The
            ' extension therefore receives exactly the stored text, such as true, false, or the
            ' pro status.
            browserString = "{""version"": ""5"", ""blockListInfo"": " & JsonConvert.SerializeObject(bli) & ", ""paused"": """ & settings.Additional.Paused & """, ""statsEnabled"": """ & settings.loadSettings.StatsEnabled & """, ""statsEnabledIncognito"": """ & settings.loadSettings.StatsEnabledIncognito & """, ""statsStrict"": """ & settings.loadSettings.StatsStrict & """, ""blockEmbedded"": """ & settings.loadSettings.BlockEmbedded & """, ""blockCharity"": """ & settings.loadSettings.BlockCharity & """, ""blockInactive"": """ & settings.loadSettings.BlockInactive & """, ""forceAllowFile"": """ & settings.loadSettings.ForceAllowFile & """, ""isPro"": """ & settings.Additional.ProStatus & """, ""ignoreIncognito"": """ & ignoreIncognito & """}"
        Catch ex As Exception
            ' Any exception in any block, for example one malformed time string, lands here. The
            ' browser then gets no blocks at all, while the global flags are still sent.
            browserString = "{""version"": ""5"", ""blockListInfo"": {""blocks"":{}}, ""paused"": """ & settings.Additional.Paused & """, ""statsEnabled"": """ & settings.loadSettings.StatsEnabled & """, ""statsEnabledIncognito"": """ & settings.loadSettings.StatsEnabledIncognito & """, ""statsStrict"": """ & settings.loadSettings.StatsStrict & """, ""blockEmbedded"": """ & settings.loadSettings.BlockEmbedded & """, ""blockCharity"": """ & settings.loadSettings.BlockCharity & """, ""blockInactive"": """ & settings.loadSettings.BlockInactive & """, ""forceAllowFile"": """ & settings.loadSettings.ForceAllowFile & """, ""isPro"": """ & settings.Additional.ProStatus & """, ""ignoreIncognito"": """ & ignoreIncognito & """}"
        End Try
    End Sub

    ''' <summary>
    ''' Returns the seconds used in the time range; any failure returns 0. For the reserved id it is
    ''' the total of all application time. Otherwise each minute's usage is collected by its minute
    ''' key: matching sites and apps add to it, related exceptions subtract, and optional strict
    ''' records are merged in. Each minute is capped at 60 before the minutes are summed. When users
    ''' is not "all", only the current user's rows are counted.
    ''' </summary>
    Private Function GetSecondsSpentOn(blockId As String, users As String, startTime As Date, endTime As Date) As Integer
        Dim seconds As Integer = 0
        Try
            Dim startTimeS = startTime.Subtract(New Date(1970, 1, 1)).TotalSeconds.ToString("F0")
            Dim endTimeS = endTime.Subtract(New Date(1970, 1, 1)).TotalSeconds.ToString("F0")
            Dim currentUser As String = System.Environment.UserName.Replace("'", "''")
            Dim userClause As String = ""
            If users <> "all" Then
                userClause = " AND user = '" & currentUser & "'"
            End If
            If blockId = "Frozen Turkey" Or blockId.StartsWith("Frozen Turkey,") Then
                ' SUM over no rows is NULL, which turns into an empty string, so TryParse leaves
                ' the result at 0.
                Integer.TryParse(New SQLiteCommand("SELECT SUM(seconds) FROM statsApp WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause, dbHelper).ExecuteScalar().ToString(), seconds)
            Else
                Dim exceptionList As New List(Of String)
                Dim goodseconds As New Dictionary(Of Double, Double)
                Dim strictSeconds As New Dictionary(Of Double, Double)
                ' Keeps only the exceptions that relate to some blocked site. Wildcard exceptions
                ' always count. Otherwise one must be a subdomain or path of the other. Example:
                ' site "example.com" and exception "mail.example.com/inbox" match the first
                ' pattern.
                For Each web As String In settings.Blocks(blockId).Web.Distinct.ToArray
                    For Each e In settings.Blocks(blockId).Exceptions.Distinct
                        If e.Contains("*") Then
                            exceptionList.Add(e)
                        Else
                            If Regex.IsMatch(e, "^(.*\.)?" + (EscapeRegex(web)) + "(\/.*)?$") Or Regex.IsMatch(web, "^(.*\.)?" + (EscapeRegex(e)) + "(\/.*)?$") Then
                                exceptionList.Add(e)
                            End If
                        End If
                    Next
                Next
                For Each web As String In settings.Blocks(blockId).Web.Distinct
                    ' Turns a site entry into a LIKE pattern: a literal % is escaped, * becomes %,
                    ' and quotes are doubled. The six alternatives match the host itself, any
                    ' subdomain, either one followed by a path, or either one followed by a query.
                    ' For example, "news.site" matches "news.site", "m.news.site",
                    ' "news.site/page" and "news.site?q".
                    Dim webItem As String = web.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim webCommand As New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND (domain LIKE '" & webItem & "' ESCAPE '\' OR domain LIKE '%." & webItem & "' ESCAPE '\' OR domain LIKE '" & webItem & "/%' ESCAPE '\' OR domain LIKE '%." & webItem & "/%' ESCAPE '\' OR domain LIKE '" & webItem & "?%' ESCAPE '\' OR domain LIKE '%." & webItem & "?%' ESCAPE '\') GROUP BY date", dbBrowser)
                    Dim reader = webCommand.ExecuteReader()
                    While reader.Read
                        Dim key As Double = Convert.ToDouble(reader.Item("date"))
                        If goodseconds.ContainsKey(key) Then
                            goodseconds(key) = goodseconds(key) + Convert.ToDouble(reader.Item("SUM(seconds)"))
                        Else
                            goodseconds(key) = Convert.ToDouble(reader.Item("SUM(seconds)"))
                        End If
                        ' Keys are minutes, so one minute cannot hold more than 60 seconds even
                        ' when several entries match the same domain. For example, two entries
                        ' that both see 40 seconds in a minute give 80, which is stored as 60.
                        If goodseconds(key) > 60 Then
                            goodseconds(key) = 60
                        End If
                    End While
                    reader.Close()
                Next
                For Each exception As String In exceptionList
                    Dim webItem As String = exception.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim webCommand As New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND (domain LIKE '" & webItem & "' ESCAPE '\' OR domain LIKE '%." & webItem & "' ESCAPE '\' OR domain LIKE '" & webItem & "/%' ESCAPE '\' OR domain LIKE '%." & webItem & "/%' ESCAPE '\' OR domain LIKE '" & webItem & "?%' ESCAPE '\' OR domain LIKE '%." & webItem & "?%' ESCAPE '\') GROUP BY date", dbBrowser)
                    Dim reader = webCommand.ExecuteReader()
                    While reader.Read
                        Dim key As Double = Convert.ToDouble(reader.Item("date"))
                        ' Exceptions only reduce minutes that already have blocked usage, never
                        ' create minutes, and never go below zero.
                        If goodseconds.ContainsKey(key) Then
                            goodseconds(key) = goodseconds(key) - Convert.ToDouble(reader.Item("SUM(seconds)"))
                            If goodseconds(key) < 0 Then
                                goodseconds(key) = 0
                            End If
                        End If
                    End While
                    reader.Close()
                Next
                ' "file:" matches the full lowercased path or just the part after the last "/".
                ' "win10:" matches names under the WindowsApps or SystemApps folders. "folder:"
                ' matches a path prefix. "title:" matches window titles with LIKE. Entries with
                ' any other prefix are skipped.
                For Each app As String In settings.Blocks(blockId).Apps.Distinct.ToArray
                    Dim appItem As String = app.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim mainCommand As String = Nothing
                    If appItem.StartsWith("file:") Then
                        Dim file As String = appItem.Substring(5).ToLowerInvariant()
                        Dim file2 As String = file.Substring(file.LastIndexOf("/") + 1)
                        mainCommand = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND (file = '" & file & "' OR file = '" & file2 & "') GROUP BY date"
                    ElseIf appItem.StartsWith("win10:") Then
                        Dim win10 As String = appItem.Substring(6).ToLowerInvariant()
                        mainCommand = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND (file LIKE '%/windowsapps/%" & win10 & "' OR file LIKE '%/systemapps/%" & win10 & "') GROUP BY date"
                    ElseIf appItem.StartsWith("folder:") Then
                        Dim folder As String = appItem.Substring(7).ToLowerInvariant()
                        mainCommand = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND file LIKE '" & folder & "%' ESCAPE '\' GROUP BY date"
                    ElseIf appItem.StartsWith("title:") Then
                        Dim title As String = appItem.Substring(6).ToLowerInvariant()
                        mainCommand = "SELECT date, SUM(seconds) FROM statsTitle WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND title LIKE '" & title & "' ESCAPE '\' GROUP BY date"
                    End If
                    If mainCommand IsNot Nothing Then
                        Dim reader = New SQLiteCommand(mainCommand, dbHelper).ExecuteReader()
                        While reader.Read
                            Dim key As Double = Convert.ToDouble(reader.Item("date"))
                            If goodseconds.ContainsKey(key) Then
                                goodseconds(key) = goodseconds(key) + Convert.ToDouble(reader.Item("SUM(seconds)"))
                            Else
                                goodseconds(key) = Convert.ToDouble(reader.Item("SUM(seconds)"))
                            End If
                            If goodseconds(key) > 60 Then
                                goodseconds(key) = 60
                            End If
                        End While
                        reader.Close()
                    End If
                Next
                ' Strict records are totalled in strictSeconds without capping. Exceptions there
                ' may go negative, and the total is merged into each minute and clamped to 0 to
                ' 60. Example: a minute with 50 normal and 30 strict seconds becomes 60. A minute
                ' with no normal usage, 10 strict seconds and 20 exception seconds becomes 0.
                If settings.loadSettings.StatsStrict = "true" Then
                    For Each web As String In settings.Blocks(blockId).Web.Distinct
                        Dim webItem As String = web.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                        Dim webCommand As New SQLiteCommand("SELECT date, SUM(seconds) FROM statsStrict WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND (domain LIKE '" & webItem & "' ESCAPE '\' OR domain LIKE '%." & webItem & "' ESCAPE '\' OR domain LIKE '" & webItem & "/%' ESCAPE '\' OR domain LIKE '%." & webItem & "/%' ESCAPE '\' OR domain LIKE '" & webItem & "?%' ESCAPE '\' OR domain LIKE '%." & webItem & "?%' ESCAPE '\') GROUP BY date", dbBrowser)
                        Dim reader = webCommand.ExecuteReader()
                        While reader.Read
                            Dim key As Double = Convert.ToDouble(reader.Item("date"))
                            If strictSeconds.ContainsKey(key) Then
                                strictSeconds(key) = strictSeconds(key) + Convert.ToDouble(reader.Item("SUM(seconds)"))
                            Else
                                strictSeconds(key) = Convert.ToDouble(reader.Item("SUM(seconds)"))
                            End If
                        End While
                        reader.Close()
                    Next
                    For Each exception As String In exceptionList
                        Dim webItem As String = exception.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                        Dim webCommand As New SQLiteCommand("SELECT date, SUM(seconds) FROM statsStrict WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND (domain LIKE '" & webItem & "' ESCAPE '\' OR domain LIKE '%." & webItem & "' ESCAPE '\' OR domain LIKE '" & webItem & "/%' ESCAPE '\' OR domain LIKE '%." & webItem & "/%' ESCAPE '\' OR domain LIKE '" & webItem & "?%' ESCAPE '\' OR domain LIKE '%." & webItem & "?%' ESCAPE '\') GROUP BY date", dbBrowser)
                        Dim reader = webCommand.ExecuteReader()
                        While reader.Read
                            Dim key As Double = Convert.ToDouble(reader.Item("date"))
                            If strictSeconds.ContainsKey(key) Then
                                strictSeconds(key) = strictSeconds(key) - Convert.ToDouble(reader.Item("SUM(seconds)"))
                            End If
                        End While
                        reader.Close()
                    Next
                    For Each app As String In settings.Blocks(blockId).Apps.Distinct.ToArray
                        Dim appItem As String = app.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                        Dim mainCommand As String = Nothing
                        If appItem.StartsWith("file:") Then
                            Dim file As String = appItem.Substring(5).ToLowerInvariant()
                            Dim file2 As String = file.Substring(file.LastIndexOf("/") + 1)
                            mainCommand = "SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND (file = '" & file & "' OR file = '" & file2 & "') GROUP BY date"
                        ElseIf appItem.StartsWith("win10:") Then
                            Dim win10 As String = appItem.Substring(6).ToLowerInvariant()
                            mainCommand = "SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND (file LIKE '%/windowsapps/%" & win10 & "' OR file LIKE '%/systemapps/%" & win10 & "') GROUP BY date"
                        ElseIf appItem.StartsWith("folder:") Then
                            Dim folder As String = appItem.Substring(7).ToLowerInvariant()
                            mainCommand = "SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND file LIKE '" & folder & "%' ESCAPE '\' GROUP BY date"
                        ElseIf appItem.StartsWith("title:") Then
                            Dim title As String = appItem.Substring(6).ToLowerInvariant()
                            mainCommand = "SELECT date, SUM(seconds) FROM statsTitleStrict WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND title LIKE '" & title & "' ESCAPE '\' GROUP BY date"
                        End If
                        If mainCommand IsNot Nothing Then
                            Dim reader = New SQLiteCommand(mainCommand, dbHelper).ExecuteReader()
                            While reader.Read
                                Dim key As Double = Convert.ToDouble(reader.Item("date"))
                                If strictSeconds.ContainsKey(key) Then
                                    strictSeconds(key) = strictSeconds(key) + Convert.ToDouble(reader.Item("SUM(seconds)"))
                                Else
                                    strictSeconds(key) = Convert.ToDouble(reader.Item("SUM(seconds)"))
                                End If
                            End While
                            reader.Close()
                        End If
                    Next
                    For Each entry In strictSeconds
                        If goodseconds.ContainsKey(entry.Key) Then
                            goodseconds(entry.Key) = goodseconds(entry.Key) + entry.Value
                        Else
                            goodseconds(entry.Key) = entry.Value
                        End If
                        If goodseconds(entry.Key) > 60 Then
                            goodseconds(entry.Key) = 60
                        ElseIf goodseconds(entry.Key) < 0 Then
                            goodseconds(entry.Key) = 0
                        End If
                    Next
                End If

                ' The Double total is narrowed to Integer by implicit conversion.
                seconds = (goodseconds.Sum(Function(entry) entry.Value))
            End If
        Catch ex As Exception
        End Try
        Return seconds
    End Function


    ''' <summary>
    ''' Counts completed usage sessions in the range. Minutes are gathered as in GetSecondsSpentOn,
    ''' but without strict records. A session is a run of minutes with usage. It ends at a minute
    ''' with no usage, at a gap of more than 60 seconds between stored minutes, or once it reaches
    ''' maxSessionDurationInMinutes (when that is above 0). A session still running at the end is
    ''' not counted. Any failure returns 0.
    ''' </summary>
    Private Function GetSessionsFor(blockId As String, startTime As Date, endTime As Date, maxSessionDurationInMinutes As Integer) As Integer
        Dim sessions As Integer = 0
        Try
            Dim goodseconds As New Dictionary(Of Double, Double)
            Dim unifiedExceptionList As New List(Of String)
            Dim startTimeS = startTime.Subtract(New Date(1970, 1, 1)).TotalSeconds.ToString("F0")
            Dim endTimeS = endTime.Subtract(New Date(1970, 1, 1)).TotalSeconds.ToString("F0")
            ' The current time in the same local-time epoch seconds as the stored minute keys, so
            ' the age check below compares like with like.
            Dim currentTimeS = Convert.ToDouble(Now.Subtract(New Date(1970, 1, 1)).TotalSeconds.ToString("F0"))
            Dim currentUser As String = System.Environment.UserName.Replace("'", "''")
            Dim userClause As String = ""
            If settings.Blocks(blockId).Users <> "all" Then
                userClause = " AND user = '" & currentUser & "'"
            End If
            If blockId = "Frozen Turkey" Or blockId.StartsWith("Frozen Turkey,") Then
                Dim reader = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " GROUP BY date", dbHelper).ExecuteReader()
                While reader.Read
                    Dim key As Double = Convert.ToDouble(reader.Item("date"))
                    If goodseconds.ContainsKey(key) Then
                        goodseconds(key) = goodseconds(key) + Convert.ToDouble(reader.Item("SUM(seconds)"))
                    Else
                        goodseconds(key) = Convert.ToDouble(reader.Item("SUM(seconds)"))
                    End If
                    If goodseconds(key) > 60 Then
                        goodseconds(key) = 60
                    End If
                End While
                reader.Close()
            Else

                For Each web As String In settings.Blocks(blockId).Web.Distinct.ToArray
                    For Each e In settings.Blocks(blockId).Exceptions.Distinct
                        If e.Contains("*") Then
                            unifiedExceptionList.Add(e)
                        Else
                            If Regex.IsMatch(e, "^(.*\.)?" + (EscapeRegex(web)) + "(\/.*)?$") Or Regex.IsMatch(web, "^(.*\.)?" + (EscapeRegex(e)) + "(\/.*)?$") Then
                                unifiedExceptionList.Add(e)
                            End If
                        End If
                    Next
                Next

                For Each web As String In settings.Blocks(blockId).Web.Distinct
                    Dim webItem As String = web.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim reader = New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND (domain LIKE '" & webItem & "' ESCAPE '\' OR domain LIKE '%." & webItem & "' ESCAPE '\' OR domain LIKE '" & webItem & "/%' ESCAPE '\' OR domain LIKE '%." & webItem & "/%' ESCAPE '\' OR domain LIKE '" & webItem & "?%' ESCAPE '\' OR domain LIKE '%." & webItem & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()
                    While reader.Read
                        Dim key As Double = Convert.ToDouble(reader.Item("date"))
                        If goodseconds.ContainsKey(key) Then
                            goodseconds(key) = goodseconds(key) + Convert.ToDouble(reader.Item("SUM(seconds)"))
                        Else
                            goodseconds(key) = Convert.ToDouble(reader.Item("SUM(seconds)"))
                        End If
                        If goodseconds(key) > 60 Then
                            goodseconds(key) = 60
                        End If
                    End While
                    reader.Close()
                Next
                For Each exception As String In unifiedExceptionList
                    Dim webItem As String = exception.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim reader = New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND (domain LIKE '" & webItem & "' ESCAPE '\' OR domain LIKE '%." & webItem & "' ESCAPE '\' OR domain LIKE '" & webItem & "/%' ESCAPE '\' OR domain LIKE '%." & webItem & "/%' ESCAPE '\' OR domain LIKE '" & webItem & "?%' ESCAPE '\' OR domain LIKE '%." & webItem & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()
                    While reader.Read
                        Dim key As Double = Convert.ToDouble(reader.Item("date"))
                        If goodseconds.ContainsKey(key) Then
                            goodseconds(key) = goodseconds(key) - Convert.ToDouble(reader.Item("SUM(seconds)"))
                            If goodseconds(key) < 0 Then
                                goodseconds(key) = 0
                            End If
                        End If
                    End While
                    reader.Close()
                Next
                For Each app As String In settings.Blocks(blockId).Apps.Distinct.ToArray
                    Dim appItem As String = app.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim mainCommand As String = Nothing
                    If appItem.StartsWith("file:") Then
                        Dim file As String = appItem.Substring(5).ToLowerInvariant()
                        Dim file2 As String = file.Substring(file.LastIndexOf("/") + 1)
                        mainCommand = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND (file = '" & file & "' OR file = '" & file2 & "') GROUP BY date"
                    ElseIf appItem.StartsWith("win10:") Then
                        Dim win10 As String = appItem.Substring(6).ToLowerInvariant()
                        mainCommand = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND (file LIKE '%/windowsapps/%" & win10 & "' OR file LIKE '%/systemapps/%" & win10 & "') GROUP BY date"
                    ElseIf appItem.StartsWith("folder:") Then
                        Dim folder As String = appItem.Substring(7).ToLowerInvariant()
                        mainCommand = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND file LIKE '" & folder & "%' ESCAPE '\' GROUP BY date"
                    ElseIf appItem.StartsWith("title:") Then
                        Dim title As String = appItem.Substring(6).ToLowerInvariant()
                        mainCommand = "SELECT date, SUM(seconds) FROM statsTitle WHERE (date >= " & startTimeS & " AND date < " & endTimeS & ")" & userClause & " AND title LIKE '" & title & "' ESCAPE '\' GROUP BY date"
                    End If
                    If mainCommand IsNot Nothing Then
                        Dim reader = New SQLiteCommand(mainCommand, dbHelper).ExecuteReader()
                        While reader.Read
                            Dim key As Double = Convert.ToDouble(reader.Item("date"))
                            If goodseconds.ContainsKey(key) Then
                                goodseconds(key) = goodseconds(key) + Convert.ToDouble(reader.Item("SUM(seconds)"))
                            Else
                                goodseconds(key) = Convert.ToDouble(reader.Item("SUM(seconds)"))
                            End If
                            If goodseconds(key) > 60 Then
                                goodseconds(key) = 60
                            End If
                        End While
                        reader.Close()
                    End If
                Next
            End If

            Dim tally As Integer = 0
            Dim inSession As Boolean = False
            Dim currentSessionDuration As Integer = 0

            ' Sorted by minute so the gap checks compare neighbouring minutes.
            Dim items = goodseconds.OrderBy(Function(x) x.Key).ToList()
            For i As Integer = 0 To items.Count - 1
                Dim key As Double = items(i).Key

                If items(i).Value > 0 Then
                    If inSession = False Then
                        inSession = True
                        tally = tally + 1
                        currentSessionDuration = 1
                    Else
                        currentSessionDuration = currentSessionDuration + 1
                    End If
                    ' Example: with a maximum of 2, minutes t and t+60 close the first session.
                    ' Usage at t+120 then starts a second one, even without a gap.
                    If maxSessionDurationInMinutes > 0 AndAlso currentSessionDuration >= maxSessionDurationInMinutes Then
                        inSession = False
                    End If
                Else
                    inSession = False
                End If

                ' Example: usage at t, t+60 and t+120, then at t+300, checked at t+320. The
                ' 180-second gap ends the first session. The last minute is only 20 seconds old,
                ' 90 or less, so the second session is still running, and the final tally is 1.
                If i < items.Count - 1 Then
                    If items(i + 1).Key - key > 60 Then
                        inSession = False
                    End If
                Else
                    If currentTimeS - key > 90 Then
                        inSession = False
                    End If
                End If

                If inSession = False Then
                    currentSessionDuration = 0
                End If
            Next

            ' A session still running is not counted yet.
            If inSession AndAlso tally > 0 Then
                tally = tally - 1
            End If

            sessions = tally
        Catch ex As Exception

        End Try
        Return sessions
    End Function

    ''' <summary>
    ''' Writes a 32-bit length prefix, forced to little-endian, then the UTF-8 JSON bytes; this is
    ''' the framing of browser native messaging. The prefix counts bytes, not characters, so
    ''' non-ASCII text is measured correctly.
    ''' </summary>
    Private Sub SendDataToBrowser()
        Try
            Dim messageBytes() As Byte = Encoding.UTF8.GetBytes(browserString)
            Dim stringLengthInBytes() As Byte = BitConverter.GetBytes(messageBytes.Length)
            If Not BitConverter.IsLittleEndian Then
                Array.Reverse(stringLengthInBytes)
            End If
            Using stdout As Stream = Console.OpenStandardOutput()
                stdout.Write(stringLengthInBytes, 0, stringLengthInBytes.Length)
                stdout.Write(messageBytes, 0, messageBytes.Length)
                stdout.Flush()
            End Using
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies each dictionary and clears the original in statsLock, so reports arriving during the
    ''' writes go into the next batch. Rows are stamped with the start of the previous minute. For
    ''' example, a flush at 10:16:00 stores everything under 10:15:00 in epoch seconds. Blocked
    ''' visits keep their own per-second timestamps instead. Nothing is written or cleared while
    ''' settings is Nothing, so counts keep adding up until then.
    ''' </summary>
    Private Sub WriteStatsToDatabase()
        Try
            If settings IsNot Nothing Then
                Dim blockedBatch As Dictionary(Of String, List(Of String))
                Dim statsBatch, statsTitleBatch, statsStrictBatch, statsTitleStrictBatch As Dictionary(Of String, Integer)
                SyncLock statsLock
                    blockedBatch = New Dictionary(Of String, List(Of String))(blocked)
                    statsBatch = New Dictionary(Of String, Integer)(stats)
                    statsTitleBatch = New Dictionary(Of String, Integer)(statsTitle)
                    statsStrictBatch = New Dictionary(Of String, Integer)(statsStrict)
                    statsTitleStrictBatch = New Dictionary(Of String, Integer)(statsTitleStrict)
                    blocked.Clear()
                    stats.Clear()
                    statsTitle.Clear()
                    statsStrict.Clear()
                    statsTitleStrict.Clear()
                End SyncLock
                Dim currentTime As String = (New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0).Subtract(New Date(1970, 1, 1)).TotalSeconds - 60).ToString("F0")
                ' Stored as it is, apostrophes included, as the usage queries look it up.
                Dim currentUser As String = System.Environment.UserName
                For Each kvp In blockedBatch
                    For Each item In kvp.Value
                        ' INSERT OR IGNORE skips a visit if the table rejects it as a duplicate
                        ' row. A "\\" in the key is turned back into "@" before storing.
                        Dim sqlCommand As New SQLiteCommand("INSERT OR IGNORE INTO statsBlocked (date, domain, user) values (@date, @domain, @user)", dbBrowser)
                        sqlCommand.Parameters.Add(New SQLiteParameter("@date", item))
                        sqlCommand.Parameters.Add(New SQLiteParameter("@domain", kvp.Key.Replace("\\", "@")))
                        sqlCommand.Parameters.Add(New SQLiteParameter("@user", currentUser))
                        sqlCommand.ExecuteNonQuery()
                    Next
                Next
                For Each kvp In statsBatch
                    ' The zero-second insert makes sure a row exists. The UPDATE then adds this
                    ' batch's seconds to every row with the same minute, key and user, so a second
                    ' flush in the same minute adds to the total instead of replacing it.
                    Dim sqlCommand As New SQLiteCommand("INSERT OR IGNORE INTO stats (date, domain, seconds, user) values (@date, @domain, @seconds, @user)", dbBrowser)
                    sqlCommand.Parameters.Add(New SQLiteParameter("@date", currentTime))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@domain", kvp.Key.Replace("\\", "@")))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@seconds", 0))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@user", currentUser))
                    sqlCommand.ExecuteNonQuery()

                    sqlCommand = New SQLiteCommand("UPDATE stats SET seconds = seconds + @seconds WHERE (date = @date AND domain = @domain AND user = @user)", dbBrowser)
                    sqlCommand.Parameters.Add(New SQLiteParameter("@seconds", kvp.Value))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@date", currentTime))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@domain", kvp.Key.Replace("\\", "@")))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@user", currentUser))
                    sqlCommand.ExecuteNonQuery()
                Next
                For Each kvp In statsTitleBatch
                    Dim sqlCommand As New SQLiteCommand("INSERT OR IGNORE INTO statsTitle (date, title, seconds, user) values (@date, @title, @seconds, @user)", dbBrowser)
                    sqlCommand.Parameters.Add(New SQLiteParameter("@date", currentTime))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@title", kvp.Key.Replace("\\", "@")))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@seconds", 0))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@user", currentUser))
                    sqlCommand.ExecuteNonQuery()

                    sqlCommand = New SQLiteCommand("UPDATE statsTitle SET seconds = seconds + @seconds WHERE (date = @date AND title = @title AND user = @user)", dbBrowser)
                    sqlCommand.Parameters.Add(New SQLiteParameter("@seconds", kvp.Value))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@date", currentTime))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@title", kvp.Key.Replace("\\", "@")))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@user", currentUser))
                    sqlCommand.ExecuteNonQuery()
                Next
                For Each kvp In statsStrictBatch
                    Dim sqlCommand As New SQLiteCommand("INSERT OR IGNORE INTO statsStrict (date, domain, seconds, user) values (@date, @domain, @seconds, @user)", dbBrowser)
                    sqlCommand.Parameters.Add(New SQLiteParameter("@date", currentTime))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@domain", kvp.Key.Replace("\\", "@")))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@seconds", 0))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@user", currentUser))
                    sqlCommand.ExecuteNonQuery()

                    sqlCommand = New SQLiteCommand("UPDATE statsStrict SET seconds = seconds + @seconds WHERE (date = @date AND domain = @domain AND user = @user)", dbBrowser)
                    sqlCommand.Parameters.Add(New SQLiteParameter("@seconds", kvp.Value))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@date", currentTime))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@domain", kvp.Key.Replace("\\", "@")))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@user", currentUser))
                    sqlCommand.ExecuteNonQuery()
                Next
                For Each kvp In statsTitleStrictBatch
                    Dim sqlCommand As New SQLiteCommand("INSERT OR IGNORE INTO statsTitleStrict (date, title, seconds, user) values (@date, @title, @seconds, @user)", dbBrowser)
                    sqlCommand.Parameters.Add(New SQLiteParameter("@date", currentTime))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@title", kvp.Key.Replace("\\", "@")))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@seconds", 0))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@user", currentUser))
                    sqlCommand.ExecuteNonQuery()

                    sqlCommand = New SQLiteCommand("UPDATE statsTitleStrict SET seconds = seconds + @seconds WHERE (date = @date AND title = @title AND user = @user)", dbBrowser)
                    sqlCommand.Parameters.Add(New SQLiteParameter("@seconds", kvp.Value))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@date", currentTime))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@title", kvp.Key.Replace("\\", "@")))
                    sqlCommand.Parameters.Add(New SQLiteParameter("@user", currentUser))
                    sqlCommand.ExecuteNonQuery()
                Next
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the 4-byte length prefix in native byte order, then exactly that many bytes of UTF-8,
    ''' so nothing of the next message is taken. It returns "" when no length bytes arrive, meaning
    ''' stdin has closed. A length of 2048 or more (its body is read and dropped), a zero length, a
    ''' read that returns nothing, or any exception gives "error" instead, and Main ignores such a
    ''' message.
    ''' </summary>
    Private Function Read() As String
        Try
            Dim stdin As Stream = Console.OpenStandardInput()
            Dim length As Integer = 0

            Dim lengthBytes(3) As Byte
            If stdin.Read(lengthBytes, 0, 4) > 0 Then
                length = BitConverter.ToInt32(lengthBytes, 0)

                ' ReadBytes reads no further than length, and stops early only when stdin closes.
                ' The reader is not disposed, as that would close stdin.
                Dim buffer As Byte() = New BinaryReader(stdin).ReadBytes(length)
                If length < 2048 AndAlso buffer.Length > 0 Then
                    Return Encoding.UTF8.GetString(buffer)
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
        End Try
        Return "error"
    End Function

    ''' <summary>
    ''' Appends the exception, tagged with the current time, to error.log in the logs folder,
    ''' creating the folder first if needed. A log that has grown past 1,000,000 bytes is
    ''' overwritten instead, so the file stays about that size. Failures while logging are ignored.
    ''' </summary>
    Private Sub WriteError(ByVal e As Exception)
        Try
            Dim ctmsgErrorFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Cold Turkey\logs"
            Dim ctmsgErrorLogPath As String = ctmsgErrorFolder & "\error.log"
            Dim append As Boolean = True
            If IO.Directory.Exists(ctmsgErrorFolder) Then
                If IO.File.Exists(ctmsgErrorLogPath) Then
                    If New FileInfo(ctmsgErrorLogPath).Length > 1000000 Then
                        append = False
                    End If
                End If
                Using writer As StreamWriter = New StreamWriter(ctmsgErrorLogPath, append)
                    writer.WriteLine("CTMsgHostEdge [" & Now & "]" & vbNewLine & e.ToString())
                End Using
            Else
                IO.Directory.CreateDirectory(ctmsgErrorFolder)
                Using writer As StreamWriter = New StreamWriter(ctmsgErrorLogPath, append)
                    writer.WriteLine("CTMsgHostEdge [" & Now & "]" & vbNewLine & e.ToString())
                End Using
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the 64-bit registry view on 64-bit Windows, so a 32-bit process reads the same policy
    ''' keys as 64-bit programs. The subkey is opened read-only. A missing subkey gives Nothing, and
    ''' an empty path returns the hive root.
    ''' </summary>
    Private Function GetLMRegistryKey(keyPath As String) As RegistryKey
        Dim key As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, If(Environment.Is64BitOperatingSystem, RegistryView.Registry64, RegistryView.Registry32))
        If Not String.IsNullOrEmpty(keyPath) Then
            key = key.OpenSubKey(keyPath)
        End If
        Return key
    End Function

    ''' <summary>
    ''' Same as GetLMRegistryKey, but for the current user's hive.
    ''' </summary>
    Private Function GetCURegistryKey(keyPath As String) As RegistryKey
        Dim key As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, If(Environment.Is64BitOperatingSystem, RegistryView.Registry64, RegistryView.Registry32))
        If Not String.IsNullOrEmpty(keyPath) Then
            key = key.OpenSubKey(keyPath)
        End If
        Return key
    End Function

    ''' <summary>
    ''' Quotes one argument for the Windows command-line parser. Backslashes before a quote are
    ''' doubled and one more is added to escape the quote. Backslashes before the closing quote are
    ''' doubled. All other backslashes stay as they are. Examples: a\"b becomes "a\\\"b", and
    ''' C:\dir\ becomes "C:\dir\\".
    ''' </summary>
    Private Function QuoteArgument(value As String) As String
        Dim sb As New StringBuilder("""")
        Dim backslashes As Integer = 0
        For Each c As Char In value
            If c = "\"c Then
                backslashes += 1
            ElseIf c = """"c Then
                sb.Append("\"c, backslashes * 2 + 1)
                backslashes = 0
                sb.Append(c)
            Else
                sb.Append("\"c, backslashes)
                backslashes = 0
                sb.Append(c)
            End If
        Next
        sb.Append("\"c, backslashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Backslashes are escaped first, so the backslashes added by the later replacements are not
    ''' doubled. The * wildcard becomes .*, so "*.example.com" turns into ".*\.example\.com". The
    ''' other listed characters are matched literally.
    ''' </summary>
    Private Function EscapeRegex(input As String) As String
        Return input.Replace("\", "\\").Replace(".", "\.").Replace("*", ".*").Replace("[", "\[").Replace("^", "\^").Replace("$", "\$").Replace("|", "\|").Replace("?", "\?").Replace("+", "\+").Replace("(", "\(").Replace(")", "\)").Replace("{", "\{").Replace("#", "\#")
    End Function

End Module
