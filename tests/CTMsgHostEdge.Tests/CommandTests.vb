''' <summary>
''' Sends each command text to a running host and checks, in order, the arguments the stub blocker
''' logs in blocker-commands.txt, one tab-separated line per run.
''' </summary>
Public Class CommandTests

    <Fact>
    Public Sub CommandsReachTheDesktopBlocker()
        ResetDatabases()
        StoreSettings("{'blocks':{}}")
        Dim commandLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "blocker-commands.txt")
        ' Removing the old log makes line i belong to the i-th command.
        File.Delete(commandLog)
        Dim expected = {("open-blocker", ""),
                        ("pause", "-pause|CTMsgHostOrServiceHubHelper|start"),
                        ("add-block@My Block@Example.COM", "-add|My Block|-web|example.com"),
                        ("start-block@My Block", "-start|My Block"),
                        ("start-delay-break@My Block", "-start-delay-break|My Block"),
                        ("stop-delay-break@My Block", "-stop-delay-break|My Block"),
                        ("start-random-text-unblock@My Block", "-start-random-text-unblock|My Block")}
        Using host As New HostProcess()
            host.NextMessage()
            For i As Integer = 0 To expected.Length - 1
                host.Send(expected(i).Item1)
                Dim waited As Integer = 0
                ' Waits up to 10 s (100 × 100 ms) for line i + 1 before sending the next command,
                ' so the lines keep the order of the commands.
                While (Not File.Exists(commandLog) OrElse File.ReadAllLines(commandLog).Length <= i) AndAlso waited < 100
                    Thread.Sleep(100)
                    waited += 1
                End While
            Next
        End Using
        ' Tabs are shown as "|". open-blocker passes no arguments and logs an empty line, and the
        ' site of add-block arrives lowercased.
        Assert.Equal(expected.Select(Function(e) e.Item2), File.ReadAllLines(commandLog).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub
End Class
