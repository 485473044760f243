' A folder and file picker control built on a tree view that loads lazily: the start methods clear
' the tree and add root nodes for the desktop, documents and drives, or for one custom location.
' Any node whose folder has content gets an empty placeholder child, so the tree shows an expander
' before anything is read. When a node expands, the placeholder is removed and the real subfolders
' and optional files are read from disk. Each node's Name holds its full path, and the myTreeNodes
' table keeps every path already added, so re-expanding a node or reaching a path through a second
' root never adds it twice.
Option Strict On
Imports System.DirectoryServices
Imports System.IO
Imports System.Runtime.InteropServices
Imports utils.Log

Imports utils

Imports DevComponents.AdvTree

Public Class FileFolderBrowser

    ''' <summary>
    ''' Raised only when a node with no children is double-clicked, which in practice means a file
    ''' or a folder that was found to be empty.
    ''' </summary>
    Public Event NodeDoubleClicked()


    ''' <summary>
    ''' Layout must match the shell's native file info record, because SHGetFileInfo fills it by
    ''' reference. The fixed string sizes (MAX_PATH and 80) are the native buffer lengths.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SHFILEINFO
        '// handle to icon 
        Dim hIcon As IntPtr
        '// index of icon 
        Dim iIcon As Integer
        '// SFGAO_ flags 
        Dim dwAttributes As Integer
        '// display name (or path) 
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=MAX_PATH)> _
        Dim szDisplayName As String
        ' type name 
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=80)> _
        Dim szTypeName As String

    End Structure


    ''' <summary>
    ''' When False, neither listings nor the placeholder check look at files, so only folders are
    ''' shown and expandable.
    ''' </summary>
    Public Property IncludeFiles() As Boolean
        Get
            Return m_IncludeFiles
        End Get
        Set(ByVal value As Boolean)
            m_IncludeFiles = value
        End Set
    End Property


    Public Property MultiselectRule() As eMultiSelectRule
        Get
            Return m_multiselectRule
        End Get
        Set(ByVal value As eMultiSelectRule)
            m_multiselectRule = value
        End Set
    End Property

    ''' <summary>
    ''' Only switches multiselect on, and only when a start method is called. Setting it later, or
    ''' setting it back to False, does not turn off a mode the tree already has.
    ''' </summary>
    Public Property Multiselect() As Boolean
        Get
            Return m_Multiselect
        End Get
        Set(ByVal value As Boolean)
            m_Multiselect = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the full paths of the selected nodes, because every node's Name holds its path. The
    ''' "Computer" header is skipped since its Name is not a path. Drive nodes give roots such as
    ''' "C:\".
    ''' </summary>
    Public ReadOnly Property SelectedFilesOrFolders() As List(Of String)
        Get
            Dim nd As Node
            Dim sel As New List(Of String)
            For Each nd In tv.SelectedNodes
                If nd.Name <> "Computer" Then
                    sel.Add(nd.Name)
                End If
            Next
            Return sel
        End Get
    End Property


    ''' <summary>
    ''' Shows a single root for the given path, using pCustomLocationDisplayName as its label, and
    ''' expands it at once so its first level is loaded.
    ''' </summary>
    Public Sub StartCustomFolderBrowser(ByVal pCustomerLocation As String, ByVal pCustomLocationDisplayName As String)
        Try

            'reset the tree
            Me.Cursor = Cursors.WaitCursor
            ' Any exception while building is swallowed. EndUpdate and the cursor reset sit after
            ' the Try block so they run even if adding nodes failed.
            tv.BeginUpdate()

            'set the controls properties  
            If m_Multiselect Then
                tv.MultiSelect = True
                tv.MultiSelectRule = m_multiselectRule
            End If


            'Reset the tree (incase it isnt the first time we populate it)
            tv.Nodes.Clear()
            ' Clearing the path table with the nodes is needed, otherwise every path from a
            ' previous run would count as already shown and nothing would be added again.
            myTreeNodes.Clear()
            AddCustomLocationNodes(pCustomerLocation, pCustomLocationDisplayName)

        Catch ee As Exception
        End Try
        tv.EndUpdate()
        Me.Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' Start the folder browser   pDesktopText = "Desktop", pMyDocumentsText = "My Documents",  pComputerText = "Computer", pFreeSpaceText = "free space"
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartFolderBrowser(Optional ByVal pDesktopText As String = "Desktop", Optional ByVal pMyDocumentsText As String = "My Documents", _
                                Optional ByVal pComputerText As String = "Computer", Optional ByVal pFreeSpaceText As String = "free space")
        Try

            'reset the tree
            Me.Cursor = Cursors.WaitCursor
            tv.BeginUpdate()

            'set the controls properties  
            If m_Multiselect Then
                tv.MultiSelect = True
                tv.MultiSelectRule = m_multiselectRule
            End If


            'Reset the tree (incase it isnt the first time we populate it)
            tv.Nodes.Clear()
            myTreeNodes.Clear()
            ' Roots are added in this order, which is also their display order: desktop,
            ' documents, then the computer header holding the drives.
            AddDesktopNodes(pDesktopText)
            AddMyDocumentsNodes(pMyDocumentsText)
            AddDriveNodes(pComputerText, pFreeSpaceText)

        Catch ee As Exception
        End Try
        tv.EndUpdate()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Exclusions are checked only for files that already passed the include filters, and any
    ''' single matching exclusion removes the file.
    ''' </summary>
    Public Sub AddFileExcludeFilter(ByVal pFilterToExclude As String)
        m_FilterFilesExcluded.Add(pFilterToExclude)
    End Sub
    ''' <summary>
    ''' Filters are plain substrings matched case-insensitively against the full path, not
    ''' wildcards. Adding a filter means only files that match one of them are shown.
    ''' </summary>
    Public Sub AddFileFilter(ByVal pFilter As String)
        m_FilterFiles.Add(pFilter)
    End Sub

