' A modal dialog that lets the user choose which categories of log entries to print, and exposes
' each choice as a Boolean property the caller reads after the dialog closes. The six flags start
' False and take the check box states only when OK is clicked. That click also sets DialogResult
' to OK, so callers should check that result before trusting the flags. Captions are localized on
' load through the shared language resources.
Imports DevComponents.DotNetBar
Imports DevComponents
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.Editors
Public Class FrmLogViewerPrintOptions

  ''' <summary>
  ''' Backing flags for the Want properties, one per check box; if the dialog closes any other way
  ''' than OK, they keep False or whatever the caller assigned.
  ''' </summary>
  Private _bApps As Boolean = False
  Private _bWindowCaps As Boolean = False
  Private _bDeletedFiles As Boolean = False
  Private _bPrintedDocs As Boolean = False
  Private _bURLs As Boolean = False
  Private _bViolations As Boolean = False

  ''' <summary>
  ''' Setting a Want property only stores the flag; the check boxes are never initialized from it,
  ''' so clicking OK replaces a caller-set value with the box state.
  ''' </summary>
  Public Property WantApps() As Boolean
    Get
      Return Me._bApps
    End Get
    Set(ByVal Value As Boolean)
      Me._bApps = Value
    End Set
  End Property

  Public Property WantWindowCaptions() As Boolean
    Get
      Return Me._bWindowCaps
    End Get
    Set(ByVal Value As Boolean)
      Me._bWindowCaps = Value
    End Set
  End Property

  Public Property WantDeletedFiles() As Boolean
    Get
      Return Me._bDeletedFiles
    End Get
    Set(ByVal Value As Boolean)
      Me._bDeletedFiles = Value
    End Set
  End Property

  Public Property WantPrintedDocs() As Boolean
    Get
      Return Me._bPrintedDocs
    End Get
    Set(ByVal Value As Boolean)
      Me._bPrintedDocs = Value
    End Set
  End Property

  Public Property WantURLs() As Boolean
    Get
      Return Me._bURLs
    End Get
    Set(ByVal Value As Boolean)
      Me._bURLs = Value
    End Set
  End Property

  Public Property WantViolations() As Boolean
    Get
      Return Me._bViolations
    End Get
    Set(ByVal Value As Boolean)
      Me._bViolations = Value
    End Set
  End Property
  Public Sub New()
    InitializeComponent()

  End Sub


  ''' <summary>
  ''' The flags are copied before DialogResult is set and the form closes, so a caller that sees OK
  ''' reads exactly what was checked at that moment.
  ''' </summary>
  Private Sub Button_ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_ok.Click

    Me._bApps = Me.CheckBox_Applications.Checked
    Me._bWindowCaps = Me.CheckBox_windowCaptions.Checked
    Me._bDeletedFiles = Me.CheckBox_DeletedFiles.Checked
    Me._bPrintedDocs = Me.CheckBox_PrintedDocs.Checked
    Me._bURLs = Me.CheckBox_URLs.Checked
    Me._bViolations = Me.CheckBox_Violations.Checked

    Me.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.Close()
  End Sub

  Private Sub Button_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_cancel.Click

  End Sub

  Private Sub FrmLogViewerPrintOptions_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
    On Error Resume Next

  End Sub

  ''' <summary>
  ''' The title and every visible caption are translated with GetPhrase at load, the title behind a
  ''' fixed prefix; check states keep their designer defaults.
  ''' </summary>
  Private Sub FrmLogViewerPrintOptions_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Me.Text = "Taltetra - " & modMain.myLanguageResources.GetPhrase("LogViewer Options", Nothing)
    Me.lblDescription.Text = modMain.myLanguageResources.GetPhrase("Print Options", Nothing)
    Me.CheckBox_windowCaptions.Text = modMain.myLanguageResources.GetPhrase("Window Captions", Nothing)
    Me.CheckBox_Applications.Text = modMain.myLanguageResources.GetPhrase("Applications", Nothing)
    Me.CheckBox_DeletedFiles.Text = modMain.myLanguageResources.GetPhrase("Deleted Files", Nothing)
    Me.CheckBox_PrintedDocs.Text = modMain.myLanguageResources.GetPhrase("Printed Docs", Nothing)
    Me.CheckBox_URLs.Text = modMain.myLanguageResources.GetPhrase("URLs", Nothing)
    Me.CheckBox_Violations.Text = modMain.myLanguageResources.GetPhrase("Violations", Nothing)
    Me.Button_ok.Text = modMain.myLanguageResources.GetPhrase("OK", Nothing)
    Me.Button_cancel.Text = modMain.myLanguageResources.GetPhrase("Cancel", Nothing)


  End Sub

  Private Sub CheckBox_windowCaptions_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox_windowCaptions.CheckedChanged

  End Sub
End Class
