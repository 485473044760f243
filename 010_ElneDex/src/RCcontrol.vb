Imports NRControlViewerLib
Imports DevComponents
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports AxNRControlViewerLib
Imports ApplicationDataDLL

''' <summary>
''' One tile per remote computer. The viewer control (RC) is created only by
''' LoadRemoteControlComponent, so every member that uses RC checks for Nothing first.
''' </summary>
Public Class RCcontrol

#Region "Events"
    ''' <summary>
    ''' Default English captions. Callers may overwrite the fields to translate them. Disconnected
    ''' is used by ToggleDisconnected and the rest by the tooltip body.
    ''' </summary>
    Public Class clsLanguageText
        Public Disconnected As String = "Not Available"
        Public UserName As String = "Username:"
        Public FullName As String = "Full name:"
        Public IPAddresses As String = "IP Address(s):"
        Public Displays As String = "Displays:"
        Public ThumbnailSize As String = "Display Resolution:"
    End Class

    ''' <summary>
    ''' Each event passes m_TaltetraID, which stays -1 unless the constructor or TaltetraID sets it.
    ''' </summary>
    Public Event BeginFullScreen(ByVal p_TaltetraID As Integer)
    Public Event UserTickedOrUnticked(ByVal p_TaltetraID As Integer, ByVal p_UserTicked As Boolean)
    Public Event UserSelected(ByVal p_TaltetraID As Integer)
#End Region

#Region "Member Variables"
    ''' <summary>
    ''' Stays 0 until Listen picks a port.
    ''' </summary>
    Private m_CurrentListenPort As Integer = 0
    Private m_TaltetraID As Integer = -1
    Private m_Username As String = "" ' The user visible name
    Private m_Fullname As String = "" ' The actual firstname / lastname of the user taken from Active Directory
    Private m_ComputerName As String = "" ' The machine name that the user is logged into
    Private m_ViewByUserName As Boolean = False ' Gets / Set the current view setting
    ' A lot of this info is just duplicated from the user drag and drop object or the remote control object, 
    ' but the client is not keeping up with anything anymore....
    Private m_TakenControl As Boolean = False ' Shows the taken control icon
    Private m_IPAddress As String = "" ' The IP address / user visible name
    Private m_Displays As Integer = 1 ' The current / user visible name
    Private m_ViewerSize As Point ' Size left when taking control of the RC screen !!
    Private m_StretchRatio As Single = 1 ' The current stretch ration
    Private WithEvents rch As RCWndProc ' The windows message handler override class
    Private m_CurrentDisplay As Integer = 0 ' stores which display is on show currently
    Private m_MouseInHeader As Boolean = False
    Private m_BrokeConnection As Boolean = False
    Private m_Ticked As Boolean
    Private m_Licence As String = ""
    Private m_RemoteControlSize As Point
    Private m_hasViolations As Boolean = False
    Private st As New SuperTooltip
    Private WithEvents RC As AxNRControlViewerLib.AxRViewer
    Private WithEvents tmrCheckIfNeedToStretch As New Timer()
    Private m_OS As ApplicationDataDLL.OperatingSystemType
    Private m_ShowOS As Boolean = True
#Region "Language Strings"
    Private m_LanguageText As New clsLanguageText()
