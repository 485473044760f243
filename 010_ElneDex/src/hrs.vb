' Holds one public integer array that callers read and write directly.
Imports System.DirectoryServices


Public Class hrs
    ''' <summary>
    ''' Upper bound 11 gives twelve elements, indices 0 to 11, initially zero.
    ''' </summary>
    Public min(11) As Integer
End Class
