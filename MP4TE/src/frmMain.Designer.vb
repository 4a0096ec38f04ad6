<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.Label3 = New System.Windows.Forms.Label
        Me.lvList = New System.Windows.Forms.ListView
        Me.cm = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SelectAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ClearAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ClearSelectedItemsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtFilenameHeader = New System.Windows.Forms.TextBox
        Me.txtOutputFolder = New System.Windows.Forms.TextBox
        Me.chkTagModify = New System.Windows.Forms.CheckBox
        Me.chkOptimize = New System.Windows.Forms.CheckBox
        Me.btnGenerate = New System.Windows.Forms.Button
        Me.pb = New System.Windows.Forms.ProgressBar
        Me.timerSelfRefresh = New System.Windows.Forms.Timer(Me.components)
        Me.fbd = New System.Windows.Forms.FolderBrowserDialog
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtWorkingFolder = New System.Windows.Forms.TextBox
        Me.btnConfig = New System.Windows.Forms.Button
        Me.cm.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label3
        '
        Me.Label3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label3.Location = New System.Drawing.Point(12, 11)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(704, 26)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "DRAG n DROP *.MP4/AVI file(s), and Double click to modify detail information"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lvList
        '
        Me.lvList.AllowDrop = True
        Me.lvList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvList.ContextMenuStrip = Me.cm
        Me.lvList.Location = New System.Drawing.Point(12, 40)
        Me.lvList.MultiSelect = False
        Me.lvList.Name = "lvList"
        Me.lvList.Size = New System.Drawing.Size(704, 228)
        Me.lvList.TabIndex = 13
        Me.lvList.UseCompatibleStateImageBehavior = False
        Me.lvList.View = System.Windows.Forms.View.Details
        '
        'cm
        '
        Me.cm.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SelectAllToolStripMenuItem, Me.ToolStripSeparator1, Me.ClearAllToolStripMenuItem, Me.ClearSelectedItemsToolStripMenuItem})
        Me.cm.Name = "cm"
        Me.cm.Size = New System.Drawing.Size(205, 76)
        '
        'SelectAllToolStripMenuItem
        '
        Me.SelectAllToolStripMenuItem.Name = "SelectAllToolStripMenuItem"
        Me.SelectAllToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.SelectAllToolStripMenuItem.Text = "Select All"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(201, 6)
        '
        'ClearAllToolStripMenuItem
        '
        Me.ClearAllToolStripMenuItem.Name = "ClearAllToolStripMenuItem"
        Me.ClearAllToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.ClearAllToolStripMenuItem.Text = "Clear All"
        '
        'ClearSelectedItemsToolStripMenuItem
        '
        Me.ClearSelectedItemsToolStripMenuItem.Name = "ClearSelectedItemsToolStripMenuItem"
        Me.ClearSelectedItemsToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.ClearSelectedItemsToolStripMenuItem.Text = "Clear Selected Item(s)"
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label2.Location = New System.Drawing.Point(12, 379)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(147, 21)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "Filename Header :"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.Location = New System.Drawing.Point(12, 325)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(147, 21)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "Output Folder :"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtFilenameHeader
        '
        Me.txtFilenameHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFilenameHeader.Location = New System.Drawing.Point(165, 379)
        Me.txtFilenameHeader.Name = "txtFilenameHeader"
        Me.txtFilenameHeader.Size = New System.Drawing.Size(551, 21)
        Me.txtFilenameHeader.TabIndex = 17
        Me.txtFilenameHeader.Text = "_"
        '
        'txtOutputFolder
        '
        Me.txtOutputFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtOutputFolder.Location = New System.Drawing.Point(165, 325)
        Me.txtOutputFolder.Name = "txtOutputFolder"
        Me.txtOutputFolder.ReadOnly = True
        Me.txtOutputFolder.Size = New System.Drawing.Size(551, 21)
        Me.txtOutputFolder.TabIndex = 16
        Me.txtOutputFolder.Text = "{orginal folder}"
        '
        'chkTagModify
        '
        Me.chkTagModify.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkTagModify.AutoSize = True
        Me.chkTagModify.Checked = True
        Me.chkTagModify.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTagModify.Location = New System.Drawing.Point(12, 302)
        Me.chkTagModify.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkTagModify.Name = "chkTagModify"
        Me.chkTagModify.Size = New System.Drawing.Size(411, 19)
        Me.chkTagModify.TabIndex = 15
        Me.chkTagModify.Text = "Tag will be modified to display subtitle by iPod/iPhone"
        Me.chkTagModify.UseVisualStyleBackColor = True
        '
        'chkOptimize
        '
        Me.chkOptimize.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkOptimize.AutoSize = True
        Me.chkOptimize.Checked = True
        Me.chkOptimize.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOptimize.Location = New System.Drawing.Point(12, 275)
        Me.chkOptimize.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkOptimize.Name = "chkOptimize"
        Me.chkOptimize.Size = New System.Drawing.Size(341, 19)
        Me.chkOptimize.TabIndex = 14
        Me.chkOptimize.Text = "File format will be optimized for iPod/iPhone"
        Me.chkOptimize.UseVisualStyleBackColor = True
        '
        'btnGenerate
        '
        Me.btnGenerate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnGenerate.Location = New System.Drawing.Point(12, 415)
        Me.btnGenerate.Name = "btnGenerate"
        Me.btnGenerate.Size = New System.Drawing.Size(599, 51)
        Me.btnGenerate.TabIndex = 20
        Me.btnGenerate.Text = "Batch Generate"
        Me.btnGenerate.UseVisualStyleBackColor = True
        '
        'pb
        '
        Me.pb.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pb.Location = New System.Drawing.Point(574, 285)
        Me.pb.Name = "pb"
        Me.pb.Size = New System.Drawing.Size(142, 24)
        Me.pb.TabIndex = 21
        Me.pb.Visible = False
        '
        'timerSelfRefresh
        '
        Me.timerSelfRefresh.Enabled = True
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label4.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Label4.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label4.Location = New System.Drawing.Point(12, 352)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(147, 21)
        Me.Label4.TabIndex = 23
        Me.Label4.Text = "Working Folder :"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtWorkingFolder
        '
        Me.txtWorkingFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtWorkingFolder.Location = New System.Drawing.Point(165, 352)
        Me.txtWorkingFolder.Name = "txtWorkingFolder"
        Me.txtWorkingFolder.ReadOnly = True
        Me.txtWorkingFolder.Size = New System.Drawing.Size(551, 21)
        Me.txtWorkingFolder.TabIndex = 16
        Me.txtWorkingFolder.Text = "{orginal folder}"
        '
        'btnConfig
        '
        Me.btnConfig.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnConfig.Location = New System.Drawing.Point(617, 415)
        Me.btnConfig.Name = "btnConfig"
        Me.btnConfig.Size = New System.Drawing.Size(99, 51)
        Me.btnConfig.TabIndex = 26
        Me.btnConfig.Text = "Advanced"
        Me.btnConfig.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(728, 476)
        Me.Controls.Add(Me.lvList)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtFilenameHeader)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnConfig)
        Me.Controls.Add(Me.btnGenerate)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.pb)
        Me.Controls.Add(Me.txtWorkingFolder)
        Me.Controls.Add(Me.txtOutputFolder)
        Me.Controls.Add(Me.chkTagModify)
        Me.Controls.Add(Me.chkOptimize)
        Me.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "frmMain"
        Me.cm.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lvList As System.Windows.Forms.ListView
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtFilenameHeader As System.Windows.Forms.TextBox
    Friend WithEvents txtOutputFolder As System.Windows.Forms.TextBox
    Friend WithEvents chkTagModify As System.Windows.Forms.CheckBox
    Friend WithEvents chkOptimize As System.Windows.Forms.CheckBox
    Friend WithEvents btnGenerate As System.Windows.Forms.Button
    Friend WithEvents cm As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents SelectAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ClearAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClearSelectedItemsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pb As System.Windows.Forms.ProgressBar
    Friend WithEvents timerSelfRefresh As System.Windows.Forms.Timer
    Friend WithEvents fbd As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtWorkingFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnConfig As System.Windows.Forms.Button

End Class