#End Region
#End Region
#Region "Properties"
    Public ReadOnly Property LanguageText() As clsLanguageText
        Get
            Return m_LanguageText
        End Get
    End Property

    ''' <summary>
    ''' True as soon as the viewer object exists, even with no live connection. Connected reports
    ''' the live state.
    ''' </summary>
    ReadOnly Property RemoteControlInUse() As Boolean
        Get
            Return If(RC Is Nothing, False, True)
        End Get
    End Property

    Property Licence() As String
        Get
            Return m_Licence
        End Get
        Set(ByVal value As String)
            m_Licence = value
        End Set
    End Property

    Property ListeningPort() As Integer
        Get
            Return m_CurrentListenPort
        End Get
        Set(ByVal value As Integer)
            m_CurrentListenPort = value
        End Set
    End Property

    ''' <summary>
    ''' Both branches hide RC. With an empty text the label is hidden too, so the panel shows only
    ''' its black background.
    ''' </summary>
    Public Sub ToggleDisconnected(ByVal p_Disconnected As Boolean, ByVal p_TextIfNotDisconnected As String)
        If p_Disconnected = True Then
            lblDisconnected.Visible = True
            lblDisconnected.Text = LanguageText.Disconnected
            If RC IsNot Nothing Then RC.Visible = False
        Else
            If p_TextIfNotDisconnected = "" Then
                lblDisconnected.Visible = False
            Else
                lblDisconnected.Visible = True
            End If
            lblDisconnected.Text = p_TextIfNotDisconnected
            If RC IsNot Nothing Then RC.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Also replaces m_RemoteControlSize and resizes the tile around the viewer.
    ''' </summary>
    Property ViewerSize() As Point
        Get
            Return m_ViewerSize
        End Get
        Set(ByVal value As Point)
            m_ViewerSize = value
            m_RemoteControlSize = m_ViewerSize
            ' The border difference is added twice on each axis. For example, a 160x100 viewer
            ' with a difference of 2 and a 14-pixel header gives a client area of 164x118.
            Dim borderDiff As Integer = Me.Width - Me.ClientSize.Width
            Me.ClientSize = New Size(m_ViewerSize.X + (2 * borderDiff), m_ViewerSize.Y + Header.Height + (2 * borderDiff))
        End Set
    End Property

    Property Displays() As Integer
        Get
            Return m_Displays
        End Get
        Set(ByVal value As Integer)
            m_Displays = value
        End Set
    End Property

    ''' <summary>
    ''' Without a viewer, or while it is not connected, this can only clear the flag; setting True
    ''' is ignored. When connected it also switches RC.Operable.
    ''' </summary>
    Property TakenControl() As Boolean
        Get
            Return m_TakenControl
        End Get
        Set(ByVal value As Boolean)
            If RC Is Nothing Then
                If value = False Then
                    m_TakenControl = False
                    pbTakenControl.Visible = False
                End If
            Else
                If RC.Connected = True Then
                    m_TakenControl = value
                    RC.Operable = m_TakenControl
                    If m_TakenControl = True Then
                        pbTakenControl.Visible = True
                    Else
                        pbTakenControl.Visible = False
                    End If
                Else
                    If value = False Then
                        m_TakenControl = False
                        pbTakenControl.Visible = False
                    End If
                End If
            End If
        End Set
    End Property


    Property HasViolations() As Boolean
        Get
            Return m_hasViolations
        End Get
        Set(ByVal value As Boolean)

            If value Then
                chkTick.BackColor = Color.Red
            Else
                chkTick.BackColor = Color.Transparent
            End If
            m_hasViolations = value
        End Set
    End Property


    Property IPAddress() As String
        Get
            Return m_IPAddress
        End Get
        Set(ByVal value As String)
            m_IPAddress = value
        End Set
    End Property

    Property StretchRatio() As Decimal
        Get
            Return m_StretchRatio
        End Get
        Set(ByVal value As Decimal)
            m_StretchRatio = value
        End Set
    End Property

    ''' <summary>
    ''' The getter reads the check box, not m_Ticked. Setting a new state runs
    ''' CHKtick_CheckedChanged, which raises UserTickedOrUnticked.
    ''' </summary>
    Property Ticked() As Boolean
        Get
            Return chkTick.Checked
        End Get
        Set(ByVal value As Boolean)
            m_Ticked = value
            chkTick.Checked = m_Ticked
        End Set
    End Property

    ReadOnly Property Connected() As Boolean
        Get
            Return If(RC IsNot Nothing, RC.Connected, False)
        End Get
    End Property

    Property Username() As String
        Get
            Return m_Username
        End Get
        Set(ByVal value As String)
            m_Username = value
        End Set
    End Property

    Property Fullname() As String
        Get
            Return m_Fullname
        End Get
        Set(ByVal value As String)
            m_Fullname = value
        End Set
    End Property

    Property ComputerName() As String
        Get
            Return m_ComputerName
        End Get
        Set(ByVal value As String)
            m_ComputerName = value
        End Set
    End Property

    Property TaltetraID() As Integer
        Get
            Return m_TaltetraID
        End Get
        Set(ByVal value As Integer)
            m_TaltetraID = value
        End Set
    End Property

    Property OS() As ApplicationDataDLL.OperatingSystemType
        Get
            Return m_OS
        End Get
        Set(ByVal value As ApplicationDataDLL.OperatingSystemType)
            m_OS = value
        End Set
    End Property

    Public Sub DisplayOS(ByVal state As Boolean)
        If state Then
            pbOSIcon.Visible = True
            m_ShowOS = True
        Else
            pbOSIcon.Visible = False
            m_ShowOS = False
        End If
    End Sub
    ''' <summary>
    ''' Only ViewByUsername and ShowOS call this for you. After changing Username, Fullname,
    ''' ComputerName or OS, call it to refresh the header text and icon.
    ''' </summary>
    Public Sub UpdateControlUI()
        If m_ViewByUserName Then

            ' The full name and its brackets are added only when it is not empty.
            If m_Fullname.Length > 0 Then
                chkTick.Text = m_Username & " (" & m_Fullname & ")" & " \ " & m_ComputerName
            Else
                chkTick.Text = m_Username & " \ " & m_ComputerName
            End If
        Else
            If m_Fullname.Length > 0 Then
                chkTick.Text = m_ComputerName & " \ " & m_Username & " (" & m_Fullname & ")"
            Else
                chkTick.Text = m_ComputerName & " \ " & m_Username
            End If


        End If
        ' When ShowOS is False the icon is left as it is; DisplayOS controls its visibility on its
        ' own.
        If m_ShowOS Then
            Select Case m_OS
                Case OperatingSystemType.BSD, OperatingSystemType.Linux, OperatingSystemType.NetBSD, OperatingSystemType.NetWare, OperatingSystemType.OpenBSD, OperatingSystemType.OpenSolaris, OperatingSystemType.Solaris, OperatingSystemType.VMS, OperatingSystemType.Win2000, OperatingSystemType.Win2003, OperatingSystemType.Win2008, OperatingSystemType.Win7, OperatingSystemType.Win8, OperatingSystemType.WinNT, OperatingSystemType.WinVE, OperatingSystemType.WinXP
                    pbOSIcon.Image = My.Resources.appicns_Windows
                    pbOSIcon.Visible = True
                Case OperatingSystemType.MacOSX
                    pbOSIcon.Image = My.Resources.appicns_AppleMac
                    pbOSIcon.Visible = True
                Case OperatingSystemType.iOS
                    pbOSIcon.Image = My.Resources.appicns_iOS
                    pbOSIcon.Visible = True
                Case OperatingSystemType.GoogleChrome
                    pbOSIcon.Image = My.Resources.appicns_Chrome
                    pbOSIcon.Visible = True
                ' Any value not listed clears and hides the icon.
                Case Else
                    pbOSIcon.Image = Nothing
                    pbOSIcon.Visible = False
            End Select
        End If
    End Sub
#End Region
#Region "Main Operational Settings"
    Property ViewByUsername() As Boolean
        Get
            Return m_ViewByUserName
        End Get
        Set(ByVal value As Boolean)
            m_ViewByUserName = value
            UpdateControlUI()
        End Set
    End Property

    Property ShowOS() As Boolean
        Get
            Return m_ShowOS
        End Get
        Set(ByVal value As Boolean)
            m_ShowOS = value
            UpdateControlUI()
        End Set
    End Property

    ''' <summary>
    ''' The requested viewer size is only stored here. It takes effect when
    ''' LoadRemoteControlComponent assigns it to ViewerSize.
    ''' </summary>
    Public Sub New(ByVal p_Licence As String, ByVal p_TaltetraID As Integer, ByVal p_RemoteControlSize As Point)
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        Me.Font = SystemFonts.MessageBoxFont

        InitializeComponent()

        m_Licence = p_Licence
        m_TaltetraID = p_TaltetraID

        m_Ticked = False
        m_RemoteControlSize = p_RemoteControlSize
        Header.Visible = True

        Me.BackColor = Color.Black
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Sub BreakConnection()
        Try
            ' Set before Break. RC_OnConnected clears it again on the next connection. Errors from
            ' Break are swallowed.
            m_BrokeConnection = True
            If RC IsNot Nothing Then
                RC.Break()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when there is no viewer, when it is already listening, or when StartListening
    ''' throws.
    ''' </summary>
    Public Function Listen() As Boolean
        Try
            If RC IsNot Nothing Then
                If RC.InListeningMode = False Then
                    ' A new port is chosen on each call, and ListeningPort is updated even if
                    ' StartListening then fails.
                    m_CurrentListenPort = GetNextSparePort()
                    Return RC.StartListening(m_CurrentListenPort)
                End If
            End If

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Scans upward from pStartPort past every port held by a TCP or UDP listener. For example, if
    ''' 30020 and 30021 are in use, 30022 is returned. The loop stops at 65535 whether or not that
    ''' port is free.
    ''' </summary>
    Private Function GetNextSparePort(Optional ByVal pStartPort As Integer = 30020) As Integer
        Try
            'Get a list of all network connections
            Dim tcpListeners As System.Net.IPEndPoint()  'TCP listeners
            Dim udpListeners As System.Net.IPEndPoint() 'UDP listeners
            Dim ipGlobalProperties As System.Net.NetworkInformation.IPGlobalProperties

            ' If the listener query below fails, these one-element arrays keep a Nothing entry.
            ' Reading its Port then throws, and the outer Catch returns pStartPort.
            tcpListeners = New System.Net.IPEndPoint(0) {} 'IPEndPoint that store information about a TCP connection
            udpListeners = New System.Net.IPEndPoint(0) {} 'IPEndPoint that store info about a UDP connection
            Try
                'Gather informauion on active TCP connections.
                ipGlobalProperties = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
                tcpListeners = ipGlobalProperties.GetActiveTcpListeners() 'TCP
                udpListeners = ipGlobalProperties.GetActiveUdpListeners() 'UDP
            Catch ex As Exception
            End Try
            Dim lastFreePort As Integer = pStartPort

            Dim usedPorts As New List(Of Integer) 'A list of all the used ports
            Dim IsFreePort As Boolean = False
            For Each tcpListener As Net.IPEndPoint In tcpListeners 'Add all used TCP ports to usedPorts
                usedPorts.Add(tcpListener.Port)
            Next
            For Each udpListener As Net.IPEndPoint In udpListeners 'Add all used UDP ports to usedPorts
                usedPorts.Add(udpListener.Port)
            Next
            'check if lastFreePort is free
            Do
                IsFreePort = True
                For Each port As Integer In usedPorts 'Check if lastFreePort is a port that already is is use
                    If port = lastFreePort Then 'If lastFreePort is used then
                        IsFreePort = False 'Change IsFreePort to false
                        Exit For
                    End If
                Next
                If Not IsFreePort Then 'lastFreePort is not a free port
                    lastFreePort += 1 'Try again with a new port number
                End If
            Loop Until (lastFreePort >= 65535) Or (IsFreePort = True) 'Loops while lastFreePort is less than the max port or until IsFreePort = True

            tcpListeners = New System.Net.IPEndPoint(0) {} 'IPEndPoint that stor information about a TCP connection
            udpListeners = New System.Net.IPEndPoint(0) {} 'IPEndPoint that store info about a UDP connection

            Return lastFreePort
        Catch ex As Exception
            Return pStartPort
        End Try
    End Function
