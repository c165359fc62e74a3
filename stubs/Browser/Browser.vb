' Stand-in for the browser, which starts the host and talks to it over its stdin and stdout. Each
' line typed on stdin goes to the host as one message holding that line as a JSON string; each
' message from the host is printed on one line. When stdin ends, the host's stdin is closed.

Module Browser
    Sub Main()
        Dim host As New Process()
        host.StartInfo = New ProcessStartInfo(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CTMsgHostEdge.exe")) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        host.Start()
        Dim reader As New Thread(Sub() PrintMessages(host.StandardOutput.BaseStream))
        reader.Start()

        Dim hostIn As IO.Stream = host.StandardInput.BaseStream
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim body As Byte() = Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.ToString(line))
            hostIn.Write(BitConverter.GetBytes(body.Length), 0, 4)
            hostIn.Write(body, 0, body.Length)
            hostIn.Flush()
            line = Console.ReadLine()
        End While
        hostIn.Close()
        host.WaitForExit()
        reader.Join()
    End Sub

    Private Sub PrintMessages(output As IO.Stream)
        ' ReadBytes gives fewer bytes than asked for only when the host has closed its end.
        Dim reader As New IO.BinaryReader(output)
        Dim lengthBytes As Byte() = reader.ReadBytes(4)
        While lengthBytes.Length = 4
            Dim length As Integer = BitConverter.ToInt32(lengthBytes, 0)
            Dim body As Byte() = reader.ReadBytes(length)
            If body.Length < length Then Exit While
            Console.WriteLine(Text.Encoding.UTF8.GetString(body))
            lengthBytes = reader.ReadBytes(4)
        End While
    End Sub
End Module
