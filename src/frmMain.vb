Imports System.IO

''' <summary>
''' The main window: a toolbar, the list of files taken in, the result area where the status
''' panel shows its pages, and a status bar of three text panels.
''' </summary>
Public Class frmMain

#Region " Declarations "

    ''' <summary>
    ''' The extensions FileAnalyzer handles, without the dot.
    ''' </summary>
    Public Shared ReadOnly AudioExtensions() As String = {"aac", "mp4", "m4a", "aif", "aiff", "ofr", "asf", "wma", "wmv", _
        "mp3", "mp2", "mp1", "ape", "flac", "fla", "mpc", "ogg", "spx", "tta", "wv", "wvc", "wav", "wave"}

    Friend m_StatusPanel As StatusPanel
    Friend m_Analyzer As FileAnalyzer
    ''' <summary>
    ''' Set under its own lock when the window goes; the analyser's events then no longer reach it.
    ''' </summary>
    Private m_Closed As Boolean
    Private ReadOnly m_ClosedLock As New Object
    ''' <summary>
    ''' The stream shown; it stays open until the next result replaces it.
    ''' </summary>
    Private m_Stream As GenericStream

#End Region

#Region " Form "

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        tsbOpenFile.Image = GetResourceImage("open_file.png")
        tsbOpenFolder.Image = GetResourceImage("open_folder.png")
        tsbPaste.Image = GetResourceImage("paste.png")
        tsbAbort.Image = GetResourceImage("stop.png")

        m_StatusPanel = New StatusPanel(Me)
        m_StatusPanel.Dock = DockStyle.Fill
        scMain.Panel2.Controls.Add(m_StatusPanel)
        m_StatusPanel.ShowInitialPage()

        StartUpdateCheck(True)
    End Sub

    Public Sub SetStatusBarText(ByVal text1 As String, ByVal text2 As String, ByVal text3 As String)
        tsslText1.Text = text1
        tsslText2.Text = text2
        tsslText3.Text = text3
    End Sub

#End Region

#Region " Toolbar "

    Private Sub tsbOpenFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbOpenFile.Click
        tbOpenFile()
    End Sub

    Private Sub tsbOpenFolder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbOpenFolder.Click
        tbOpenFolder()
    End Sub

    Private Sub tsbPaste_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbPaste.Click
        tbClipboard()
    End Sub

    Private Sub tsbAbort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbAbort.Click
        tbAbortAnalysis()
    End Sub

    Private Sub tsbAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbAbout.Click
        Using frm As New frmAbout
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub tsbProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbProperties.Click
        Call New FilePropertiesDialog().Show(CStr(lstFiles.SelectedItem))
    End Sub

    Private Sub tsbCheckUpdates_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbCheckUpdates.Click
        StartUpdateCheck(False)
    End Sub

    Public Sub tbOpenFile()
        Using dlg As New OpenFileDialog
            dlg.Multiselect = True
            dlg.Filter = "Audio files|*." & String.Join(";*.", AudioExtensions) & "|All files|*.*"
            If dlg.ShowDialog(Me) = DialogResult.OK Then TakeIn(dlg.FileNames)
        End Using
    End Sub

    Public Sub tbOpenFolder()
        Using dlg As New FolderBrowserDialog
            If dlg.ShowDialog(Me) = DialogResult.OK Then TakeIn(New String() {dlg.SelectedPath})
        End Using
    End Sub

    ''' <summary>
    ''' Takes the files copied in a file manager, else the clipboard's text lines that name existing
    ''' files or folders, as paths or as file:// URIs.
    ''' </summary>
    Public Sub tbClipboard()
        Dim paths As New List(Of String)
        ' Under Mono another program's clipboard can claim a file drop list that then reads as Nothing.
        Dim drop As Specialized.StringCollection = If(Clipboard.ContainsFileDropList, Clipboard.GetFileDropList, Nothing)
        If drop IsNot Nothing AndAlso drop.Count > 0 Then
            For Each p As String In drop
                paths.Add(p)
            Next
        ElseIf Clipboard.ContainsText Then
            For Each line As String In Clipboard.GetText.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                line = line.Trim.Trim(""""c)
                Dim uri As Uri = Nothing
                If line.StartsWith("file:", StringComparison.OrdinalIgnoreCase) AndAlso Uri.TryCreate(line, UriKind.Absolute, uri) Then line = uri.LocalPath
                If File.Exists(line) Or Directory.Exists(line) Then paths.Add(line)
            Next
        End If
        If paths.Count = 0 Then
            SetStatusBarText("The clipboard holds no files or folders.", "", "")
        Else
            TakeIn(paths)
        End If
    End Sub

    ''' <summary>
    ''' Stops the running analysis and returns to the start page.
    ''' </summary>
    Public Sub tbAbortAnalysis()
        If m_Analyzer Is Nothing Then Exit Sub
        m_Analyzer.Stop()
        m_Analyzer = Nothing
        tsbAbort.Enabled = False
        m_StatusPanel.ShowInitialPage()
        SetStatusBarText("Analysis aborted.", "", "")
    End Sub

