Imports System.Xml.Serialization

''' <summary>
''' XML text of an object, for sending lists and favourites as strings (004, 010).
''' </summary>
Public Class clsXMLSerialise

    Public Shared Function Serialise(ByVal pObject As Object) As String
        Using writer As New StringWriter()
            Dim serializer As New XmlSerializer(pObject.GetType())
            serializer.Serialize(writer, pObject)
            Return writer.ToString()
        End Using
    End Function

End Class
