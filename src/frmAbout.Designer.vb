<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAbout
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.Label1 = New System.Windows.Forms.Label
        Me.llFamFam = New System.Windows.Forms.LinkLabel
        Me.llSelneVel = New System.Windows.Forms.LinkLabel
        Me.lblCompiled = New System.Windows.Forms.Label
        Me.lblVersion = New System.Windows.Forms.Label
        Me.lblName = New System.Windows.Forms.Label
        Me.cmdClose = New System.Windows.Forms.Button
        Me.lblIcon = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(24, 120)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(216, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Copyright © 2007 Zalreria Solnelor"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'llFamFam
        '
        Me.llFamFam.ActiveLinkColor = System.Drawing.Color.Blue
        Me.llFamFam.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.llFamFam.LinkArea = New System.Windows.Forms.LinkArea(13, 25)
        Me.llFamFam.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.llFamFam.LinkColor = System.Drawing.Color.Blue
        Me.llFamFam.Location = New System.Drawing.Point(24, 144)
        Me.llFamFam.Name = "llFamFam"
        Me.llFamFam.Size = New System.Drawing.Size(225, 16)
        Me.llFamFam.TabIndex = 10
        Me.llFamFam.TabStop = True
        Me.llFamFam.Text = "Icons by the Tango Desktop Project"
        Me.llFamFam.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.llFamFam.UseCompatibleTextRendering = True
        Me.llFamFam.VisitedLinkColor = System.Drawing.Color.Blue
        '
        'llSelneVel
        '
        Me.llSelneVel.ActiveLinkColor = System.Drawing.Color.Blue
        Me.llSelneVel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.llSelneVel.LinkArea = New System.Windows.Forms.LinkArea(9, 30)
        Me.llSelneVel.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.llSelneVel.LinkColor = System.Drawing.Color.Blue
        Me.llSelneVel.Location = New System.Drawing.Point(24, 168)
        Me.llSelneVel.Name = "llSelneVel"
        Me.llSelneVel.Size = New System.Drawing.Size(225, 16)
        Me.llSelneVel.TabIndex = 11
        Me.llSelneVel.TabStop = True
        Me.llSelneVel.Text = "Website: http://www.selnevel.net.ms/"
        Me.llSelneVel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.llSelneVel.UseCompatibleTextRendering = True
        Me.llSelneVel.UseMnemonic = False
        Me.llSelneVel.VisitedLinkColor = System.Drawing.Color.Blue
        '
        'lblCompiled
        '
        Me.lblCompiled.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCompiled.Location = New System.Drawing.Point(88, 80)
        Me.lblCompiled.Name = "lblCompiled"
        Me.lblCompiled.Size = New System.Drawing.Size(168, 16)
        Me.lblCompiled.TabIndex = 13
        Me.lblCompiled.Text = "Compiled on xxx"
        '
        'lblVersion
        '
        Me.lblVersion.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersion.Location = New System.Drawing.Point(88, 52)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(168, 16)
        Me.lblVersion.TabIndex = 14
        Me.lblVersion.Text = "Version 1.0"
        '
        'lblName
        '
        Me.lblName.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.Location = New System.Drawing.Point(88, 24)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(168, 24)
        Me.lblName.TabIndex = 15
        Me.lblName.Text = "AudioGuru"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdClose.Location = New System.Drawing.Point(99, 203)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(75, 23)
        Me.cmdClose.TabIndex = 16
        Me.cmdClose.Text = "Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'lblIcon
        '
        Me.lblIcon.Location = New System.Drawing.Point(32, 24)
        Me.lblIcon.Name = "lblIcon"
        Me.lblIcon.Size = New System.Drawing.Size(48, 48)
        Me.lblIcon.TabIndex = 17
        '
        'frmAbout
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(272, 241)
        Me.Controls.Add(Me.lblIcon)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.lblCompiled)
        Me.Controls.Add(Me.llSelneVel)
        Me.Controls.Add(Me.llFamFam)
        Me.Controls.Add(Me.Label1)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAbout"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents llFamFam As System.Windows.Forms.LinkLabel
    Friend WithEvents llSelneVel As System.Windows.Forms.LinkLabel
    Friend WithEvents lblCompiled As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents lblIcon As System.Windows.Forms.Label
End Class
