Imports System.Text
Module modBase64
    Public Function ConvertStringToBase64String(ByVal pString As String) As String
        Try
            ' Encodes the string's UTF-8 bytes; on an exception the input is returned unchanged.
            Dim byt() As Byte = UTF8Encoding.UTF8.GetBytes(pString)
            Return Convert.ToBase64String(byt)

        Catch ex As Exception
            Return pString
        End Try
    End Function
    Public Function ConvertStringFromBase64String(ByVal pString As String) As String
        Try
            ' Invalid Base64 falls to the catch and is returned as given, so decoded and undecoded
            ' text look alike.
            Dim byt() As Byte = Convert.FromBase64String(pString)
        
            Return UTF8Encoding.UTF8.GetString(byt)

        Catch ex As Exception
            Return pString
        End Try
    End Function
End Module
