<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host exe started as the browser starts it, with length-prefixed messages both ways.
''' </summary>
Public Class HostProcess
    Implements IDisposable

    Public ReadOnly Process As Process
    Private ReadOnly messages As New BlockingCollection(Of String)

    Public Sub New()
        Process = Process.Start(New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CTMsgHostEdge.exe")) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        Dim reader As New Thread(AddressOf ReadMessages) With {.IsBackground = True}
        reader.Start()
    End Sub

    Private Sub ReadMessages()
        ' ReadBytes gives fewer bytes than asked for only when the host has closed its end.
        Dim output As New BinaryReader(Process.StandardOutput.BaseStream)
        Dim lengthBytes As Byte() = output.ReadBytes(4)
        While lengthBytes.Length = 4
            Dim length As Integer = BitConverter.ToInt32(lengthBytes, 0)
            Dim body As Byte() = output.ReadBytes(length)
            If body.Length < length Then Exit While
            messages.Add(Text.Encoding.UTF8.GetString(body))
            lengthBytes = output.ReadBytes(4)
        End While
        messages.CompleteAdding()
    End Sub

    ''' <summary>
    ''' The next message from the host, or Nothing when none comes within the time.
    ''' </summary>
    Public Function NextMessage(Optional timeoutSeconds As Double = 15) As JObject
        Dim text As String = Nothing
        If messages.TryTake(text, TimeSpan.FromSeconds(timeoutSeconds)) Then Return JObject.Parse(text)
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends the messages in one write and pauses, as a browser does between messages.
    ''' </summary>
    Public Sub SendRaw(ParamArray bodies As Byte()())
        Dim data As Byte() = bodies.SelectMany(Function(body) BitConverter.GetBytes(body.Length).Concat(body)).ToArray()
        Process.StandardInput.BaseStream.Write(data, 0, data.Length)
        Process.StandardInput.BaseStream.Flush()
        Thread.Sleep(300)
    End Sub

    Public Sub Send(ParamArray payloads As String())
        SendRaw(payloads.Select(Function(payload) Text.Encoding.UTF8.GetBytes(JsonConvert.ToString(payload))).ToArray())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Process.StandardInput.Close()
        Catch ex As IOException
        End Try
        If Not Process.WaitForExit(10000) Then Process.Kill()
    End Sub
End Class

''' <summary>
''' The host's data files, settings rows and times, shared by all tests.
''' </summary>
Public Module HostData
    Public ReadOnly Folder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & Metadata("HostDataFolder")
    Public ReadOnly ReservedId As String = Metadata("ReservedBlockId")
    Public ReadOnly UserName As String = Environment.UserName

    Private Function Metadata(key As String) As String
        Return GetType(HostData).Assembly.GetCustomAttributes(GetType(Reflection.AssemblyMetadataAttribute), False).Cast(Of Reflection.AssemblyMetadataAttribute)().First(Function(a) a.Key = key).Value
    End Function

    Public Function DataPath(name As String) As String
        Return Folder & "\" & name
    End Function

    ''' <summary>
    ''' Waits until the clock is clear of midnight and of the turn of the minute, then makes the
    ''' three databases anew from the shipped schema.
    ''' </summary>
    Public Sub ResetDatabases()
        While Now.TimeOfDay > New TimeSpan(23, 48, 0) OrElse Now.TimeOfDay < New TimeSpan(0, 12, 0) OrElse Now.Second < 2 OrElse Now.Second > 42
            Thread.Sleep(500)
        End While
        For Each name In {"app", "helper", "browser"}
            File.Delete(DataPath("data-" & name & ".db"))
            Execute(name, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema", "data-" & name & ".sql")))
        Next
    End Sub

    Public Sub Execute(db As String, sql As String, ParamArray values As Object())
        Using connection As New SQLiteConnection("Data Source=" & DataPath("data-" & db & ".db") & ";Version=3;")
            connection.Open()
            Using command As New SQLiteCommand(sql, connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Rows(db As String, sql As String) As List(Of String)
        Dim result As New List(Of String)
        Using connection As New SQLiteConnection("Data Source=" & DataPath("data-" & db & ".db") & ";Version=3;")
            connection.Open()
            Using reader = New SQLiteCommand(sql, connection).ExecuteReader()
                While reader.Read()
                    result.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader(i).ToString())))
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Stores the settings row; single quotes in the text stand for double quotes.
    ''' </summary>
    Public Sub StoreSettings(json As String)
        Execute("app", "INSERT OR REPLACE INTO settings (key, value) VALUES ('settings', @p0)", json.Replace("'", """"))
    End Sub

    ''' <summary>
    ''' A continuous, enabled block for all users that lists one site; extra JSON members override.
    ''' </summary>
    Public Function Block(Optional extra As String = "", Optional web As String = "site.test") As String
        Return "{'enabled':'true','users':'all','type':'continuous','startTime':'2020,1,1,0,0','break':'none','lock':'none','web':['" & web & "'],'exceptions':['free.site.test'],'apps':['title:Site*','file:/usr/bin/game']" & extra & "}"
    End Function

    ''' <summary>
    ''' A usage row of the minute that holds the given time, in local epoch seconds.
    ''' </summary>
    Public Sub AddUsage(db As String, table As String, column As String, at As Date, key As String, seconds As Integer)
        Execute(db, "INSERT INTO " & table & " (date, " & column & ", seconds, user) VALUES (@p0, @p1, @p2, @p3)", Epoch(MinuteStart(at)), key, seconds, UserName)
    End Sub

    Public Function Epoch(at As Date) As Long
        Return CLng(at.Subtract(New Date(1970, 1, 1)).TotalSeconds)
    End Function

    Public Function MinuteStart(at As Date) As Date
        Return New Date(at.Year, at.Month, at.Day, at.Hour, at.Minute, 0)
    End Function

    ''' <summary>Hour and minute as "h,m", the form of window and schedule times.</summary>
    Public Function HM(at As Date) As String
        Return at.Hour & "," & at.Minute
    End Function

    ''' <summary>"year,month,day,hour,minute", and ",second" when asked.</summary>
    Public Function Stamp(at As Date, Optional withSeconds As Boolean = False) As String
        Return at.Year & "," & at.Month & "," & at.Day & "," & at.Hour & "," & at.Minute & If(withSeconds, "," & at.Second, "")
    End Function

    ''' <summary>
    ''' Starts the host on the stored data and returns its first message's blocks.
    ''' </summary>
    Public Function FirstBlocks(settings As String) As JObject
        StoreSettings(settings)
        Using host As New HostProcess()
            Return host.NextMessage()("blockListInfo")("blocks")
        End Using
    End Function
End Module
