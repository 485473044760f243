''' <summary>
''' A user control for picking a weekday, hour and minute, which converts between those controls and
''' one minute count (day index × 1440 + hour × 60 + minute). SetTime splits an incoming count onto
''' the day combo box and the two up-down controls. Any user change to those controls rebuilds the
''' count and raises TimeHasBeenSet. The shared mUpdatingValues flag stops programmatic updates from
''' raising that event. The text properties relabel the combo items in place, so the day list must
''' already hold the seven items at the indices they write.
''' </summary>
Public Class DayTimePicker
    Private mSundayText As String = "Sunday"
    Private mMondayText As String = "Monday"
    Private mTuesdayText As String = "Tuesday"
    Private mWednesdayText As String = "Wednesday"
    Private mThursdayText As String = "Thursday"
    Private mFridayText As String = "Friday"
    Private mSaturdayText As String = "Saturday"
    Private mDayTitle As String = "Day"
    Private mTimeTitle As String = "Time"
    ''' <summary>
    ''' True while code sets the controls, so the change handlers, which all go through
    ''' GenerateTaltetraTime, don't raise TimeHasBeenSet with partial values.
    ''' </summary>
    Private mUpdatingValues As Boolean = False

    Public Event TimeHasBeenSet(ByVal pTaltetraTime As Integer)

    Public Property SundayText() As String
        Get
            Return mSundayText
        End Get
        Set(ByVal value As String)
            mSundayText = value
            ' Day items run from Monday at index 0 to Sunday at index 6, which is why Sunday
            ' writes the last slot.
            cboDay.Items.Item(6) = value
        End Set
    End Property

    Public Property MondayText() As String
        Get
            Return mMondayText
        End Get
        Set(ByVal value As String)
            mMondayText = value
            cboDay.Items.Item(0) = value
        End Set
    End Property

    Public Property TuesdayText() As String
        Get
            Return mTuesdayText
        End Get
        Set(ByVal value As String)
            mTuesdayText = value
            cboDay.Items.Item(1) = value
        End Set
    End Property

    Public Property WednesdayText() As String
        Get
            Return mWednesdayText
        End Get
        Set(ByVal value As String)
            mWednesdayText = value
            cboDay.Items.Item(2) = value
        End Set
    End Property

    Public Property ThursdayText() As String
        Get
            Return mThursdayText
        End Get
        Set(ByVal value As String)
            mThursdayText = value
            cboDay.Items.Item(3) = value
        End Set
    End Property

    Public Property FridayText() As String
        Get
            Return mFridayText
        End Get
        Set(ByVal value As String)
            mFridayText = value
            cboDay.Items.Item(4) = value
        End Set
    End Property

    Public Property SaturdayText() As String
        Get
            Return mSaturdayText
        End Get
        Set(ByVal value As String)
            mSaturdayText = value
            cboDay.Items.Item(5) = value
        End Set
    End Property

    Public Property DayTitle() As String
        Get
            Return mDayTitle
        End Get
        Set(ByVal value As String)
            mDayTitle = value
            lblDay.Text = value
        End Set
    End Property

    Public Property TimeTitle() As String
        Get
            Return mTimeTitle
        End Get
        Set(ByVal value As String)
            mTimeTitle = value
            lblTime.Text = value
        End Set
    End Property

    Public Sub SetTime(ByVal pTaltetraTime As Integer)
        ' For 2950, Day is Int(2.05) = 2 (the Wednesday item), Hour is Int(70 / 60) = 1 and Minute
        ' is 2950 - 2880 - 60 = 10.
        Dim Day As Integer = Int(pTaltetraTime / 1440)
        Dim Hour As Integer = Int((Int(pTaltetraTime) - (Day * 1440)) / 60)
        Dim Minute As Integer = pTaltetraTime - (Day * 1440) - (Hour * 60)

        ' Without the flag, each of the three assignments would fire its change handler, and the
        ' earlier events would carry a mix of new and old fields.
        mUpdatingValues = True
        cboDay.SelectedIndex = Day
        upDownHour.Value = Format(Hour, "00")
        upDownMinute.Value = Format(Minute, "00")
        mUpdatingValues = False
    End Sub

    ''' <summary>
    ''' Uses the same formula as GetTaltetraTime but reports the result through the event. It does
    ''' nothing while mUpdatingValues is set.
    ''' </summary>
    Private Sub GenerateTaltetraTime()
        If mUpdatingValues = False Then
            Dim Ans As Integer = Int(cboDay.SelectedIndex * 1440)
            Ans = Ans + (upDownHour.Value * 60)
            Ans = Ans + upDownMinute.Value
            RaiseEvent TimeHasBeenSet(Ans)
        End If
    End Sub

    ''' <summary>
    ''' Computes on demand, ignoring the flag and raising nothing; day 1 at 08:30 gives 1440 + 480 +
    ''' 30 = 1950.
    ''' </summary>
    Public Function GetTaltetraTime() As Integer
        Dim Ans As Integer = Int(cboDay.SelectedIndex * 1440)
        Ans = Ans + (upDownHour.Value * 60)
        Ans = Ans + upDownMinute.Value
        Return Ans
    End Function

    Private Sub DayTimePicker_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Opens on Monday without notifying the host.
        mUpdatingValues = True
        cboDay.SelectedIndex = 0
        mUpdatingValues = False
    End Sub

    Private Sub cboDay_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDay.SelectedIndexChanged
        GenerateTaltetraTime()
    End Sub

    Private Sub upDownMinute_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles upDownMinute.ValueChanged
        GenerateTaltetraTime()
    End Sub

    Private Sub upDownHour_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles upDownHour.ValueChanged
        GenerateTaltetraTime()
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
