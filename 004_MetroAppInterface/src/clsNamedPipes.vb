Imports System.IO
Imports System.Xml.Serialization
Imports ApplicationDataDLL

''' <summary>
''' 007's pipe class (DorbeRo.clsNamedPipes) with this helper's own commands, each "COMMAND" ChrW(1)
''' fields: UNBLOCKALL clears the block lists; UPDATEBLOCKS hands the MetroBlockStatus in its
''' field (clsXMLSerialise XML) to PackageDiscovery.updateBlocks. Answers "True", or "FALSE" when the
''' command fails.
''' </summary>
Public Class clsNamedPipes
    Inherits DorbeRo.clsNamedPipes

    Public Sub New(ByRef pRefTaltetraServerObject As Object, ByVal pPipeInstancesToCreate As Integer)
        MyBase.New(pRefTaltetraServerObject, pPipeInstancesToCreate)
    End Sub

    Protected Overrides Function ParsePipeCommand(ByVal pPipeData As String) As String
        Try
            Dim fields() As String = pPipeData.Split(ChrW(1))
            Select Case fields(0)
                Case "UNBLOCKALL"
                    Form1.PackageDiscovery.updateBlocks(New MetroBlockStatus)
                Case "UPDATEBLOCKS"
                    Form1.PackageDiscovery.updateBlocks(CType(New XmlSerializer(GetType(MetroBlockStatus)).Deserialize(New StringReader(fields(1))), MetroBlockStatus))
            End Select
        Catch ex As Exception
            Return "FALSE"
        End Try
        Return "True"
    End Function
End Class
