''' <summary>
''' Holds a deployment profile: a name, a start time, DoWOL and DoShutdown flags, and lists of
''' computers and authorised products. The full constructor takes the flags as strings and converts
''' them to Boolean, so "True" or "False" work and other text throws InvalidCastException. A
''' negative start time throws OverflowException when it is stored as UInteger. Both constructors
''' create empty lists, and the setters replace the lists outright with whatever the caller passes.
''' containsComputer returns False when the computer list has been set to Nothing.
''' </summary>
Public Class clsProfile
    Public Sub New(ByVal name As String, ByVal startTime As Integer, ByVal wol As String, ByVal shutdown As String)
        m_deploymentWindowStartTime = startTime
        m_doWOL = wol
        m_doShutdown = shutdown
        m_name = name
        m_computers = New List(Of String)()
        authorisedProducts = New List(Of clsAuthorisedProducts)()
    End Sub
    Public Sub New()
        m_computers = New List(Of String)()
        authorisedProducts = New List(Of clsAuthorisedProducts)()
    End Sub
    Public Property Products() As List(Of clsAuthorisedProducts)
        Get
            Return authorisedProducts
        End Get
        Set(ByVal value As List(Of clsAuthorisedProducts))

            authorisedProducts = value
        End Set
    End Property
    Private authorisedProducts As List(Of clsAuthorisedProducts)
    Private m_manuallyAuthdPatches As List(Of clsPatchRequest)
    Private m_computers As List(Of String)
    Public Property Computers() As List(Of String)
        Get
            Return m_computers
        End Get
        Set(ByVal value As List(Of String))
            m_computers = value
        End Set
    End Property
    Private m_deploymentWindowStartTime As UInteger
    Public Property DeployStartTime() As UInteger
        Get
            Return m_deploymentWindowStartTime
        End Get
        Set(ByVal value As UInteger)
            m_deploymentWindowStartTime = value
        End Set
    End Property
    Private m_doShutdown As Boolean
    Public Property DoShutdown() As Boolean
        Get
            Return m_doShutdown
        End Get
        Set(ByVal value As Boolean)
            m_doShutdown = value
        End Set
    End Property
    Private m_doWOL As Boolean
    Public Property DoWOL() As Boolean
        Get
            Return m_doWOL
        End Get
        Set(ByVal value As Boolean)
            m_doWOL = value
        End Set
    End Property
    Private m_name As String
    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property
    Public Function containsComputer(ByVal computerName As String) As Boolean
        If IsNothing(m_computers) Then
            Return False
        End If
        If m_computers.Contains(computerName) Then
            Return True
        End If
        Return False
    End Function
End Class
