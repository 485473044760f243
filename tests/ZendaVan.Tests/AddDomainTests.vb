Imports System.Configuration
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports DevComponents.AdvTree
Imports Xunit
Imports ZendaVan

' The Add Domain tests and the other ZendaVan tests answer modal boxes found among the open forms,
' so the classes take turns.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Add Domain, through frmMain's button and its dialog, against the test directory (slapd, see
''' tests/directory): domain school.local, whose computers are PC01 and PC02.
''' </summary>
Public Class AddDomainTests
    Implements IClassFixture(Of SlapdFixture)

    Private ReadOnly m_Dir As SlapdFixture

    Public Sub New(ByVal p_Dir As SlapdFixture)
        m_Dir = p_Dir
    End Sub

    <Fact>
    Public Sub AddDomain_AWrongServerFailsTheSettingsTest_TheDialogStaysOpenAndNothingIsAdded()
        RunMain(Sub(main)
                    Dim message As New List(Of String)
                    Dim okEnabledAfter As Boolean
                    WhenDialog(Sub(d)
                                   Fill(d, "127.0.0.1:1")
                                   WhenMessageBox(message)
                                   d.btnOK.PerformClick()
                                   okEnabledAfter = d.btnOK.Enabled
                                   d.btnCancel.PerformClick()
                               End Sub)
                    main.btnAddDomain.PerformClick()

                    Assert.Contains("The directory could not be read with these settings", message.Single)
                    Assert.True(okEnabledAfter)
                    Assert.Null(main.AdvTree_networkPCs.FindNodeByName(SlapdFixture.Domain))
                End Sub)
    End Sub

    <Fact>
    Public Sub AddDomain_AddsTheDomainsComputers_AndKeepsDomainServerAndUserButNotThePassword()
        RunMain(Sub(main)
                    WhenDialog(Sub(d)
                                   Fill(d, m_Dir.Server)
                                   d.btnOK.PerformClick()
                               End Sub)
                    main.btnAddDomain.PerformClick()

                    Dim domain As Node = main.AdvTree_networkPCs.FindNodeByName(SlapdFixture.Domain)
                    Assert.NotNull(domain)
                    Assert.Equal({"PC01", "PC02"}, domain.Nodes.Cast(Of Node).Select(Function(n) n.Text).OrderBy(Function(n) n))
                    domain.Checked = True
                    Assert.Equal({"PC01", "PC02"}, main.AdvTree_InstallPCs.Nodes.Cast(Of Node).Select(Function(n) n.Text).OrderBy(Function(n) n))

                    Dim settings As Global.ZendaVan.My.MySettings = Global.ZendaVan.My.MySettings.Default
                    Assert.Equal({SlapdFixture.Domain, m_Dir.Server, SlapdFixture.User}, {settings.DomainName, settings.DomainServer, settings.DomainUsername})
                    Assert.DoesNotContain(SlapdFixture.Password, settings.PropertyValues.Cast(Of SettingsPropertyValue).Select(Function(v) CStr(v.PropertyValue)))

                    ' Opened again, the dialog offers what was kept, and no password.
                    Dim offered As String() = Nothing
                    WhenDialog(Sub(d)
                                   offered = {d.TXTdomainName.Text, d.TXTServerName.Text, d.TXTUsername.Text, d.TXTPassword.Text}
                                   d.btnCancel.PerformClick()
                               End Sub)
                    main.btnAddDomain.PerformClick()
                    Assert.Equal({SlapdFixture.Domain, m_Dir.Server, SlapdFixture.User, ""}, offered)
                End Sub)
    End Sub

    Private Shared Sub Fill(ByVal d As frmAddActiveDirectory, ByVal server As String)
        d.TXTdomainName.Text = SlapdFixture.Domain
        d.TXTServerName.Text = server
        d.TXTUsername.Text = SlapdFixture.User
        d.TXTPassword.Text = SlapdFixture.Password
    End Sub

    ''' <summary>The program's default frmMain on an STA thread of its own, shown, then the job.</summary>
    Private Shared Sub RunMain(ByVal job As Action(Of frmMain))
        Dim failure As Exception = Nothing
        Dim ui As New Thread(Sub()
                                 Try
                                     Dim main As frmMain = Global.ZendaVan.My.MyProject.Forms.frmMain
                                     main.Show()
                                     Application.DoEvents()
                                     job(main)
                                     main.Dispose()
                                 Catch ex As Exception
                                     failure = ex
                                 End Try
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.ToString, failure)
    End Sub

    ''' <summary>Runs the answer once the Add Domain dialog shows (a timer ticks inside its modal loop).</summary>
    Private Shared Sub WhenDialog(ByVal answer As Action(Of frmAddActiveDirectory))
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 20}
        AddHandler timer.Tick, Sub()
                                   Dim shown As frmAddActiveDirectory = Application.OpenForms.OfType(Of frmAddActiveDirectory).FirstOrDefault(Function(f) f.Visible)
                                   If shown Is Nothing Then Exit Sub
                                   timer.Dispose()
                                   answer(shown)
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Notes the text of the next message box and closes it.</summary>
    Private Shared Sub WhenMessageBox(ByVal texts As List(Of String))
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 20}
        AddHandler timer.Tick, Sub()
                                   Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso f.GetType.Name = "MessageBoxForm")
                                   If box Is Nothing Then Exit Sub
                                   timer.Dispose()
                                   texts.Add(CStr(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                   box.DialogResult = DialogResult.OK
                               End Sub
        timer.Start()
    End Sub
End Class