#End Region

#Region " Check for Updates "

    ''' <summary>
    ''' A silent check reports only a newer version.
    ''' </summary>
    Private Sub StartUpdateCheck(ByVal silent As Boolean)
        Dim check As New CheckForUpdates(silent)
        AddHandler check.TaskCompleted, AddressOf UpdateCheck_TaskCompleted
        ' A check still waiting for the server does not keep the program open.
        check.Thread.IsBackground = True
        check.Start()
    End Sub

    ''' <summary>
    ''' Raised on the worker thread, so the report is shown on the window's thread.
    ''' </summary>
    Private Sub UpdateCheck_TaskCompleted(ByVal sender As Object, ByVal curr_version As String, ByVal release_date As String, ByVal release_info As String, ByVal err_msg As String, ByVal silent As Boolean)
        Dim report As String = UpdateReport(curr_version, release_date, release_info, err_msg, silent)
        If report IsNot Nothing AndAlso IsHandleCreated AndAlso Not IsDisposed Then
            BeginInvoke(New Action(Sub() MessageBox.Show(Me, report, "Check for Updates", MessageBoxButtons.OK, MessageBoxIcon.Information)))
        End If
    End Sub

    ''' <summary>
    ''' What a finished check reports: the error, a newer version with its date and info, or that
    ''' this version is the latest; Nothing when a silent check has no newer version to report.
    ''' </summary>
    Friend Function UpdateReport(ByVal curr_version As String, ByVal release_date As String, ByVal release_info As String, ByVal err_msg As String, ByVal silent As Boolean) As String
        Dim latest As Version = Nothing
        If err_msg <> "" Then
            If silent Then Return Nothing
            Return "Unable to check for updates: " & err_msg
        ElseIf Version.TryParse(curr_version, latest) AndAlso latest > GetType(frmMain).Assembly.GetName().Version Then
            Return "AudioGuru " & curr_version & " is available (released " & release_date & ")." & vbCrLf & vbCrLf & release_info
        ElseIf silent Then
            Return Nothing
        End If
        Return "You are using the latest version of AudioGuru."
    End Function

#End Region

