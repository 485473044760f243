Option Explicit On
Option Strict On
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System
Imports System.Drawing
Imports System.Windows.Forms


Partial Public Class WebsiteScreenshot

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Event SnapshotComplete(ByVal pWebsiteURL As String, ByVal pFailedToGetScreenShot As Boolean)
    Event ShowLargeScreenshot(ByVal pImage As Image)

    'Browser:
    Private mURL As String = ""
    Private mFinishedSnapshot As Boolean = False
    Private mSnapshotFailed As Boolean = False
    Private WithEvents MyBrowser As New WebBrowser()
    Private myTimer As System.Timers.Timer

    Public Property URL() As String
        Get
            URL = mURL
        End Get
        Set(ByVal Value As String)
            mURL = Value
        End Set
    End Property

    Public Function GetWebsiteSnapshot(ByVal pURL As String) As Object
        Try
            mURL = pURL
            RemoveMyTimer()

            ' Disable scrolling behavior along all axis
            MyBrowser.ScrollBarsEnabled = False

            MyBrowser.Size = New System.Drawing.Size(1027, 768)

            ' Navigate to URL
            MyBrowser.Navigate(pURL)

            myTimer = New Timers.Timer
            myTimer.SynchronizingObject = MyBrowser
            ' Determine the location of the expired event handler 
            AddHandler myTimer.Elapsed, AddressOf TimerDone

            ' Set the Interval to 10 seconds (10000 milliseconds).
            myTimer.Interval = 10000
            myTimer.Start()

        Catch ex As Exception
            RaiseEvent SnapshotComplete(Me.mURL, True)
        End Try

        ' Always False; the outcome arrives only through SnapshotComplete.
        Return False

    End Function

    Public Function ViewWebsiteSnapshot() As System.Drawing.Image
        Return Me.pbWebsite.Image
    End Function

    ''' <summary>
    ''' Reached when the timer elapses before DocumentCompleted removes it; with its
    ''' SynchronizingObject set to the browser, it runs on the browser's thread.
    ''' </summary>
    Private Sub TimerDone(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Try

            MyBrowser.Stop()
            RemoveMyTimer()

            mFinishedSnapshot = True
            mSnapshotFailed = True
            RaiseEvent SnapshotComplete(Me.mURL, True)

        Catch ex As Exception
        End Try

    End Sub

    Private Sub MyBrowser_DocumentCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles MyBrowser.DocumentCompleted
        Try

            RemoveMyTimer()

            Dim BitmapImage As New System.Drawing.Bitmap(1024, 768)
            ' Matches the bitmap size, so only the top-left 1024x768 of the browser is drawn.
            Dim DrawRectangle As New Rectangle(0, 0, 1024, 768)
            MyBrowser.DrawToBitmap(BitmapImage, DrawRectangle) 'set the image 

            Me.pbWebsite.Image = CType(BitmapImage, System.Drawing.Image)

            mFinishedSnapshot = True

            RaiseEvent SnapshotComplete(Me.mURL, False)

        Catch ex As Exception
        End Try

    End Sub

    Private Function ResizeBitmap(ByVal pBitmapIn As Bitmap, ByVal pScaledDownImageFactor As Integer) As Bitmap

        Try

            ' CInt rounds to the nearest integer. A 1024x768 bitmap with a factor of 3 gives
            ' 341x256. A factor of 0 overflows CInt, and the catch returns the input unchanged.
            Dim newWidth As Integer = CInt(pBitmapIn.Width / pScaledDownImageFactor)
            Dim newHeight As Integer = CInt(pBitmapIn.Height / pScaledDownImageFactor)

            ' Resize the bitmap to the specified area.
            Dim bmp_out As New Bitmap(newWidth, newHeight)
            Dim gr_small As Graphics = Graphics.FromImage(bmp_out)
            gr_small.DrawImage(pBitmapIn, _
                0, 0, bmp_out.Width + 1, bmp_out.Height + 1)
            Return bmp_out

        Catch ex As Exception
            Return pBitmapIn
        End Try

    End Function

    Private Sub RemoveMyTimer()

        ' Errors are ignored so that a Nothing timer, as after an earlier removal, is tolerated.
        On Error Resume Next

        RemoveHandler myTimer.Elapsed, AddressOf TimerDone
        myTimer.Enabled = False
        myTimer.Dispose()
        myTimer = Nothing

    End Sub

    Private Sub pbWebsite_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbWebsite.Click
        ' Image is Nothing until a capture has completed.
        RaiseEvent ShowLargeScreenshot(Me.pbWebsite.Image)
    End Sub

End Class
