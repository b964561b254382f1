<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then StopAnalysisOnClose()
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
        Me.tsMain = New System.Windows.Forms.ToolStrip
        Me.tsbOpenFile = New System.Windows.Forms.ToolStripButton
        Me.tsbOpenFolder = New System.Windows.Forms.ToolStripButton
        Me.tsbPaste = New System.Windows.Forms.ToolStripButton
        Me.tsbAbort = New System.Windows.Forms.ToolStripButton
        Me.tsbProperties = New System.Windows.Forms.ToolStripButton
        Me.tsbCheckUpdates = New System.Windows.Forms.ToolStripButton
        Me.tsbAbout = New System.Windows.Forms.ToolStripButton
        Me.scMain = New System.Windows.Forms.SplitContainer
        Me.lstFiles = New System.Windows.Forms.ListBox
        Me.tvResult = New System.Windows.Forms.TreeView
        Me.ssMain = New System.Windows.Forms.StatusStrip
        Me.tsslText1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.tsslText2 = New System.Windows.Forms.ToolStripStatusLabel
        Me.tsslText3 = New System.Windows.Forms.ToolStripStatusLabel
        Me.tsMain.SuspendLayout()
        Me.scMain.Panel1.SuspendLayout()
        Me.scMain.Panel2.SuspendLayout()
        Me.scMain.SuspendLayout()
        Me.ssMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsMain
        '
        Me.tsMain.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbOpenFile, Me.tsbOpenFolder, Me.tsbPaste, Me.tsbAbort, Me.tsbProperties, Me.tsbAbout, Me.tsbCheckUpdates})
        Me.tsMain.Location = New System.Drawing.Point(0, 0)
        Me.tsMain.Name = "tsMain"
        Me.tsMain.Size = New System.Drawing.Size(784, 25)
        Me.tsMain.TabIndex = 0
        '
        'tsbOpenFile
        '
        Me.tsbOpenFile.Name = "tsbOpenFile"
        Me.tsbOpenFile.Text = "Open File"
        Me.tsbOpenFile.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'tsbOpenFolder
        '
        Me.tsbOpenFolder.Name = "tsbOpenFolder"
        Me.tsbOpenFolder.Text = "Open Folder"
        Me.tsbOpenFolder.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'tsbPaste
        '
        Me.tsbPaste.Name = "tsbPaste"
        Me.tsbPaste.Text = "Paste"
        Me.tsbPaste.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'tsbAbort
        '
        Me.tsbAbort.Enabled = False
        Me.tsbAbort.Name = "tsbAbort"
        Me.tsbAbort.Text = "Abort"
        Me.tsbAbort.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'tsbProperties
        '
        Me.tsbProperties.Enabled = False
        Me.tsbProperties.Name = "tsbProperties"
        Me.tsbProperties.Text = "Properties"
        '
        'tsbCheckUpdates
        '
        Me.tsbCheckUpdates.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tsbCheckUpdates.Name = "tsbCheckUpdates"
        Me.tsbCheckUpdates.Text = "Check for Updates"
        '
        'tsbAbout
        '
        Me.tsbAbout.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tsbAbout.Name = "tsbAbout"
        Me.tsbAbout.Text = "About"
        '
        'scMain
        '
        Me.scMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scMain.Location = New System.Drawing.Point(0, 25)
        Me.scMain.Name = "scMain"
        '
        'scMain.Panel1
        '
        Me.scMain.Panel1.Controls.Add(Me.lstFiles)
        '
        'scMain.Panel2
        '
        Me.scMain.Panel2.Controls.Add(Me.tvResult)
        Me.scMain.Size = New System.Drawing.Size(784, 515)
        Me.scMain.SplitterDistance = 240
        Me.scMain.TabIndex = 1
        '
        'lstFiles
        '
        Me.lstFiles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstFiles.HorizontalScrollbar = True
        Me.lstFiles.IntegralHeight = False
        Me.lstFiles.Location = New System.Drawing.Point(0, 0)
        Me.lstFiles.Name = "lstFiles"
        Me.lstFiles.Size = New System.Drawing.Size(240, 515)
        Me.lstFiles.TabIndex = 0
        '
        'tvResult
        '
        Me.tvResult.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvResult.Location = New System.Drawing.Point(0, 0)
        Me.tvResult.Name = "tvResult"
        Me.tvResult.Size = New System.Drawing.Size(540, 515)
        Me.tvResult.TabIndex = 0
        '
        'ssMain
        '
        Me.ssMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslText1, Me.tsslText2, Me.tsslText3})
        Me.ssMain.Location = New System.Drawing.Point(0, 540)
        Me.ssMain.Name = "ssMain"
        Me.ssMain.Size = New System.Drawing.Size(784, 22)
        Me.ssMain.TabIndex = 2
        '
        'tsslText1
        '
        Me.tsslText1.Name = "tsslText1"
        Me.tsslText1.Spring = True
        Me.tsslText1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tsslText2
        '
        Me.tsslText2.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.tsslText2.Name = "tsslText2"
        '
        'tsslText3
        '
        Me.tsslText3.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.tsslText3.Name = "tsslText3"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 562)
        Me.Controls.Add(Me.scMain)
        Me.Controls.Add(Me.ssMain)
        Me.Controls.Add(Me.tsMain)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "AudioGuru"
        Me.tsMain.ResumeLayout(False)
        Me.tsMain.PerformLayout()
        Me.scMain.Panel1.ResumeLayout(False)
        Me.scMain.Panel2.ResumeLayout(False)
        Me.scMain.ResumeLayout(False)
        Me.ssMain.ResumeLayout(False)
        Me.ssMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tsMain As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbOpenFile As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbOpenFolder As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbPaste As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbAbort As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbProperties As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbCheckUpdates As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbAbout As System.Windows.Forms.ToolStripButton
    Friend WithEvents scMain As System.Windows.Forms.SplitContainer
    Friend WithEvents lstFiles As System.Windows.Forms.ListBox
    Friend WithEvents tvResult As System.Windows.Forms.TreeView
    Friend WithEvents ssMain As System.Windows.Forms.StatusStrip
    Friend WithEvents tsslText1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslText2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslText3 As System.Windows.Forms.ToolStripStatusLabel
End Class