#End Region

#Region "Private Methods"
    Private Sub RC_OnBreak(ByVal sender As Object, ByVal e As System.EventArgs) Handles RC.OnBreak
        Try
            RC.Visible = False
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' A connection that arrives while the tile is hidden is broken at once.
    ''' </summary>
    Private Sub RC_OnConnected() Handles RC.OnConnected
        Try
            If Me.Visible = True Then
                m_BrokeConnection = False
                lblDisconnected.Visible = False
                chkTick.BringToFront()
                RC.Operable = m_TakenControl
                RC.Stretch = False
                RC.Refresh()
                ' The viewer stays hidden until the timer's first tick (50 ms) or a resolution
                ' change sizes it and makes it visible.
                RC.Visible = False
                RC.Style = enumSTYLE.VIEWMODERESIZE
                tmrCheckIfNeedToStretch.Interval = 50
                tmrCheckIfNeedToStretch.Start()
            Else
                RC.Break()
            End If
        Catch ex As Exception
        End Try

    End Sub

    Public Sub StopListening()
        Try
            If RC IsNot Nothing Then
                RC.StopListening()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub LoadRemoteControlComponent()
        Try
            ' A second call does nothing, so the viewer and its message handler are created only
            ' once.
            If RC IsNot Nothing Then Exit Sub
            If System.Threading.Thread.CurrentThread.GetApartmentState() <> System.Threading.ApartmentState.STA Then System.Threading.Thread.CurrentThread.SetApartmentState(System.Threading.ApartmentState.STA)
            ' RC is a windows form object so needs to run in a STA thread 
            'and not a MTA thread

            Me.RC = New AxNRControlViewerLib.AxRViewer()
            Me.RC.BeginInit()

            With RC
                .AllowDrop = True
                .Dock = DockStyle.Fill
                .Enabled = True
                .Location = New System.Drawing.Point(4, 16)
                .Name = "RC"
                .Size = New System.Drawing.Size(176, 104)
                .TabIndex = 2
            End With

            PNLMain.Controls.Add(RC)
            Me.RC.EndInit()

            With RC
                .BringToFront()
                .Tracked = False
                .AllowDrop = True
                .SupportDropFiles = False

                .Operable = False

                .NeverShowScrollBar = False

                .Stretch = False
                .License = m_Licence
                .NeverShowScrollBar = True
                .Visible = True

                .Style = enumSTYLE.VIEWMODERESIZE

            End With

            ' The left-button-down raised through rch is what turns a click on the picture into
            ' BeginFullScreen.
            rch = New RCWndProc(RC)

            ' Sizes the tile to the size given to the constructor.
            ViewerSize = m_RemoteControlSize

        Catch ex As Exception
        End Try

    End Sub

    Private Sub SetSuperTipInfo()
        Try
            'Create a new SuperTooltip instance. You probably want to create a
            'single instance of SuperTooltip and use it for all your tooltip
            'needs throught the app for consistent UI.
            st.LicenseKey = "YOUR_DOTNETBAR_LICENSE_KEY"
            'Specify that tooltip should be displayed below the assigned control
            'or to the right of checkboxes and radio buttons.
            st.PositionBelowControl = False
            'Added the delay before tooltips is set to be hidden as minimum delay
            'is clipped by SuperTooltip instance under the control's
            'MouseLeave event to hide the tooltip before the tooltip fade-out
            'animation starts.
            st.DelayTooltipHideDuration = 250
            'You can use any font here but sizes that are small like 8pt or below do work
            'better with Cleartype font-smoothing enabled in Windows
            'Set default SuperTooltip font
            st.DefaultFont = Me.Font
            'Keep in mind that images in tooltips are resized to standard
            'menu images size by default in order to allow you to create custom
            'layouts that will be dynamically sized when image is provided
            'You can disable image-resize in SuperTooltipInfo

            'The size of a tooltip is automit size to the bounds that fit
            'the rich-text or HTML markup assigned to it. However, you can
            'set MinimumTooltipSize to ensure that your tooltip is not smaller 
            'than the limit you set here.

            Dim gr As Graphics = Graphics.FromHwnd(Me.Handle)

            'Create SuperTooltip info to assign to controls

            Dim sz As SizeF = gr.MeasureString(m_IPAddress, st.DefaultFont)
            Dim sz2 As SizeF = gr.MeasureString(m_Fullname, st.DefaultFont)
            Dim sz3 As SizeF = gr.MeasureString(m_ComputerName, st.DefaultFont)
            Dim sz4 As SizeF = gr.MeasureString(m_Username, st.DefaultFont)
            gr.Dispose()
            Dim maxsize As Integer = CInt(sz.Width)
            maxsize = CInt(Math.Max(maxsize, sz2.Width))
            maxsize = CInt(Math.Max(maxsize, sz3.Width))
            maxsize = CInt(Math.Max(maxsize, sz4.Width))
            ' The minimum tooltip width is four times the widest of the four measured strings. For
            ' example, a widest string of 60 pixels gives 240.
            st.MinimumTooltipSize = New Size((maxsize * 4), st.MinimumTooltipSize.Height)
            Dim superTooltipInfo As New SuperTooltipInfo
            superTooltipInfo.HeaderText = m_ComputerName

            superTooltipInfo.BodyText = "<b>" & LanguageText.UserName & "</b> " & m_Username & _
                "<br /><b>" & LanguageText.FullName & "</b> " & m_Fullname & _
                "<br /><b>" & LanguageText.IPAddresses & "</b> " & m_IPAddress & _
                "<br /><b>" & LanguageText.Displays & "</b> " & m_Displays & "<br />"
            ' The resolution line is added only when a viewer exists.
            If RC IsNot Nothing Then
                superTooltipInfo.BodyText += "<b>" & LanguageText.ThumbnailSize & "</b> " & getDisplayResolution(StretchRatio, Me.RC.RemoteScreenWidth) & "x" & getDisplayResolution(StretchRatio, Me.RC.RemoteScreenHeight) & "<br />"
            End If
            superTooltipInfo.FooterText = ""
            superTooltipInfo.BodyImage = My.Resources.view_client
            superTooltipInfo.Color = eTooltipColor.Office2003

            st.SetSuperTooltip(chkTick, superTooltipInfo)


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Turns a thumbnail dimension back into the remote resolution using the inverse of the stretch
    ''' ratio. For example, 320 at 25% gives 1280. Any ratio not listed, including the default of 1,
    ''' returns 0, so the tooltip then shows 0x0.
    ''' </summary>
    Function getDisplayResolution(ByVal stretch As Decimal, ByVal displayValue As Integer) As Integer

        Select Case stretch
            Case 6.25 / 100
                If OS = OperatingSystemType.iOS Then
                    Return displayValue * 16 'gives 1280
                Else
                    Return displayValue * 8 'gives 1280
                End If
            Case 12.5 / 100
                Return displayValue * 8 'gives 1280
            Case 25 / 100
                Return displayValue * 4 ' 2545 gives 1280 
            Case 33.3 / 100
                If OS = OperatingSystemType.iOS Then
                    Return displayValue * 3
                Else
                    Return displayValue * 2
                End If
        End Select
    End Function

