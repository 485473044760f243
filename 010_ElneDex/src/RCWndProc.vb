' Hooks an AxRViewer's window messages so a left mouse press raises LButtonDown with that control,
' while every message still reaches normal handling.
Imports NRControlViewerLib
Imports System.Windows.Forms

Public Class RCWndProc
    Inherits NativeWindow
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_MOUSEMOVE As Integer = &H200
    Private source As AxNRControlViewerLib.AxRViewer

    Event LButtonDown(ByVal sender As AxNRControlViewerLib.AxRViewer)
    Event MouseHover(ByVal sender As AxNRControlViewerLib.AxRViewer)

    Public ReadOnly Property RC() As AxNRControlViewerLib.AxRViewer
        Get
            Return source
        End Get
    End Property
    ''' <summary>
    ''' When rc is Nothing no handle is assigned, so WndProc never runs and RC returns Nothing.
    ''' </summary>
    Public Sub New(ByVal rc As AxNRControlViewerLib.AxRViewer)
        If Not IsNothing(rc) Then
            source = rc

            Me.AssignHandle(rc.Handle)
        End If
    End Sub
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            Case WM_LBUTTONDOWN
                RaiseEvent LButtonDown(RC)
        End Select
        ' Forwarding after the event keeps the control's own click handling intact.
        MyBase.WndProc(m)
    End Sub
End Class
