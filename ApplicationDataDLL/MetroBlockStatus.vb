''' <summary>
''' The friendly names of the Windows 8 apps to terminate (Blocks) and to flag (Detect), as
''' 004's PackageBlocker reads them.
''' </summary>
Public Class MetroBlockStatus
    Public Blocks As New List(Of String)
    Public Detect As New List(Of String)
End Class
