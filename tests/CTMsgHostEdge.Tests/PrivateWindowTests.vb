''' <summary>
''' Checks the ignoreIncognito flag in the host's first message against Edge policy values in the
''' registry and against the parental-controls settings file. Each value or file the test writes is
''' removed again in a Finally block, even when an assertion fails.
''' </summary>
Public Class PrivateWindowTests

    Private Const PolicyKey As String = "SOFTWARE\Policies\Microsoft\Edge"

    Private Shared Function IgnoreIncognito() As String
        StoreSettings("{'blocks':{}}")
        Using host As New HostProcess()
            Return host.NextMessage()("ignoreIncognito").ToString()
        End Using
    End Function

    <Fact>
    Public Sub PolicyValuesTurnOffPrivateWindows()
        ResetDatabases()
        Assert.Equal("false", IgnoreIncognito())
        ' For each hive and policy it first writes the value that leaves private windows available
        ' (Item3), expecting "false", then the one that turns them off (Item2), expecting "true":
        ' InPrivateModeAvailability 1 or InPrivateEnabled 0.
        For Each hive In {Registry.LocalMachine, Registry.CurrentUser}
            For Each policy In {("InPrivateModeAvailability", 1, 0), ("InPrivateEnabled", 0, 1)}
                Try
                    For Each value In {policy.Item3, policy.Item2}
                        Using key = hive.CreateSubKey(PolicyKey)
                            key.SetValue(policy.Item1, value)
                        End Using
                        Assert.True(If(value = policy.Item2, "true", "false") = IgnoreIncognito(), hive.Name & " " & policy.Item1 & " " & value)
                    Next
                Finally
                    ' False stops a missing key from raising an error during cleanup.
                    hive.DeleteSubKeyTree(PolicyKey, False)
                End Try
            Next
        Next
    End Sub

    <Fact>
    Public Sub ParentalControlsOfTheCurrentUserTurnOffPrivateWindows()
        ResetDatabases()
        Dim settingsFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\Windows\Parental Controls\settings\settings.bin"
        ' The same SID form that the Principal stub builds, so the entry belongs to the current
        ' user.
        Dim sid As String = "S-1-22-1-" & Security.Principal.WindowsIdentity.GetCurrent().Token.ToString()
        Try
            ' The tuple holds managed, enabled, activity reporting and the expected flag. Only the
            ' case with all three set gives "true".
            For Each flags In {("true", "true", "false", "false"), ("true", "true", "true", "true")}
                Dim entry As String = "{'IsManagedUser':" & flags.Item1 & ",'Enabled':" & flags.Item2 & ",'ActivityReportingEnabled':" & flags.Item3 & "}"
                ' An empty entry for another account sits beside the current user's, and the file
                ' ends with a NUL character.
                File.WriteAllText(settingsFile, ("{'ChildAccounts':{'S-1-5-21-1':{},'" & sid & "':" & entry & "}}").Replace("'", """") & Chr(0))
                Assert.Equal(flags.Item4, IgnoreIncognito())
            Next
        Finally
            File.Delete(settingsFile)
        End Try
    End Sub
End Class
