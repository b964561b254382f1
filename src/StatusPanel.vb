' A user control shown over the main form as a status overlay: a start page with open and paste
' buttons, or a progress page with a marquee bar and an abort button. Every button click is
' forwarded to a method on the frmMain given to the constructor. Each page method reports status
' text to that form before showing the panel. The Load handler builds the shared icon list before
' configuring the buttons.
Imports System.IO

Public Class StatusPanel

#Region " Declarations "

#End Region

#Region " Constructor/Destructor "

    ''' <summary>
    ''' Double buffering and redraw on resize keep the painted border right whenever the panel
    ''' changes size.
    ''' </summary>
    Sub New(ByVal frm As frmMain)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint _
            Or ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)

        m_frmMain = frm

    End Sub

#End Region

#Region " Private Methods "

    Private m_frmMain As frmMain
    Private m_ImageList As ImageList

    Private Sub StatusPanel_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Created first because ConfigureButton assigns this list to each button.
        m_ImageList = New ImageList


        m_ImageList.ColorDepth = ColorDepth.Depth32Bit

        m_ImageList.ImageSize = New Size(16, 16)


        With m_ImageList.Images

            ' These keys are the imageKey values passed to ConfigureButton below.
            .Add("open_file", GetResourceImage("open_file.png"))


            .Add("open_folder", GetResourceImage("open_folder.png"))


            .Add("paste", GetResourceImage("paste.png"))


            .Add("stop", GetResourceImage("stop.png"))


        End With


        Me.ConfigureButton(cmdOpenFile, "Open File", "open_file", 16)


        Me.ConfigureButton(cmdOpenFolder, "Open Folder", "open_folder", 16)


        Me.ConfigureButton(cmdClipboard, "Paste from Clipboard", "paste", 16)


        ' The abort button shows only its icon, so it has no text and a left padding of 2 rather
        ' than 16.
        Me.ConfigureButton(cmdAbort, "", "stop", 2)

    End Sub

    Private Sub ConfigureButton(ByRef b As Button, ByVal text As String, _
     ByVal imageKey As String, _
     ByVal padding As Integer)

        b.Text = text


        b.ImageList = m_ImageList


        b.ImageKey = imageKey


        b.ImageAlign = ContentAlignment.MiddleLeft


        ' Only the left inset varies; the 1 pixel on top applies to all four buttons.
        b.Padding = New Padding(padding, 1, 0, 0)


        b.TextImageRelation = TextImageRelation.ImageBeforeText


        b.TextAlign = ContentAlignment.MiddleCenter
    End Sub


    ''' <summary>
    ''' The border uses width and height minus one because a pen rectangle spans one pixel past its
    ''' size, which would put the right and bottom edges outside the client area.
    ''' </summary>
    Private Sub StatusPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        ' Clear background.
        e.Graphics.FillRectangle(SystemBrushes.Window, Me.ClientRectangle)

        ' Draw outer rectangle.
        e.Graphics.DrawRectangle(SystemPens.ControlDark, 0, 0, Me.ClientRectangle.Width - 1, Me.ClientRectangle.Height - 1)

    End Sub

#End Region

#Region " Friend Methods "

    Public Sub ShowInitialPage()

        m_frmMain.SetStatusBarText("No file loaded.", "", "")

        ' Each page method leaves one child panel visible and then shows the control itself
        ' through ShowMe.
        pnlInit.BringToFront()
        pnlProgress.Visible = False
        pnlInit.Visible = True
        ShowMe()


    End Sub

    Public Sub ShowProgressPage()

        m_frmMain.SetStatusBarText("Busy...", "", "")

        pnlProgress.BringToFront()
        pnlInit.Visible = False
        pnlProgress.Visible = True
        ShowMe()

    End Sub

    Public Sub AbortAnalysis()
        m_frmMain.tbAbortAnalysis()
    End Sub

    ''' <summary>
    ''' Marquee animates without a value; HideMe switches back to Blocks when the panel is hidden.
    ''' </summary>
    Private Sub ShowMe()

        ProgressBar.Style = ProgressBarStyle.Marquee

        Me.Visible = True
        Me.BringToFront()

    End Sub

    Public Sub HideMe()

        ProgressBar.Style = ProgressBarStyle.Blocks

        Me.Visible = False
        Me.SendToBack()

    End Sub

#End Region
    Private Sub cmdOpenFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpenFile.Click

        m_frmMain.tbOpenFile()

    End Sub

    Private Sub cmdAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAbort.Click
        AbortAnalysis()
    End Sub

    Private Sub cmdOpenFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpenFolder.Click
        m_frmMain.tbOpenFolder()
    End Sub

    Private Sub cmdClipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClipboard.Click
        m_frmMain.tbClipboard()
    End Sub

    Private Sub llWebsite_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llWebsite.LinkClicked
        GotoURL("http://www.selnevel.example/")
    End Sub

    Private Sub llSupport_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llSupport.LinkClicked
        GotoURL("http://forum.selnevel.example/index.php")
    End Sub
End Class