#End Region

#Region "Event handlers"
    Private Sub rch_LButtonDown(ByVal sender As AxNRControlViewerLib.AxRViewer) Handles rch.LButtonDown
        RaiseEvent BeginFullScreen(m_TaltetraID)
    End Sub

    Private Sub CHKtick_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkTick.CheckedChanged
        Try
            ' With Padding of 1, this back colour shows as a one-pixel frame around the tile:
            ' green when ticked, black otherwise.
            If chkTick.Checked = True Then BackColor = Color.FromArgb(255, 0, 150, 0) Else BackColor = Color.Black
            RaiseEvent UserTickedOrUnticked(m_TaltetraID, chkTick.Checked)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' The choice depends on width alone. A remote screen wider than the tile is stretched to fill
    ''' the panel. Otherwise it is shown at native size and centred.
    ''' </summary>
    Private Sub StretchScreenIfNeeded()
        Try
            If RC Is Nothing Then Exit Sub

            If RC.RemoteScreenWidth > Width Then
                With RC
                    .Dock = DockStyle.None
                    .Top = 0
                    .Left = 0
                    .Size = PNLMain.Size
                    .Stretch = True
                End With
            Else

                RC.Stretch = False
                With RC
                    .Dock = DockStyle.None

                    .Width = CType(RC.RemoteScreenWidth, Integer)
                    .Height = CType(RC.RemoteScreenHeight, Integer)
                    ' The 2 removes the one-pixel padding on each side. For example, a tile width
                    ' of 180, a 120x80 screen and a panel height of 106 give Left 29 and Top 13.
                    .Left = (((Me.Width - 2) / 2) - (.Width / 2))
                    .Top = ((PNLMain.Height / 2) - (.Height / 2))
                End With
            End If
            Me.Refresh()
            ' This is the point where the viewer first becomes visible after a connection.
            RC.Visible = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RC_OnResolutionChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles RC.OnResolutionChange
        Try
            ' Stopped here so that a pending tick does not repeat the same sizing.
            tmrCheckIfNeedToStretch.Stop()
            StretchScreenIfNeeded()
            SetSuperTipInfo()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub lblDisconnected_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub chkTick_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTick.Click
    End Sub

    Private Sub chkTick_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkTick.MouseUp
        Try
            ' A right click ticks the tile first, which raises UserTickedOrUnticked if the state
            ' changed, and then raises UserSelected.
            If e.Button = MouseButtons.Right Then
                chkTick.Checked = True
                RaiseEvent UserSelected(m_TaltetraID)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Timer"
    Private Sub tmrCheckIfNeedToStretch_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrCheckIfNeedToStretch.Tick
        ' Stopped first so each start in RC_OnConnected gives exactly one sizing pass.
        tmrCheckIfNeedToStretch.Stop()
        StretchScreenIfNeeded()
        SetSuperTipInfo()


    End Sub
#End Region

    Private Sub pbTakenControl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbTakenControl.Click

    End Sub

    Private Sub lblDisconnected_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDisconnected.Click

    End Sub

    Private Sub RCcontrol_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
