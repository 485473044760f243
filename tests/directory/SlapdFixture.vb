Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Stands in for a domain's directory server: Debian's slapd on 127.0.0.1 at a spare port, set up
''' from tests/directory (slapd.conf, ad.schema) in a temporary folder and loaded with
''' tests/directory/seed.ldif through ldapadd. One per test class (xunit IClassFixture); stopped and
''' removed on Dispose. Linked into the ElneDex and ZendaVan test projects.
''' </summary>
Public Class SlapdFixture
    Implements IDisposable

    Public Const Domain As String = "school.local"
    Public Const User As String = "CN=Administrator,OU=Staff,DC=school,DC=local"
    Public Const Password As String = "Passw0rd"

    Public ReadOnly Port As Integer
    Private ReadOnly m_Folder As String
    Private ReadOnly m_Slapd As Process

    ''' <summary>"127.0.0.1:port", what the code takes as its server.</summary>
    Public ReadOnly Property Server As String
        Get
            Return "127.0.0.1:" & Port
        End Get
    End Property

    Public Sub New()
        If Not File.Exists("/usr/sbin/slapd") Then Throw New InvalidOperationException("slapd is not installed (apt-get install slapd ldap-utils)")
        Dim source As String = FindSourceFolder()
        m_Folder = Path.Combine(Path.GetTempPath(), "slapd-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(m_Folder, "db"))
        File.Copy(Path.Combine(source, "ad.schema"), Path.Combine(m_Folder, "ad.schema"))
        File.WriteAllText(Path.Combine(m_Folder, "core.schema"), File.ReadAllText("/etc/ldap/schema/core.schema").Replace("NAME ( 'ou' ", "NAME ( 'OU' ").Replace("NAME ( 'dc' ", "NAME ( 'DC' "))
        File.WriteAllText(Path.Combine(m_Folder, "slapd.conf"), File.ReadAllText(Path.Combine(source, "slapd.conf")).Replace("@DIR@", m_Folder))

        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        ' -d 0 keeps slapd in the foreground, so this Process is the server itself.
        m_Slapd = Process.Start(New ProcessStartInfo("/usr/sbin/slapd", String.Format("-f ""{0}"" -h ldap://127.0.0.1:{1}/ -d 0", Path.Combine(m_Folder, "slapd.conf"), Port)) With {.UseShellExecute = False})

        Dim ready As Boolean = False
        For i As Integer = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", Port)
                    ready = True
                End Using
                Exit For
            Catch ex As SocketException
                If m_Slapd.HasExited Then Exit For
                Threading.Thread.Sleep(100)
            End Try
        Next
        If Not ready Then
            Dispose()
            Throw New InvalidOperationException("slapd did not start on port " & Port)
        End If

        Dim load As New ProcessStartInfo("ldapadd", String.Format("-x -H ldap://127.0.0.1:{0}/ -D cn=admin,dc=school,dc=local -w admin-secret -f ""{1}""", Port, Path.Combine(source, "seed.ldif"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(load)
            p.StandardOutput.ReadToEnd()
            Dim errors As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then
                Dispose()
                Throw New InvalidOperationException("ldapadd failed: " & errors)
            End If
        End Using
    End Sub

    ''' <summary>tests/directory, found upwards from the test assembly's folder.</summary>
    Private Shared Function FindSourceFolder() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While d IsNot Nothing
            Dim candidate As String = Path.Combine(d.FullName, "tests", "directory")
            If File.Exists(Path.Combine(candidate, "seed.ldif")) Then Return candidate
            d = d.Parent
        End While
        Throw New DirectoryNotFoundException("tests/directory not found above " & AppDomain.CurrentDomain.BaseDirectory)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Slapd IsNot Nothing AndAlso Not m_Slapd.HasExited Then
            m_Slapd.Kill()
            m_Slapd.WaitForExit(5000)
        End If
        Try
            Directory.Delete(m_Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
