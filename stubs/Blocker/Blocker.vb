' Stand-in for the desktop blocker, a host program that this project does not rebuild. Each run
' adds one line to blocker-commands.txt in its own folder: the arguments it received, separated by
' tabs. It writes nothing to stdout, which it shares with the host's pipe to the browser.
Module Blocker
    Sub Main(args As String())
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "blocker-commands.txt"), String.Join(vbTab, args) & vbLf)
    End Sub
End Module