#Region "Private Methods"
    ''' <summary>
    ''' Decides whether a node gets a placeholder child, and so an expander. Subfolders are checked
    ''' first and files only when IncludeFiles is set. Any error, such as access denied or a missing
    ''' path, gives False, so that node simply cannot be expanded.
    ''' </summary>
    Private Function FolderHasChildFoldersOrFiles(ByVal pFolderLocation As String) As Boolean
        Dim hasFiles As Boolean = False
        Dim di As DirectoryInfo = New DirectoryInfo(pFolderLocation)
        Try
            If di.GetDirectories.Length > 0 Then
                hasFiles = True
            End If

            If hasFiles = False Then
                If m_IncludeFiles Then
                    If di.GetFiles.Length > 0 Then
                        hasFiles = True
                    End If
                End If
            End If

        Catch ex As Exception
            hasFiles = False

        End Try
        di = Nothing
        Return hasFiles
    End Function

    ''' <summary>
    ''' Fills pNode with the folder named by pNode.Name. Non-hidden subfolders come first, each with
    ''' a placeholder if it has content, then files that pass the filters. Paths already in
    ''' myTreeNodes are skipped, which makes repeated expansion harmless. pSkipIcon is not read.
    ''' </summary>
    Private Sub ShowFoldersAndFilesForDirectory(ByVal pNode As Node, ByVal pShowFiles As Boolean, ByVal pSkipIcon As Boolean)
        Dim subdirs As DirectoryInfo()
        Dim files As FileInfo()
        Dim File As FileInfo
        Dim subdir As DirectoryInfo
        Dim newTVNode As Node
        Dim newIDX As Integer
        Dim myCell As Cell
        Dim include As Boolean
        Dim idx As Integer
        Me.Cursor = Cursors.WaitCursor
        tv.BeginUpdate()

        Dim ElementNormal As New DevComponents.DotNetBar.ElementStyle
        ElementNormal.TextColor = Color.DarkSlateGray


        Try
            ' A node whose Name is not an existing directory, such as a file node, is left without
            ' children.
            Dim di As New DirectoryInfo(pNode.Name)
            If di.Exists = True Then

                'Scan the underlying subdirectorys starting with the parent node
                subdirs = di.GetDirectories()
                If Not subdirs Is Nothing Then

                    For Each subdir In subdirs
                        If (subdir.Attributes And FileAttributes.Hidden) = 0 Then
                            If myTreeNodes.ContainsKey(subdir.FullName) = False Then
                                newTVNode = New Node()

                                'Get the folder name 
                                newTVNode.Name = subdir.FullName
                                newTVNode.Text = subdir.Name

                                'sets the Folder icon 
                                newTVNode.Image = My.Resources.folder

                                ' The placeholder is an empty Node. tv_BeforeExpand recognises it
                                ' by its empty Text and removes it before loading the real
                                ' children.
                                If (FolderHasChildFoldersOrFiles(subdir.FullName)) Then
                                    newTVNode.Nodes.Add(New Node())
                                End If

                                newIDX = pNode.Nodes.Add(newTVNode)
                                myTreeNodes.Add(subdir.FullName, "") 'add the name to search if it already exists
                            End If
                        End If
                    Next

                    'continue to drill through the directory for files
                    If pShowFiles Then
                        files = di.GetFiles()
                        For Each File In files
                            If myTreeNodes.ContainsKey(File.FullName) = False Then
                                include = False
                                If m_FilterFiles.Count > 0 Then
                                    For idx = 0 To m_FilterFiles.Count - 1
                                        ' The match must start after the first character of the
                                        ' path. For example, filter ".txt" on "C:\a\b.txt" gives
                                        ' index 6, so the file is included.
                                        If File.FullName.IndexOf(m_FilterFiles(idx), StringComparison.OrdinalIgnoreCase) > 0 Then
                                            include = True
                                        End If
                                    Next
                                Else
                                    'no filters set therefore include everything
                                    include = True
                                End If
                                If include = True Then
                                    'lets exclude here
                                    If m_FilterFilesExcluded.Count > 0 Then
                                        For idx = 0 To m_FilterFilesExcluded.Count - 1
                                            If File.FullName.IndexOf(m_FilterFilesExcluded(idx), StringComparison.OrdinalIgnoreCase) > 0 Then
                                                include = False
                                            End If
                                        Next
                                    Else
                                        ' This branch only repeats True: no exclusions are set, so
                                        ' the include result stands.
                                        include = True
                                    End If

                                    'show items if ok
                                    If include = True Then
                                        newTVNode = New Node()
                                        newTVNode.Name = File.FullName
                                        newTVNode.Text = File.Name

                                        'assign the icon to the file
                                        newTVNode.Image = GetIcon(File.FullName)

                                        'CREATE a cell to store a description of the file (size)
                                        myCell = New DevComponents.AdvTree.Cell()
                                        ' The size is shown in thousands of bytes with digit
                                        ' grouping. For example, 1,536,000 bytes gives 1536, shown
                                        ' as "1,536 KB". A 400-byte file gives 0.4, which CInt
                                        ' turns into "0 KB".
                                        myCell.Text = FormatNumber(CInt(File.Length / 1000&), 0, TriState.UseDefault, TriState.UseDefault, TriState.True) & " KB"
                                        myCell.StyleNormal = ElementNormal
                                        newTVNode.Cells.Add(myCell)
                                        myCell = Nothing


                                        pNode.Nodes.Add(newTVNode)
                                        myTreeNodes.Add(File.FullName, "")
                                    End If
                                End If

                            End If
                        Next
                    End If
                End If

                newTVNode = Nothing
                subdirs = Nothing
                subdir = Nothing
                files = Nothing
                File = Nothing
            End If

        Catch ex As Exception
            ' Errors such as access denied are logged and stop the listing. Whatever nodes were
            ' added before the error stay in the tree.
            Log.LogMessage("folderBrowser", LogLevel.Exception, "exception showing files or directorys ex={0}", ex.ToString())

        End Try
        myCell = Nothing
        ElementNormal = Nothing
        tv.EndUpdate()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Icons are cached in imgLstICONS keyed by extension, so the shell is asked only once per
    ''' extension. "exe" and "lnk" files are looked up every time and not cached, since each such
    ''' file can carry its own icon. Returns Nothing if the shell call fails.
    ''' </summary>
    Private Function GetIcon(ByVal pFilename As String) As Image
        Dim result As IntPtr
        Dim info As SHFILEINFO
        Dim ext As String = GetFileExtension(pFilename)
        Dim retimg As Image = imgLstICONS.Images(ext)
        If Not retimg Is Nothing Then
            Return retimg
        Else
            Dim bmp As Image = Nothing
            Try
                info = New SHFILEINFO()
                ' The string fields are pre-sized to their fixed marshal lengths before the
                ' structure is passed by reference.
                info.szDisplayName = New String(ControlChars.NullChar, MAX_PATH)
                info.szTypeName = New String(ControlChars.NullChar, 80)

                result = SHGetFileInfo(pFilename, 0, info, Marshal.SizeOf(info), SHGFI_ICON Or SHGFI_SMALLICON)
                'Store the image in our ImageList and return the index to our collection of images
                bmp = System.Drawing.Icon.FromHandle(info.hIcon).ToBitmap
                If Not String.Compare(ext, "exe", True) = 0 And Not String.Compare(ext, "lnk", True) = 0 Then
                    'do not save exe's casue they tend to have particular icon (dont chane pos or count)
                    imgLstICONS.Images.Add(ext, bmp)
                End If

            Catch ee As Exception
            End Try
            'tidy up
            If info.hIcon <> IntPtr.Zero Then
                ' Icon.FromHandle does not take ownership of the handle, so it must be freed here
                ' explicitly, whether or not the bitmap was made.
                DestroyIcon(info.hIcon)
            End If
            result = IntPtr.Zero
            info = Nothing

            Return bmp
        End If
    End Function
    ''' <summary>
    ''' Returns the text after the last dot, for example "report.PDF" gives "PDF". With no dot, or
    ''' only a leading dot, the whole input is returned, so the icon cache key becomes the full
    ''' path.
    ''' </summary>
    Private Function GetFileExtension(ByVal pFilename As String) As String
        Dim pos As Integer
        pos = pFilename.LastIndexOf(".")

        If pos > 0 Then
            Return pFilename.Substring(pos + 1, pFilename.Length - pos - 1)
        Else
            Return pFilename
        End If
    End Function

    ''' <summary>
    ''' Uses the documents icon for the custom root. The return value is always True and is not used
    ''' by its caller.
    ''' </summary>
    Private Function AddCustomLocationNodes(ByVal p_CustomLocation As String, ByVal p_CustomLocationName As String) As Object
        Try
            Dim newTVNode As Node
            Dim newIDX As Integer

            newTVNode = New Node()
            newTVNode.Text = p_CustomLocationName
            newTVNode.Name = p_CustomLocation

            newTVNode.Image = My.Resources.mydocs
            If FolderHasChildFoldersOrFiles(p_CustomLocation) Then
                newTVNode.Nodes.Add(New Node())
            End If
            newIDX = tv.Nodes.Add(newTVNode)
            myTreeNodes.Add(p_CustomLocation, "")

            ' Expanding here raises BeforeExpand, which loads the first level right away.
            newTVNode.Expand(eTreeAction.Expand)
            newTVNode.Dispose()

            newTVNode = Nothing

        Catch ee As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Unlike the other root builders, this one has no Try block, so an error here propagates to
    ''' the Try in StartFolderBrowser and skips the roots after it.
    ''' </summary>
    Private Function AddDesktopNodes(ByVal pDesktopText As String) As Object

        'Add node programitically fo the desktop 	 
        'NOTE:  the add returns an index to where it is added in the parents collection of Node  
        Dim lCompDESKTOPpath As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        Dim newIDX As Integer
        Dim newTVNode As Node

        newTVNode = New Node()
        newTVNode.Text = pDesktopText
        newTVNode.Name = lCompDESKTOPpath

        'sets the desktop icon 
        newTVNode.Image = My.Resources.desktop


        If FolderHasChildFoldersOrFiles(lCompDESKTOPpath) Then
            newTVNode.Nodes.Add(New Node())
        End If
        newIDX = tv.Nodes.Add(newTVNode)
        ' Registering the desktop path means that when the user reaches the same folder by
        ' browsing a drive, it is not listed a second time there.
        myTreeNodes.Add(lCompDESKTOPpath, "")

        newTVNode.Dispose()

        newTVNode = Nothing
        Return True
    End Function


    ''' <summary>
    ''' Personal resolves to the user's documents folder.
    ''' </summary>
    Private Function AddMyDocumentsNodes(ByVal pMyDocumentsText As String) As Object
        Try
            'Add node programitically fo the my documents folder 	 
            'NOTE:  the add returns an index to where it is added in the parents collection of Node  
            Dim lCompMyDocumentsPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            Dim newIDX As Integer
            Dim newTVNode As Node

            newTVNode = New Node()
            newTVNode.Text = pMyDocumentsText
            newTVNode.Name = lCompMyDocumentsPath

            'sets the my documents icon 
            newTVNode.Image = My.Resources.mydocs
            If (FolderHasChildFoldersOrFiles(lCompMyDocumentsPath)) Then
                newTVNode.Nodes.Add(New Node())
            End If
            newIDX = tv.Nodes.Add(newTVNode)
            myTreeNodes.Add(lCompMyDocumentsPath, "")

            newTVNode.Dispose()

            newTVNode = Nothing
        Catch ee As Exception
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Builds a "Computer" header with one child per drive that is ready, which skips, for example,
    ''' empty optical drives. Drive paths are not put into myTreeNodes.
    ''' </summary>
    Private Sub AddDriveNodes(ByVal pComputerText As String, ByVal pFreeSpaceText As String)
        'Based on the availabe drives of the computer, add all useful drives to the TVs
        '(this will remain/freeze in place while the rest fo the nodes explore acording to what the user selects)

        'First the main computer alias nodes
        Dim newidx As Integer
        Dim dr As IO.DriveInfo
        Dim drives As IO.DriveInfo()
        Dim computerAliasIDX As Integer
        Dim newTVNode As Node

        'sets up headrs on screen
        newTVNode = New Node()
        newTVNode.Text = pComputerText
        ' "Computer" acts as a fixed marker. SelectedFilesOrFolders and tv_BeforeExpand both test
        ' for it, so the header's Name must stay this value.
        newTVNode.Name = "Computer"

        newTVNode.Image = My.Resources.computer
        computerAliasIDX = tv.Nodes.Add(newTVNode)
        drives = System.IO.DriveInfo.GetDrives()
        For Each dr In drives
            If dr.IsReady() Then
                newTVNode = New Node()
                newTVNode.Text = dr.Name
                If dr.AvailableFreeSpace <> 0 And dr.AvailableFreeSpace <> 0 Then
                    ' Free space is converted from bytes to binary gigabytes with two decimals.
                    ' For example, 53,687,091,200 bytes gives "50.00GB free space".
                    newTVNode.Text &= "  (" & FormatNumber(dr.AvailableFreeSpace / 1024 / 1024 / 1024, 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "GB " & pFreeSpaceText & ")"
                End If
                newTVNode.Name = dr.Name

                'get the icon for the drive 
                newTVNode.Image = My.Resources.drive
                If FolderHasChildFoldersOrFiles(dr.Name) Then
                    newTVNode.Nodes.Add(New Node())
                End If
                newidx = tv.Nodes(computerAliasIDX).Nodes.Add(newTVNode)
            End If
        Next
        tv.Nodes(computerAliasIDX).Expand()
        newTVNode.Dispose()
        newTVNode = Nothing
    End Sub

    ''' <summary>
    ''' Folders with content still hold a placeholder or real children, so they expand instead of
    ''' raising the event. The event carries no path; listeners read SelectedFilesOrFolders.
    ''' </summary>
    Private Sub tv_NodeDoubleClick(ByVal sender As Object, ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles tv.NodeDoubleClick
        'Figure out what to do with a double click on a node

        If e.Node.HasChildNodes = False Then
            'File select
            RaiseEvent NodeDoubleClicked()
        End If


    End Sub


    Private Sub tv_AfterNodeSelect(ByVal sender As Object, ByVal e As DevComponents.AdvTree.AdvTreeNodeEventArgs) Handles tv.AfterNodeSelect
    End Sub

    ''' <summary>
    ''' Runs before any node opens. The Computer header is skipped because its drives were added up
    ''' front. Other nodes lose their placeholder and are then filled from disk, and any error
    ''' leaves the node as it is.
    ''' </summary>
    Private Sub tv_BeforeExpand(ByVal sender As Object, ByVal e As DevComponents.AdvTree.AdvTreeNodeCancelEventArgs) Handles tv.BeforeExpand
        'show folders and files below the node selected
        Try
            If e.Node.Name = "Computer" Then
                Exit Sub
            End If

            If e.Node.Nodes.Count > 0 Then
                If e.Node.Nodes(0).Text = "" Then
                    e.Node.Nodes(0).Remove()
                End If
            End If

            ShowFoldersAndFilesForDirectory(e.Node, m_IncludeFiles, False)

        Catch ee As Exception

        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Files are shown by default. Multiselect is off by default, and when it is enabled, nodes can
    ''' only be multi-selected among siblings that share the same parent.
    ''' </summary>
    Private m_IncludeFiles As Boolean = True
    Private m_Multiselect As Boolean = False
    Private m_multiselectRule As eMultiSelectRule = eMultiSelectRule.SameParent
    Dim m_FilterFiles As New List(Of String)
    Dim m_FilterFilesExcluded As New List(Of String)
    ''' <summary>
    ''' Used as a set of full paths already in the tree. Only the keys matter; the values are always
    ''' empty strings.
    ''' </summary>
    Dim myTreeNodes As New Hashtable
    Dim myIcons As New Hashtable
    Dim iconCount As Integer = 0


    Public Sub New()
        MyBase.New()
        ' The message-box system font is set before InitializeComponent, so the designer-created
        ' child controls pick it up.
        Me.Font = SystemFonts.MessageBoxFont 'since the parent dialog does not do this form the win 2003 font style on kids pcs
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub


    ''' <summary>
    ''' SHGFI_ICON asks the shell for an icon handle, and combining it with SHGFI_SMALLICON requests
    ''' the small size.
    ''' </summary>
    Private Const SHGFI_ICON As Integer = &H100
    Private Const SHGFI_SMALLICON As Integer = &H1
    Private Const SHGFI_LARGEICON As Integer = &H0

    ''' <summary>
    ''' Auto picks the Unicode or ANSI entry point to match how SHFILEINFO's strings are marshalled.
    ''' </summary>
    Private Declare Auto Function SHGetFileInfo Lib "shell32.dll" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean


    Private Const MAX_PATH As Integer = 260


    ''' <summary>
    ''' Keeps column 0 filling the width left over after column 1 and a 30-pixel margin. For
    ''' example, a 400-pixel tree with an 80-pixel size column gives column 0 a width of 290. Errors
    ''' are ignored, for example while the columns do not exist yet.
    ''' </summary>
    Private Sub tv_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles tv.Resize
        'suppress any errors this may cause (it is mostly only a visual thing)
        On Error Resume Next
        tv.Columns(0).Width.Absolute = Me.tv.Width - (CInt(tv.Columns(1).Width.Absolute) + 30)

    End Sub

    Private Sub tv_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tv.Click

    End Sub
End Class
