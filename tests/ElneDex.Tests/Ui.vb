Imports System.Reflection
Imports System.Threading

''' <summary>Runs a test body on an STA thread with its control on a shown form, and plays the mouse.</summary>
Module Ui
    Public Sub OnSta(ByVal body As Action)
        Dim failure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    body()
                                Catch ex As Exception
                                    failure = ex
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        t.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.ToString(), failure)
    End Sub

    Public Function Host(ByVal c As Control, Optional ByVal fill As Boolean = True) As Form
        Dim f As New Form With {.ClientSize = New Size(820, 560), .StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0)}
        If fill Then c.Dock = DockStyle.Fill
        f.Controls.Add(c)
        f.Show()
        Pump(50)
        Return f
    End Function

    Public Sub Pump(ByVal ms As Integer)
        Dim until As Date = Date.Now.AddMilliseconds(ms)
        Do
            Application.DoEvents()
            Thread.Sleep(5)
        Loop While Date.Now < until
    End Sub

    Public Function WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal ms As Integer = 5000) As Boolean
        Dim until As Date = Date.Now.AddMilliseconds(ms)
        Do Until cond()
            If Date.Now > until Then Return False
            Application.DoEvents()
            Thread.Sleep(5)
        Loop
        Return True
    End Function

    Public Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return CType(parent.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>A window message through Mono's own message path (user32's SendMessage is not there).</summary>
    Public Sub Send(ByVal c As Control, ByVal msg As Integer, Optional ByVal x As Integer = 2, Optional ByVal y As Integer = 2, Optional ByVal wParam As Integer = 0)
        Dim xplat As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI")
        Dim msgType As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.Msg")
        Dim m As MethodInfo = xplat.GetMethod("SendMessage", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing,
                                              {GetType(IntPtr), msgType, GetType(IntPtr), GetType(IntPtr)}, Nothing)
        m.Invoke(Nothing, {c.Handle, [Enum].ToObject(msgType, msg), New IntPtr(wParam), New IntPtr((y << 16) Or (x And &HFFFF))})
    End Sub

    ''' <summary>What a click on a button runs (also for buttons on a tab page not in front).</summary>
    Public Sub Press(ByVal c As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty})
        Application.DoEvents()
    End Sub

    Public Function Member(Of T)(ByVal o As Object, ByVal name As String) As T
        Return CType(o.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(o), T)
    End Function

    Public Sub Click(ByVal c As Control, Optional ByVal right As Boolean = False, Optional ByVal x As Integer = 2, Optional ByVal y As Integer = 2)
        Send(c, If(right, &H204, &H201), x, y, If(right, 2, 1))
        Send(c, If(right, &H205, &H202), x, y)
        Application.DoEvents()
    End Sub
End Module
