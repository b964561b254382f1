' Fills the About dialog's labels and opens the two credit links. The build date shown is the
' executable's last write time, and the window is minimized before a link opens whenever it is
' top-most.
Imports System.IO

Public Class frmAbout
    ''' <summary>
    ''' Loaded once when the form is created; it can be Nothing, which the paint handler checks.
    ''' </summary>
    Private m_Icon As Icon = GetResourceIcon("app.ico", New Size(48, 48))

    Private Sub frmAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        lblName.Text = "AudioGuru"
        lblVersion.Text = "Version 1.0.2"
        ' Uses the executable file's last write time, not a value stored in the build.
        lblCompiled.Text = "Compiled on " & Format(File.GetLastWriteTime(Application.ExecutablePath), "MMM dd, yyyy")
    End Sub

    Private Sub llFamFam_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llFamFam.LinkClicked
        ' A top-most window would otherwise stay above the page being opened.
        MinimizeMeIfTopMost()
        GotoURL("http://tango.freedesktop.org/Tango_Desktop_Project")
    End Sub

    Private Sub llSelneVel_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llSelneVel.LinkClicked
        MinimizeMeIfTopMost()
        GotoURL("http://www.selnevel.net.ms/")
    End Sub

    ''' <summary>
    ''' Draws the icon at its own size inside the label's clip rectangle.
    ''' </summary>
    Private Sub lblIcon_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblIcon.Paint
        If m_Icon Is Nothing = False Then
            e.Graphics.DrawIconUnstretched(m_Icon, e.ClipRectangle)
        End If
    End Sub

    Private Sub MinimizeMeIfTopMost()
        If Me.TopMost = True Then Me.WindowState = FormWindowState.Minimized
    End Sub
End Class
