' Stand-in for the account-to-SID lookup that 004 MetroAppInterface makes with NTAccount.Translate
' to find the user's hive under HKEY_USERS. Under Mono the lookup fails (IdentityNotMappedException):
' there the user's SID is the Unix user SID S-1-22-1-<uid> (the form Samba gives), the uid read from
' /proc/self/status.
Imports System.IO
Imports System.Security.Principal

Namespace Global.MetroAppInterface
    Public Module AccountSid
        Public Function SidOf(ByVal pAccount As NTAccount) As SecurityIdentifier
            Try
                Return CType(pAccount.Translate(GetType(SecurityIdentifier)), SecurityIdentifier)
            Catch ex As IdentityNotMappedException
                Dim uid As String = File.ReadAllLines("/proc/self/status").First(Function(l) l.StartsWith("Uid:")).Split(ChrW(9))(1)
                Return New SecurityIdentifier("S-1-22-1-" & uid)
            End Try
        End Function
    End Module
End Namespace
