' Describes one patch to deliver: its file, digest, download URL, product, severity and part
' numbering, plus a queue of target computers that callers consume one at a time. The full
' constructors fill the queue and mark the request as part 1 of 1. The parameterless constructor
' leaves every field at its default, and XmlSerializer skips the queue and the timestamps.
' Equality compares identifying fields only, while ordering compares part numbers only.
Imports System.Xml.Serialization
Public Class clsPatchRequest
    ''' <summary>
    ''' Computers are enqueued in array order, so NextComputer returns them first in, first out. The
    ''' array must not be Nothing, and an empty array gives an empty queue.
    ''' </summary>
    Public Sub New(ByVal computers() As String, ByVal fileDigest As String, ByVal filename As String, ByVal fileURL As String, ByVal productName As String, ByVal severity As String)
        m_computers = New Queue(Of String)
        For Each computer As String In computers
            m_computers.Enqueue(computer)
        Next
        m_fileDigest = fileDigest
        m_filename = filename
        m_fileURL = fileURL
        m_ProductName = productName
        m_ProductSeverity = severity
        m_partNum = 1
        m_totalParts = 1
        m_hotFixName = ""
        m_fileSize = ""
        m_debugTimeStamps = ""
    End Sub
    ''' <summary>
    ''' Same as the array form, with a single computer.
    ''' </summary>
    Public Sub New(ByVal computer As String, ByVal fileDigest As String, ByVal filename As String, _
                   ByVal fileURL As String, ByVal productName As String, ByVal severity As String)
        m_computers = New Queue(Of String)
        m_computers.Enqueue(computer)
        m_fileDigest = fileDigest
        m_filename = filename
        m_fileURL = fileURL
        m_ProductName = productName
        m_ProductSeverity = severity
        m_partNum = 1
        m_totalParts = 1
        m_hotFixName = ""
        m_fileSize = ""
        m_debugTimeStamps = ""
    End Sub
    ''' <summary>
    ''' Integer fields start at 0 and strings at Nothing, so a request built here is part 0 of 0
    ''' until deserialization or the setters fill it.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Two requests are equal when Digest, Filename, FileURL and HotFixName match. Product,
    ''' severity, computers, size and part numbers are ignored, so two parts of the same file
    ''' compare equal. VB string comparison treats Nothing as equal to an empty string.
    ''' </summary>
    Public Shared Operator =(ByVal FirstPatchReq As clsPatchRequest, ByVal SecondPatchReq As clsPatchRequest) As Boolean
        If FirstPatchReq.Digest <> SecondPatchReq.Digest Then
            Return False
        End If
        If FirstPatchReq.Filename <> SecondPatchReq.Filename Then
            Return False
        End If
        If FirstPatchReq.FileURL <> SecondPatchReq.FileURL Then
            Return False
        End If
        If FirstPatchReq.HotFixName <> SecondPatchReq.HotFixName Then
            Return False
        End If
        Return True
    End Operator
    Public Shared Operator <>(ByVal FirstPatchReq As clsPatchRequest, ByVal SecondPatchReq As clsPatchRequest) As Boolean
        If FirstPatchReq = SecondPatchReq Then
            Return False
        End If
        Return True
    End Operator
    ''' <summary>
    ''' Orders by PartNumber alone, so when part numbers are equal both &lt; and &gt; return False.
    ''' </summary>
    Public Shared Operator <(ByVal FirstPatchReq As clsPatchRequest, ByVal SecondPatchReq As clsPatchRequest) As Boolean
        If FirstPatchReq.m_partNum < SecondPatchReq.m_partNum Then
            Return True
        End If
        Return False
    End Operator
    Public Shared Operator >(ByVal FirstPatchReq As clsPatchRequest, ByVal SecondPatchReq As clsPatchRequest) As Boolean
        If FirstPatchReq.m_partNum > SecondPatchReq.m_partNum Then
            Return True
        End If
        Return False
    End Operator
    Private m_computers As Queue(Of String)
    Private m_fileDigest As String
    Private m_filename As String
    Private m_fileURL As String
    Private m_ProductName As String
    Private m_ProductSeverity As String
    Private m_IP As String
    Private m_partNum As Integer
    Private m_totalParts As Integer
    Private m_hotFixName As String
    Private m_fileSize As String
    Private m_debugTimeStamps As String
    ''' <summary>
    ''' Each set appends rather than replaces: setting "a" then "b" reads back "a,b".
    ''' </summary>
    <XmlIgnore()> _
     Public Property timeStamp() As String
        Get
            Return m_debugTimeStamps
        End Get
        Set(ByVal value As String)
            If m_debugTimeStamps.Length = 0 Then
                m_debugTimeStamps = value
            Else
                m_debugTimeStamps = m_debugTimeStamps & "," & value
            End If
        End Set
    End Property
    Public Property FileSize() As String
        Get
            Return m_fileSize
        End Get
        Set(ByVal value As String)
            m_fileSize = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as free text rather than as the Severity enum.
    ''' </summary>
    Public Property Severity() As String
        Get
            Return m_ProductSeverity
        End Get
        Set(ByVal value As String)
            m_ProductSeverity = value
        End Set
    End Property
    ''' <summary>
    ''' Excluded from XML, so a deserialized request has no queue (Nothing) until one is assigned.
    ''' </summary>
    <XmlIgnore()> _
    Public Property Computers() As Queue(Of String)
        Get
            Return m_computers
        End Get
        Set(ByVal value As Queue(Of String))
            m_computers = value
        End Set
    End Property
    Public Property Digest() As String
        Get
            Return m_fileDigest
        End Get
        Set(ByVal value As String)
            m_fileDigest = value
        End Set
    End Property
    Public Property Filename() As String
        Get
            Return m_filename
        End Get
        Set(ByVal value As String)
            m_filename = value
        End Set
    End Property
    Public Property FileURL() As String
        Get
            Return m_fileURL
        End Get
        Set(ByVal value As String)
            m_fileURL = value
        End Set
    End Property
    Public Property Product_Name() As String
        Get
            Return m_ProductName
        End Get
        Set(ByVal value As String)
            m_ProductName = value
        End Set
    End Property
    ''' <summary>
    ''' Removes and returns the next computer, or String.Empty once the queue is empty, so callers
    ''' can loop until they get an empty string.
    ''' </summary>
    Public Function NextComputer() As String
        If m_computers.Count > 0 Then
            Return m_computers.Dequeue()
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Checks only the computers not yet taken by NextComputer.
    ''' </summary>
    Public Function FindComputer(ByVal computerName As String) As Boolean
        Return m_computers.Contains(computerName)
    End Function
    ''' <summary>
    ''' No constructor sets this, so it is Nothing until assigned.
    ''' </summary>
    Public Property GetIPAddress As String
        Get
            Return m_IP
        End Get
        Set(value As String)
            m_IP = value
        End Set
    End Property
    Public Property PartNumber() As Integer
        Get
            Return m_partNum
        End Get
        Set(ByVal value As Integer)
            m_partNum = value
        End Set
    End Property
    Public Property TotalParts() As Integer
        Get
            Return m_totalParts
        End Get
        Set(ByVal value As Integer)
            m_totalParts = value
        End Set
    End Property
    Public Property HotFixName() As String
        Get
            Return m_hotFixName
        End Get
        Set(ByVal value As String)
            m_hotFixName = value
        End Set
    End Property
End Class
