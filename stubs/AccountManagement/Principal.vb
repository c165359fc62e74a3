' Stand-in for the part of System.DirectoryServices.AccountManagement that the host calls, for
' Mono, which lacks that assembly. The current user is the Unix user, with the SID S-1-22-1-<uid>.

Public MustInherit Class Principal
    Public Property Sid As SecurityIdentifier
End Class

Public Class UserPrincipal
    Inherits Principal

    ''' <summary>
    ''' Under Mono the token of the current identity is the Unix uid.
    ''' </summary>
    Public Shared ReadOnly Property Current As UserPrincipal
        Get
            Return New UserPrincipal With {.Sid = New SecurityIdentifier("S-1-22-1-" & WindowsIdentity.GetCurrent().Token.ToString())}
        End Get
    End Property
End Class
