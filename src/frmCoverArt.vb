''' <summary>
''' Shows one cover image in a window sized to fit it exactly, with the image's dimensions added to
''' the title. A click or Escape closes the window. The image is disposed on close only when this
''' form loaded it from a file; an image passed in by the caller stays the caller's.
''' </summary>
Public Class frmCoverArt
    Private m_image As Image
    ''' <summary>
    ''' True only in the file-path constructor, so images passed in by the caller are never disposed
    ''' here.
    ''' </summary>
    Private m_dispose_on_close As Boolean

    Public Sub New(ByVal pic As Image, ByVal owner As Form)
        MyBase.New()
        Me.InitializeComponent()
        Me.Owner = owner
        m_image = pic
        ' Must run after m_image is set, because the bounds are computed from the image size.
        SET_BOUNDS()
    End Sub

    Public Sub New(ByVal pic_file As String, ByVal owner As Form)
        MyBase.New()
        Me.InitializeComponent()
        m_dispose_on_close = True
        Me.Owner = owner
        ' Throws if the file is missing or is not a readable image.
        m_image = Image.FromFile(pic_file)
        SET_BOUNDS()
    End Sub

    Private Sub frmCoverArt_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Releases the image loaded from a file when the window closes.
        If m_dispose_on_close And m_image Is Nothing = False Then
            m_image.Dispose()
            GC.Collect()
        End If
    End Sub

    Private Sub frmCoverArt_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If m_image Is Nothing = False Then Me.Text += " [" & m_image.Width & "x" & m_image.Height & "]"
    End Sub

    Private Sub SET_BOUNDS()
        Dim dw As Integer, dh As Integer

        '* Resize form to new image size (window size may change imediatelly)
        dw = Me.Width - Me.ClientRectangle.Width
        ' dw and dh are the border and title bar sizes; e.g. a 300-wide form with a 284-wide
        ' client area gives dw 16, so a 640-wide image makes the form 656 wide.
        dh = Me.Height - Me.ClientRectangle.Height
        Me.Width = m_image.Width + dw
        Me.Height = m_image.Height + dh
    End Sub

    Private Sub frmCoverArt_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Drawn at the top left at its native size, matching the client area set in SET_BOUNDS.
        If m_image Is Nothing = False Then e.Graphics.DrawImage(m_image, 0, 0, m_image.Width, m_image.Height)
    End Sub

    Private Sub frmCoverArt_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        Me.Close()
    End Sub

    Private Sub frmCoverArt_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                Me.Close()
        End Select
    End Sub
End Class
