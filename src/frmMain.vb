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
    ''' files or folders.
    ''' </summary>
    Public Sub tbClipboard()
        Dim paths As New List(Of String)
        If Clipboard.ContainsFileDropList Then
            For Each p As String In Clipboard.GetFileDropList
                paths.Add(p)
            Next
        ElseIf Clipboard.ContainsText Then
            For Each line As String In Clipboard.GetText.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                line = line.Trim.Trim(""""c)
                If File.Exists(line) Or Directory.Exists(line) Then paths.Add(line)
            Next
        End If
        If paths.Count = 0 Then
            SetStatusBarText("The clipboard holds no files or folders.", "", "")
        Else
            TakeIn(paths)
        End If
    End Sub

    Public Sub tbAbortAnalysis()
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

#Region " File list "

    Private Sub lstFiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstFiles.SelectedIndexChanged
        tsbProperties.Enabled = lstFiles.SelectedIndex >= 0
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
