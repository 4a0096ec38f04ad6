<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProcess
    Inherits System.Windows.Forms.Form

'''<summary>
'''Required designer variable.
'''</summary>
Private components As System.ComponentModel.IContainer

    '''<summary>
    '''Clean up any resources being used.
    '''</summary>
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.lbMessage = New System.Windows.Forms.Label
        Me.lbTasks = New System.Windows.Forms.Label
        Me.pbTasks = New System.Windows.Forms.ProgressBar
        Me.chkDetail = New System.Windows.Forms.CheckBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lbFilename = New System.Windows.Forms.Label
        Me.lstLog = New System.Windows.Forms.ListBox
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Gainsboro
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(97, 29)
        Me.Label1.TabIndex = 15
        Me.Label1.Text = "Filename : "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Gainsboro
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label2.Location = New System.Drawing.Point(12, 81)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(97, 29)
        Me.Label2.TabIndex = 16
        Me.Label2.Text = "Message : "
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Gainsboro
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label3.Location = New System.Drawing.Point(12, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(97, 29)
        Me.Label3.TabIndex = 17
        Me.Label3.Text = "Task(s) : "
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lbMessage
        '
        Me.lbMessage.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbMessage.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.lbMessage.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbMessage.Location = New System.Drawing.Point(115, 81)
        Me.lbMessage.Name = "lbMessage"
        Me.lbMessage.Size = New System.Drawing.Size(597, 29)
        Me.lbMessage.TabIndex = 14
        Me.lbMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbTasks
        '
        Me.lbTasks.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.lbTasks.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbTasks.Location = New System.Drawing.Point(116, 48)
        Me.lbTasks.Name = "lbTasks"
        Me.lbTasks.Size = New System.Drawing.Size(75, 29)
        Me.lbTasks.TabIndex = 14
        Me.lbTasks.Text = "00 / 00"
        Me.lbTasks.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pbTasks
        '
        Me.pbTasks.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbTasks.Location = New System.Drawing.Point(197, 48)
        Me.pbTasks.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pbTasks.Name = "pbTasks"
        Me.pbTasks.Size = New System.Drawing.Size(515, 29)
        Me.pbTasks.TabIndex = 18
        '
        'chkDetail
        '
        Me.chkDetail.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkDetail.AutoSize = True
        Me.chkDetail.Location = New System.Drawing.Point(645, 134)
        Me.chkDetail.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.chkDetail.Name = "chkDetail"
        Me.chkDetail.Size = New System.Drawing.Size(68, 19)
        Me.chkDetail.TabIndex = 20
        Me.chkDetail.Text = "Detail"
        Me.chkDetail.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(237, 119)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(261, 46)
        Me.btnCancel.TabIndex = 19
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lbFilename
        '
        Me.lbFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbFilename.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.lbFilename.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbFilename.Location = New System.Drawing.Point(115, 15)
        Me.lbFilename.Name = "lbFilename"
        Me.lbFilename.Size = New System.Drawing.Size(597, 29)
        Me.lbFilename.TabIndex = 14
        Me.lbFilename.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lstLog
        '
        Me.lstLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstLog.FormattingEnabled = True
        Me.lstLog.ItemHeight = 15
        Me.lstLog.Location = New System.Drawing.Point(13, 182)
        Me.lstLog.Name = "lstLog"
        Me.lstLog.Size = New System.Drawing.Size(700, 319)
        Me.lstLog.TabIndex = 21
        '
        'frmProcess
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(725, 516)
        Me.ControlBox = False
        Me.Controls.Add(Me.lstLog)
        Me.Controls.Add(Me.chkDetail)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.pbTasks)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lbTasks)
        Me.Controls.Add(Me.lbFilename)
        Me.Controls.Add(Me.lbMessage)
        Me.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "frmProcess"
        Me.Text = "Process Status"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lbMessage As System.Windows.Forms.Label
    Friend WithEvents lbTasks As System.Windows.Forms.Label
    Friend WithEvents pbTasks As System.Windows.Forms.ProgressBar
    Friend WithEvents chkDetail As System.Windows.Forms.CheckBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lbFilename As System.Windows.Forms.Label
    Friend WithEvents lstLog As System.Windows.Forms.ListBox
End Class
