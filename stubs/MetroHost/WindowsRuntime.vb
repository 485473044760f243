' Stand-in for the Windows Runtime package API that 004 MetroAppInterface calls
' (Windows.Management.Deployment.PackageManager, Windows.ApplicationModel.Package and PackageId),
' which exists only on Windows 8 and later. Written from 004's calls.
'
' FindPackagesForUser lists the packages in the file that the METRO_PACKAGES_FILE environment
' variable names, one a line: "<package full name>|<execution state>", the full name in Windows's
' form Name_Version_Architecture_ResourceId_PublisherId and the state one of Unknown, Running,
' Suspending, Suspended, Terminated. The stand-ins of PackageDebugSettings and
' ApplicationActivationManager (MetroComClasses.vb) keep each package's state in that file.
Imports System.IO

Namespace Global.Windows.ApplicationModel
    Public Class PackageId
        Public Property FullName As String

        ''' <summary>The name part of the full name.</summary>
        Public ReadOnly Property Name As String
            Get
                Return FullName.Split("_"c)(0)
            End Get
        End Property

        ''' <summary>Name_PublisherId, the part of an AppUserModelId before "!".</summary>
        Public ReadOnly Property FamilyName As String
            Get
                Dim parts() As String = FullName.Split("_"c)
                Return parts(0) & "_" & parts(parts.Length - 1)
            End Get
        End Property
    End Class

    Public Class Package
        Public Property Id As PackageId
    End Class
End Namespace

Namespace Global.Windows.Management.Deployment
    Public Class PackageManager
        ''' <summary>The packages of the file; userSecurityId "" is the current user.</summary>
        Public Function FindPackagesForUser(ByVal userSecurityId As String) As IEnumerable(Of Windows.ApplicationModel.Package)
            Dim packages As New List(Of Windows.ApplicationModel.Package)
            For Each fullName As String In MetroAppInterface.PackagesFile.Read().Keys
                packages.Add(New Windows.ApplicationModel.Package With {.Id = New Windows.ApplicationModel.PackageId With {.FullName = fullName}})
            Next
            Return packages
        End Function
    End Class
End Namespace

Namespace Global.MetroAppInterface
    ''' <summary>The packages file: full name to execution state, read and written whole.</summary>
    Friend Module PackagesFile
        Private ReadOnly s_Lock As New Object

        Public Function Read() As Dictionary(Of String, MetroPackage.AppState)
            SyncLock s_Lock
                Dim packages As New Dictionary(Of String, MetroPackage.AppState)
                For Each line As String In File.ReadAllLines(Environment.GetEnvironmentVariable("METRO_PACKAGES_FILE"))
                    Dim fields() As String = line.Split("|"c)
                    If fields(0).Trim() = "" Then Continue For
                    packages(fields(0).Trim()) = CType([Enum].Parse(GetType(MetroPackage.AppState), If(fields.Length > 1, fields(1).Trim(), "Unknown"), True), MetroPackage.AppState)
                Next
                Return packages
            End SyncLock
        End Function

        ''' <summary>Sets the state of the package; False when the file has no such package.</summary>
        Public Function SetState(ByVal fullName As String, ByVal state As MetroPackage.AppState) As Boolean
            SyncLock s_Lock
                Dim packages = Read()
                If Not packages.ContainsKey(fullName) Then Return False
                packages(fullName) = state
                File.WriteAllLines(Environment.GetEnvironmentVariable("METRO_PACKAGES_FILE"), packages.Select(Function(p) p.Key & "|" & p.Value.ToString()).ToArray())
                Return True
            End SyncLock
        End Function
    End Module
End Namespace
