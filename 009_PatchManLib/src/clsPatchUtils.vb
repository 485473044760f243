' Shared helpers for moving patch data as strings: gzip compression wrapped in Base64, XML
' serialization to and from strings over memory streams, and digest sanitising for file names. On
' failure, Compress and Decompress both return their input unchanged, so Decompress also passes
' through text that was never compressed. DeserialiseFromString relies on StringToStream, and
' SerialiseToString relies on StreamToString.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml.Serialization
Public Class clsPatchUtils
    Public Shared Function Compress(pString As String) As String

        ' Text is encoded as UTF-16, so "ab" becomes 4 bytes before gzip. The result is Base64, so
        ' it stays a string.
        If pString = "" Then Return ""
        Dim lMemoryStream As MemoryStream = Nothing
        Dim lGZipStream As GZipStream = Nothing
        Try
            Dim lByt() As Byte = System.Text.Encoding.Unicode.GetBytes(pString)
            lMemoryStream = New MemoryStream()
            lGZipStream = New GZipStream(lMemoryStream, CompressionMode.Compress)
            lGZipStream.Write(lByt, 0, lByt.Length)
            ' Closing the gzip stream writes its final block, and ToArray still works on the
            ' closed memory stream.
            lGZipStream.Close()
            Return System.Convert.ToBase64String(lMemoryStream.ToArray())
        Catch ex As Exception
            Return pString
        Finally
            Try
                If Not lMemoryStream Is Nothing Then
                    lMemoryStream.Close()
                    lMemoryStream.Dispose()
                    lMemoryStream = Nothing
                End If
                If Not lGZipStream Is Nothing Then
                    lGZipStream.Close()
                    lGZipStream.Dispose()
                    lGZipStream = Nothing
                End If
            Catch ex As Exception
            End Try
        End Try
    End Function
    Public Shared Function Decompress(ByVal pBase64String As String) As String
        If pBase64String = "" Then Return ""
        Dim lGZipStream As GZipStream = Nothing
        Dim lMemoryStream As MemoryStream = Nothing
        Dim lResultString As String
        Dim lByt() As Byte
        Try
            ' Input that is not Base64, or not gzip data, throws and falls to the catch, which
            ' returns it unchanged.
            lByt = Convert.FromBase64String(pBase64String)
            lMemoryStream = New MemoryStream(lByt)
            lGZipStream = New GZipStream(lMemoryStream, CompressionMode.Decompress)
            Dim lStreamReader As New StreamReader(lGZipStream, System.Text.Encoding.Unicode)
            lResultString = lStreamReader.ReadToEnd
            lStreamReader.Close()
            lStreamReader.Dispose()
            lGZipStream.Close()
            lMemoryStream.Close()
            lGZipStream.Dispose()
            lMemoryStream.Dispose()
            Return lResultString
        Catch ex As Exception
            Return pBase64String
        Finally
            Try
                If Not lMemoryStream Is Nothing Then
                    lMemoryStream.Close()
                    lMemoryStream.Dispose()
                End If
                If Not lGZipStream Is Nothing Then
                    lGZipStream.Close()
                    lGZipStream.Dispose()
                End If
            Catch ex As Exception
            End Try

        End Try

    End Function
    Public Shared Function StringToStream(ByVal layoutString As String) As Stream

        If String.IsNullOrEmpty(layoutString) Then Return Nothing

        ' Encoding.Unicode makes the writer emit a UTF-16 byte order mark ahead of the text.
        Dim strmWriter As New StreamWriter(New MemoryStream(), System.Text.Encoding.Unicode)
        strmWriter.Write(layoutString)
        strmWriter.Flush()

        ' The writer is not disposed, because that would close the stream. The stream is left
        ' positioned at its end, so readers must reset Position.
        Return strmWriter.BaseStream
    End Function
    ''' <summary>
    ''' Replaces several characters that Windows forbids in file names with underscores. For
    ''' example, "ab/c:d" becomes "ab_c_d", while + and = pass through.
    ''' </summary>
    Public Shared Function ReplacePatchDigestWithUnderScores(ByVal digest As String) As String
        Dim Patch_Digest As String = digest.Replace("/", "_")
        Patch_Digest = Patch_Digest.Replace("\", "_")
        Patch_Digest = Patch_Digest.Replace(":", "_")
        Patch_Digest = Patch_Digest.Replace("*", "_")
        Patch_Digest = Patch_Digest.Replace("""", "_")
        Patch_Digest = Patch_Digest.Replace("<", "_")
        Patch_Digest = Patch_Digest.Replace(">", "_")
        Patch_Digest = Patch_Digest.Replace("|", "_")
        Patch_Digest = Patch_Digest.Replace("\", "_")
        Return Patch_Digest
    End Function
    ''' <summary>
    ''' Reads from the stream's current position to the end; without a byte order mark, the reader
    ''' assumes UTF-8.
    ''' </summary>
    Public Shared Function StreamToString(ByVal s As Stream) As String
        If s Is Nothing Then Return ""

        If Not s.CanRead Then Return ""

        Dim layoutString As String

        'BOM may upset the xmlreader, so let it detect encoding
        Dim strmReader As New StreamReader(s, True)

        layoutString = strmReader.ReadToEnd

        Return layoutString
    End Function
    Public Shared Function SerialiseToString(ByVal objToSerialise As Object, ByVal objType As Type) As String
        Dim xmls As New XmlSerializer(objType)
        Dim layoutStream As New MemoryStream()

        'serialise the data to our i/o stream
        xmls.Serialize(layoutStream, objToSerialise)
        ' Serialize leaves the position at the end, so the stream is rewound before reading.
        layoutStream.Position = 0

        'write the stream data to a string
        Dim returnString As String = StreamToString(layoutStream)
        Return returnString
    End Function
    Public Shared Function DeserialiseFromString(ByVal stringToDeserialise As String, ByVal objDeserialiseType As Type) As Object
        Dim xmls As New XmlSerializer(objDeserialiseType)

        Dim layoutStream As MemoryStream = StringToStream(stringToDeserialise)
        ' An empty or Nothing string makes StringToStream return Nothing, so this line then throws
        ' NullReferenceException.
        layoutStream.Position = 0
        Return xmls.Deserialize(layoutStream)
    End Function
    ''' <summary>
    ''' Both nested enums number their members from 0 in declaration order.
    ''' </summary>
    Enum DeploymentLogType
        Sent
        FailedInstall
        SuccessFullInstall
        FailedTransferToClient
        ClientUpdateRequired
    End Enum
    Enum EventAndErrorType
        Database
        Transfer
        Deployment
        Scheduling
        Installation
        Download
        Initilisation
        Settings
        Logs
        Update
        Scan
    End Enum
End Class
