' Stand-in for the desktop blocker, a host program that this project does not rebuild. Each run
' adds one line to blocker-commands.txt in its own folder: the arguments it received, separated by
' tabs. It writes nothing to stdout, which it shares with the host's pipe to the browser.
Module Blocker
    Sub Main(args As String())
        Dim line As Byte() = Text.Encoding.UTF8.GetBytes(String.Join(vbTab, args) & vbLf)
        Using log As New IO.FileStream(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "blocker-commands.txt"), IO.FileMode.OpenOrCreate, IO.FileAccess.Write, IO.FileShare.ReadWrite)
            ' Runs started together would write over each other's line, so each one waits for
            ' the lock on the file before it writes at the end.
            Do
                Try
                    log.Lock(0, Long.MaxValue)
                    Exit Do
                Catch ex As IO.IOException
                    Threading.Thread.Sleep(10)
                End Try
            Loop
            log.Seek(0, IO.SeekOrigin.End)
            log.Write(line, 0, line.Length)
        End Using
    End Sub
End Module