#Region " Analysis "

    ''' <summary>
    ''' Starts analysing file on the analyser's thread; a running analysis is stopped first.
    ''' </summary>
    Friend Sub Analyze(ByVal file As String)
        If m_Analyzer IsNot Nothing Then m_Analyzer.Stop()
        m_Analyzer = New FileAnalyzer(file)
        AddHandler m_Analyzer.TaskStarted, AddressOf Analyzer_TaskStarted
        AddHandler m_Analyzer.TaskCompleted, AddressOf Analyzer_TaskCompleted
        m_Analyzer.Thread.IsBackground = True
        m_Analyzer.Start()
    End Sub

    ''' <summary>
    ''' Raised on the analyser's thread, so the page is switched on the window's thread.
    ''' </summary>
    Private Sub Analyzer_TaskStarted(ByVal sender As Object, ByVal e As String)
        PostToWindow(New Action(Sub()
                                    If sender IsNot m_Analyzer Then Exit Sub
                                    m_StatusPanel.ShowProgressPage()
                                    tsbAbort.Enabled = True
                                End Sub))
    End Sub

    Private Sub Analyzer_TaskCompleted(ByVal sender As Object, ByVal e As String, ByRef e2 As GenericStream)
        Dim stream As GenericStream = e2
        PostToWindow(New Action(Sub() ShowResult(sender, e, stream)))
    End Sub

    ''' <summary>
    ''' Hands an analyser's event on to the window's thread, unless the window has gone.
    ''' </summary>
    Private Sub PostToWindow(ByVal action As Action)
        SyncLock m_ClosedLock
            If Not m_Closed Then BeginInvoke(action)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called when the window goes (closed or disposed): the running analysis is stopped, as
    ''' Abort does, and later events of the analyser are dropped.
    ''' </summary>
    Private Sub StopAnalysisOnClose()
        SyncLock m_ClosedLock
            m_Closed = True
        End SyncLock
        If m_Analyzer IsNot Nothing Then m_Analyzer.Stop()
        m_Analyzer = Nothing
    End Sub

    ''' <summary>
    ''' Shows what the analyser found; a result of an analysis that was stopped or replaced is
    ''' dropped.
    ''' </summary>
    Private Sub ShowResult(ByVal analyzer As Object, ByVal file As String, ByVal stream As GenericStream)
        If analyzer IsNot m_Analyzer Then
            If stream IsNot Nothing Then stream.Free()
            Exit Sub
        End If
        m_Analyzer = Nothing
        tsbAbort.Enabled = False

        If stream Is Nothing Then
            m_StatusPanel.ShowInitialPage()
            SetStatusBarText(Path.GetFileName(file) & ": this file type is not supported.", "", "")
            Exit Sub
        End If

        ' Some getters read the file again, so the previous stream is freed only now.
        If m_Stream IsNot Nothing Then m_Stream.Free()
        m_Stream = stream
        ShowStream(stream)
        m_StatusPanel.HideMe()
        SetStatusBarText(Path.GetFileName(file), stream.Logger.GetErrors & " errors, " & stream.Logger.GetWarnings & " warnings", _
                         "Parsed in " & CalculateTimeSpan2(stream.GetParsingTime))
    End Sub

    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If m_Stream IsNot Nothing Then m_Stream.Free()
    End Sub

#End Region

#Region " Result view "

    ''' <summary>
    ''' Fills the tree with the summary, the tags, the stream's own structure and the log.
    ''' </summary>
    Private Sub ShowStream(ByVal stream As GenericStream)
        tvResult.BeginUpdate()
        tvResult.Nodes.Clear()

        AddMembers(tvResult.Nodes.Add("Summary").Nodes, stream.StreamInfoSummary)

        Dim tags As TreeNode = tvResult.Nodes.Add("Tags")
        For Each tag As GenericTag In stream.Tags
            AddMembers(tags.Nodes.Add(tag.TagNameFromTagType).Nodes, tag)
        Next

        AddMembers(tvResult.Nodes.Add("Structure (" & stream.GetType.Name & ")").Nodes, stream)

        Dim log As TreeNode = tvResult.Nodes.Add("Log")
        For Each item As LogItem In stream.Logger
            log.Nodes.Add(("[" & item.Type.ToString & "] " & item.Title & " " & item.Message).Replace("  ", " "))
        Next

        For Each node As TreeNode In tvResult.Nodes
            node.Expand()
        Next
        tvResult.EndUpdate()
    End Sub

    ''' <summary>
    ''' Adds a node for each item of a list, each field of a structure or each public property of
    ''' an object; a getter that throws shows its message.
    ''' </summary>
    Private Sub AddMembers(ByVal nodes As TreeNodeCollection, ByVal value As Object)
        If TypeOf value Is IEnumerable Then
            Dim i As Integer
            For Each item As Object In CType(value, IEnumerable)
                AddValue(nodes, "[" & i & "]", item)
                i += 1
            Next
        ElseIf value.GetType.IsValueType Then
            For Each field As Reflection.FieldInfo In value.GetType.GetFields()
                AddValue(nodes, field.Name, field.GetValue(value))
            Next
        Else
            For Each prop As Reflection.PropertyInfo In value.GetType.GetProperties()
                If Not prop.CanRead OrElse prop.GetIndexParameters.Length > 0 Then Continue For
                ' Only a WM/Picture value is read as a picture.
                If TypeOf value Is ASFGenericDescriptor AndAlso {"GetWMPictureRaw", "GetPicInfo"}.Contains(prop.Name) AndAlso CType(value, ASFGenericDescriptor).Name <> "WM/Picture" Then Continue For
                Try
                    AddValue(nodes, prop.Name, prop.GetValue(value, Nothing))
                Catch ex As Reflection.TargetInvocationException
                    nodes.Add(prop.Name & ": " & ex.InnerException.Message)
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Simple values show as text. Objects of the program's own classes, structures and lists
    ''' get their members when their node is opened; byte arrays keep their bytes for the cover
    ''' view.
    ''' </summary>
    Private Sub AddValue(ByVal nodes As TreeNodeCollection, ByVal name As String, ByVal value As Object)
        Dim node As TreeNode
        If value Is Nothing Then
            node = nodes.Add(name & ": <Nothing>")
        ElseIf TypeOf value Is Byte() Then
            node = nodes.Add(name & ": <" & CType(value, Byte()).Length & " bytes>")
        ElseIf TypeOf value Is String OrElse value.GetType.IsPrimitive OrElse value.GetType.IsEnum OrElse TypeOf value Is Date Then
            node = nodes.Add(name & ": " & CStr(If(TypeOf value Is String, value, value.ToString)).Replace(vbCrLf, " / "))
        Else
            node = nodes.Add(name & ": " & Describe(value))
            node.Nodes.Add(String.Empty)
        End If
        node.Tag = value
    End Sub

    ''' <summary>
    ''' A list reads as its count, a tag item, frame, field or atom as its name and value, any
    ''' other object as its type.
    ''' </summary>
    Private Shared Function Describe(ByVal value As Object) As String
        If TypeOf value Is ICollection Then Return "(" & CType(value, ICollection).Count & ")"
        Dim t As Type = value.GetType
        Dim key As Reflection.PropertyInfo = {"Key", "FrameID", "Name", "AtomID"}.Select(Function(n) t.GetProperty(n)).FirstOrDefault(Function(p) p IsNot Nothing)
        Dim text As Reflection.PropertyInfo = {"ValueToString", "FrameDataToString", "DataToString"}.Select(Function(n) t.GetProperty(n)).FirstOrDefault(Function(p) p IsNot Nothing)
        If key Is Nothing OrElse text Is Nothing Then Return t.Name
        Try
            Return key.GetValue(value, Nothing) & " = " & text.GetValue(value, Nothing)
        Catch ex As Reflection.TargetInvocationException
            Return t.Name
        End Try
    End Function

    Private Sub tvResult_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvResult.BeforeExpand
        ' The empty child marks members not read yet.
        If e.Node.Tag IsNot Nothing AndAlso e.Node.Nodes.Count = 1 AndAlso e.Node.Nodes(0).Text = String.Empty Then
            e.Node.Nodes.Clear()
            AddMembers(e.Node.Nodes, e.Node.Tag)
        End If
    End Sub

    Private Sub tvResult_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvResult.NodeMouseDoubleClick
        Dim frm As frmCoverArt = OpenPicture(e.Node)
        If frm IsNot Nothing Then frm.Show()
    End Sub

    ''' <summary>
    ''' The cover view of a node that holds picture bytes; Nothing for other nodes and for bytes
    ''' that are no image.
    ''' </summary>
    Friend Function OpenPicture(ByVal node As TreeNode) As frmCoverArt
        If Not TypeOf node.Tag Is Byte() Then Return Nothing
        Dim bmp As Bitmap = BinaryReaderEx.ExtractImage(CType(node.Tag, Byte()))
        If bmp Is Nothing Then Return Nothing
        Return New frmCoverArt(bmp, Me)
    End Function

#End Region

#Region " File list "

    Private Sub lstFiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstFiles.SelectedIndexChanged
        tsbProperties.Enabled = lstFiles.SelectedIndex >= 0
        If lstFiles.SelectedIndex >= 0 Then Analyze(CStr(lstFiles.SelectedItem))
    End Sub

    ''' <summary>
    ''' Adds the files, and each folder's audio files, to the list and selects the first one added.
    ''' When none is found the status bar says so and the list stays as it was.
    ''' </summary>
    Public Sub TakeIn(ByVal paths As IEnumerable(Of String))
        Dim files As New List(Of String)
        For Each p As String In paths
            If Directory.Exists(p) Then
                For Each f As String In Directory.GetFiles(p)
                    If Array.IndexOf(AudioExtensions, Path.GetExtension(f).TrimStart("."c).ToLower) >= 0 Then files.Add(f)
                Next
            ElseIf File.Exists(p) Then
                files.Add(p)
            End If
        Next
        If files.Count = 0 Then
            SetStatusBarText("No audio files found.", "", "")
            Return
        End If
        Dim first As Integer = lstFiles.Items.Count
        lstFiles.Items.AddRange(files.ToArray)
        lstFiles.SelectedIndex = first
    End Sub

#End Region

End Class
