' Shows a full-screen lock window with a message, an optional logo from the startup folder and an
' optional stretched background image, and keeps itself in front of other windows. Callers set the
' message, colours, images and unlock text through properties, then show the form. The form
' refuses to close unless AllowedToClose has been set to True and the close comes from a user
' action. Once the form loads, a one-second timer reasserts TopMost until the form closes, and
' then the timer and the form are disposed.
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

Public Class frmLock

    ''' <summary>
    ''' Read by FormClosing. It can be set directly or through AllowedToClose.
    ''' </summary>
    Public m_AllowedToClose As Boolean = False
    Public UnlockPassword As String = ""

    Public Property AllowedToClose() As Boolean
        Get
            Return m_AllowedToClose
        End Get
        Set(ByVal value As Boolean)
            m_AllowedToClose = value
        End Set
    End Property

    Public Property ReasonLocked() As String
        Get
            Return lblInformation.Text
        End Get
        Set(ByVal value As String)
            lblInformation.Text = value
        End Set
    End Property

    Public Property UnlockPass() As String
        Get
            Return UnlockPassword
        End Get
        Set(ByVal value As String)
            UnlockPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Stops and disposes the TopMost timer before disposing the form, so no further Elapsed events
    ''' try to touch a disposed window.
    ''' </summary>
    Private Sub frmLock_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        clsUtils.DebugToFile("winlogin-formLock_formclosed")
        Me.tmrTopMost.Enabled = False
        Me.tmrTopMost.Dispose()
        Me.Dispose()
    End Sub

    Private Sub frmLock_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        clsUtils.DebugToFile("winlogin-formLock_formclosing")
        ' Cancels unless both conditions hold. With m_AllowedToClose True and reason UserClosing,
        ' the close goes ahead. With m_AllowedToClose True but reason TaskManagerClosing, or with
        ' m_AllowedToClose False and any reason, it is cancelled.
        If Not m_AllowedToClose Or e.CloseReason <> CloseReason.UserClosing Then
            e.Cancel = True
        End If
    End Sub

    Private Sub frmLock_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        clsUtils.DebugToFile("winlogin-formLock_load")
        Try
            ' An empty label, meaning ReasonLocked was never set before showing, falls back to a
            ' default message.
            If lblInformation.Text = "" Then lblInformation.Text = "This computer has been locked"
            lblInformation.Font = New Font(lblInformation.Font.Name, 20, FontStyle.Bold)

            ' A missing logo file is skipped silently. A file that exists but cannot be loaded is
            ' logged, and the rest of Load still runs.
            If System.IO.File.Exists(logoFile) Then
                Try
                    Me.imgHeader.Image = Bitmap.FromFile(logoFile)
                Catch ex As Exception
                    clsUtils.LogToFile("winlogonScreen_frmLock_load ERROR loading image -  " & ex.ToString, "C:\DebugLog.txt")
                End Try

            End If

            ' Binding the timer to the form raises Elapsed on the UI thread, which setting TopMost
            ' requires.
            Me.tmrTopMost.SynchronizingObject = Me
            Me.tmrTopMost.Interval = 1000
            Me.tmrTopMost.AutoReset = True
            Me.tmrTopMost.Enabled = True
        Catch ex As Exception
            clsUtils.LogToFile("winlogonScreen_frmLock_load ERROR loading form -  " & ex.ToString, "C:\DebugLog.txt")
        End Try
    End Sub

    Public Shared ReadOnly Property defaultTextColor() As Color
        Get
            Return Color.Red
        End Get
    End Property
    Public Shared ReadOnly Property logoFile() As String
        Get
            ' Resolved against the executable's folder at each call.
            Return Application.StartupPath & "\yourLogo.png"
        End Get
    End Property
    Public Shared ReadOnly Property CustomFile() As String
        Get
            Return Application.StartupPath & "\CustomBackImage.png"
        End Get
    End Property


    Public Property ImageLogo() As Image
        Get
            Return imgHeader.Image
        End Get
        Set(ByVal value As Image)
            ' Stores whatever clsUtils.scaleImageDownWtAspectRatio returns for the image and
            ' imgHeader's size, so the getter returns that result rather than the image that was
            ' passed in.
            Me.imgHeader.Image = clsUtils.scaleImageDownWtAspectRatio(value, imgHeader.Size)
        End Set
    End Property


    Public Property BackImage() As Image
        Get
            Return Me.BackgroundImage
        End Get
        Set(ByVal value As Image)
            ' Layout is suspended so that the layout mode, header visibility and colour change
            ' apply together, and Refresh repaints afterwards.
            Me.SuspendLayout()
            Me.BackgroundImageLayout = ImageLayout.Stretch
            ' Clearing the background brings the header image back and resets the text to the
            ' default red. Setting an image hides the header, and the text colour is left as it
            ' was.
            If value Is Nothing Then
                Me.imgHeader.Visible = True
                lblInformation.ForeColor = defaultTextColor
            Else
                Me.imgHeader.Visible = False
            End If
            Me.BackgroundImage = value
            Me.ResumeLayout()
            Me.Refresh()

        End Set
    End Property

    Public Property TextColor() As Color
        Get
            Return lblInformation.ForeColor
        End Get
        Set(ByVal value As Color)
            lblInformation.ForeColor = value
        End Set
    End Property
    Public Sub New()

        ' The message-box font is assigned before InitializeComponent, so designer controls that
        ' inherit the form font pick it up.
        Me.Font = System.Drawing.SystemFonts.MessageBoxFont


        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Private Sub TextBoxX1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    Private WithEvents tmrTopMost As New Timers.Timer

    Private Sub TableLayoutPanel1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles TableLayoutPanel1.Paint

    End Sub

    Private Sub imgHeader_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles imgHeader.Click

    End Sub

    ''' <summary>
    ''' Runs every second while the timer is enabled, putting the window back on top if another
    ''' window took focus.
    ''' </summary>
    Private Sub tmrTopMost_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrTopMost.Elapsed
        Me.TopMost = True
    End Sub
End Class
