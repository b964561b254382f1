<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StatusPanel
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlInit = New System.Windows.Forms.Panel
        Me.llWebsite = New System.Windows.Forms.LinkLabel
        Me.llSupport = New System.Windows.Forms.LinkLabel
        Me.cmdOpenFile = New System.Windows.Forms.Button
        Me.cmdClipboard = New System.Windows.Forms.Button
        Me.cmdOpenFolder = New System.Windows.Forms.Button
        Me.pnlProgress = New System.Windows.Forms.Panel
        Me.cmdAbort = New System.Windows.Forms.Button
        Me.ProgressBar = New System.Windows.Forms.ProgressBar
        Me.pnlInit.SuspendLayout()
        Me.pnlProgress.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlInit
        '
        Me.pnlInit.AllowDrop = True
        Me.pnlInit.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlInit.Controls.Add(Me.llWebsite)
        Me.pnlInit.Controls.Add(Me.llSupport)
        Me.pnlInit.Controls.Add(Me.cmdOpenFile)
        Me.pnlInit.Controls.Add(Me.cmdClipboard)
        Me.pnlInit.Controls.Add(Me.cmdOpenFolder)
        Me.pnlInit.Location = New System.Drawing.Point(8, 8)
        Me.pnlInit.Name = "pnlInit"
        Me.pnlInit.Size = New System.Drawing.Size(520, 352)
        Me.pnlInit.TabIndex = 0
        '
        'llWebsite
        '
        Me.llWebsite.ActiveLinkColor = System.Drawing.SystemColors.ControlDarkDark
        Me.llWebsite.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.llWebsite.DisabledLinkColor = System.Drawing.SystemColors.ControlDarkDark
        Me.llWebsite.LinkBehavior = System.Windows.Forms.LinkBehavior.NeverUnderline
        Me.llWebsite.LinkColor = System.Drawing.SystemColors.ControlDarkDark
        Me.llWebsite.Location = New System.Drawing.Point(0, 336)
        Me.llWebsite.Name = "llWebsite"
        Me.llWebsite.Size = New System.Drawing.Size(104, 16)
        Me.llWebsite.TabIndex = 4
        Me.llWebsite.TabStop = True
        Me.llWebsite.Text = "Visit SelneVel"
        Me.llWebsite.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.llWebsite.VisitedLinkColor = System.Drawing.SystemColors.ControlDarkDark
        '
        'llSupport
        '
        Me.llSupport.ActiveLinkColor = System.Drawing.SystemColors.ControlDarkDark
        Me.llSupport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.llSupport.DisabledLinkColor = System.Drawing.SystemColors.ControlDarkDark
        Me.llSupport.LinkBehavior = System.Windows.Forms.LinkBehavior.NeverUnderline
        Me.llSupport.LinkColor = System.Drawing.SystemColors.ControlDarkDark
        Me.llSupport.Location = New System.Drawing.Point(408, 336)
        Me.llSupport.Name = "llSupport"
        Me.llSupport.Size = New System.Drawing.Size(104, 16)
        Me.llSupport.TabIndex = 3
        Me.llSupport.TabStop = True
        Me.llSupport.Text = "Any Troubles?"
        Me.llSupport.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.llSupport.VisitedLinkColor = System.Drawing.SystemColors.ControlDarkDark
        '
        'cmdOpenFile
        '
        Me.cmdOpenFile.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdOpenFile.Location = New System.Drawing.Point(181, 98)
        Me.cmdOpenFile.Name = "cmdOpenFile"
        Me.cmdOpenFile.Size = New System.Drawing.Size(158, 42)
        Me.cmdOpenFile.TabIndex = 0
        Me.cmdOpenFile.Text = "Open File"
        Me.cmdOpenFile.UseVisualStyleBackColor = True
        '
        'cmdClipboard
        '
        Me.cmdClipboard.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdClipboard.Location = New System.Drawing.Point(181, 212)
        Me.cmdClipboard.Name = "cmdClipboard"
        Me.cmdClipboard.Size = New System.Drawing.Size(158, 42)
        Me.cmdClipboard.TabIndex = 2
        Me.cmdClipboard.Text = "Paste"
        Me.cmdClipboard.UseVisualStyleBackColor = True
        '
        'cmdOpenFolder
        '
        Me.cmdOpenFolder.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdOpenFolder.Location = New System.Drawing.Point(181, 156)
        Me.cmdOpenFolder.Name = "cmdOpenFolder"
        Me.cmdOpenFolder.Size = New System.Drawing.Size(158, 42)
        Me.cmdOpenFolder.TabIndex = 1
        Me.cmdOpenFolder.Text = "Open Folder"
        Me.cmdOpenFolder.UseVisualStyleBackColor = True
        '
        'pnlProgress
        '
        Me.pnlProgress.AllowDrop = True
        Me.pnlProgress.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlProgress.Controls.Add(Me.cmdAbort)
        Me.pnlProgress.Controls.Add(Me.ProgressBar)
        Me.pnlProgress.Location = New System.Drawing.Point(8, 8)
        Me.pnlProgress.Name = "pnlProgress"
        Me.pnlProgress.Size = New System.Drawing.Size(520, 352)
        Me.pnlProgress.TabIndex = 1
        '
        'cmdAbort
        '
        Me.cmdAbort.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdAbort.Location = New System.Drawing.Point(401, 165)
        Me.cmdAbort.Name = "cmdAbort"
        Me.cmdAbort.Size = New System.Drawing.Size(27, 27)
        Me.cmdAbort.TabIndex = 1
        Me.cmdAbort.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdAbort.UseVisualStyleBackColor = True
        '
        'ProgressBar
        '
        Me.ProgressBar.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ProgressBar.Location = New System.Drawing.Point(92, 165)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(301, 27)
        Me.ProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ProgressBar.TabIndex = 0
        '
        'StatusPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.Controls.Add(Me.pnlProgress)
        Me.Controls.Add(Me.pnlInit)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "StatusPanel"
        Me.Size = New System.Drawing.Size(534, 370)
        Me.pnlInit.ResumeLayout(False)
        Me.pnlProgress.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlInit As System.Windows.Forms.Panel
    Friend WithEvents pnlProgress As System.Windows.Forms.Panel
    Friend WithEvents cmdOpenFile As System.Windows.Forms.Button
    Friend WithEvents cmdAbort As System.Windows.Forms.Button
    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents cmdClipboard As System.Windows.Forms.Button
    Friend WithEvents cmdOpenFolder As System.Windows.Forms.Button
    Friend WithEvents llSupport As System.Windows.Forms.LinkLabel
    Friend WithEvents llWebsite As System.Windows.Forms.LinkLabel

End Class
