' Runs a hidden Windows Forms front end that discovers packages once at load and turns button
' clicks into actions on the selected list entry. Every handler uses the shared PackageDiscovery
' created in Load, so they rely on Load having succeeded. If discovery throws, the error is logged
' to a file and the application exits.
Imports System
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO.Pipes

Public Class Form1
    Private Shared m_packageDiscovery As PackageDiscovery

    Public Shared Property PackageDiscovery As PackageDiscovery
        Get
            Return m_packageDiscovery
        End Get
        Set(value As PackageDiscovery)
            m_packageDiscovery = value
        End Set
    End Property

    Public Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' The app identifier is the first space-separated token of the selected text, since LBound
        ' of the split array is 0. For example, "abc 1.0" yields "abc", and empty text yields "".
        ' Buttons 3 to 5 do the same with another action.
        PackageDiscovery.PerformActionOnMetroApp(ListBox1.Text.Split(" ")(LBound(ListBox1.Text.Split(" "))), MetroPackage.AppAction.LAUNCH)
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        PackageDiscovery.PerformActionOnMetroApp(ListBox1.Text.Split(" ")(LBound(ListBox1.Text.Split(" "))), MetroPackage.AppAction.TERMINATE)
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        PackageDiscovery.PerformActionOnMetroApp(ListBox1.Text.Split(" ")(LBound(ListBox1.Text.Split(" "))), MetroPackage.AppAction.REGISTER)
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        PackageDiscovery.PerformActionOnMetroApp(ListBox1.Text.Split(" ")(LBound(ListBox1.Text.Split(" "))), MetroPackage.AppAction.UNREGISTER)
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ListBox1.Items.Clear()
            m_packageDiscovery = New PackageDiscovery()
            m_packageDiscovery.DiscoverPackages()
        Catch ex As Exception
            LogToFile(ex.ToString, "C:\MetroAppDebugOut.txt")
            ' Posted, so the exit comes after Load (exiting within Load crashes Mono's WinForms).
            BeginInvoke(New MethodInvoker(AddressOf Application.Exit))
        End Try
    End Sub

    Private Sub Form1_Show(sender As Object, e As EventArgs) Handles Me.Shown
        ' The form hides as soon as it is first shown, so it runs without visible UI.
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Unlike the other button handlers, this one has no Handles clause.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs)
        ' The pipe name is the fixed prefix plus the session ID, and the message ends with a
        ' ChrW(1) character.
        m_packageDiscovery.namedPipe.SendMessageToPipeServer("TaltetraNPMet" & PackageDiscovery.GetSessionIDOfApplication(), "UNBLOCKALL" & ChrW(1), False)
    End Sub
End Class
