<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAdvanced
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
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.chkMultiThread = New System.Windows.Forms.CheckBox
        Me.chkForceOriginal = New System.Windows.Forms.CheckBox
        Me.chkForceTranscode = New System.Windows.Forms.CheckBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cbScreenSize = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.cbTranscodingMethod = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.chkNormalize = New System.Windows.Forms.CheckBox
        Me.cbBitRate = New System.Windows.Forms.ComboBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.cbVideoBitRate = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(435, 66)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(126, 41)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(435, 19)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(126, 41)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkMultiThread)
        Me.GroupBox1.Controls.Add(Me.chkForceOriginal)
        Me.GroupBox1.Controls.Add(Me.chkForceTranscode)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(407, 95)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "General"
        '
        'chkMultiThread
        '
        Me.chkMultiThread.AutoSize = True
        Me.chkMultiThread.Location = New System.Drawing.Point(23, 64)
        Me.chkMultiThread.Name = "chkMultiThread"
        Me.chkMultiThread.Size = New System.Drawing.Size(229, 16)
        Me.chkMultiThread.TabIndex = 2
        Me.chkMultiThread.Text = "Multi thread mode for x264 encoding"
        Me.chkMultiThread.UseVisualStyleBackColor = True
        '
        'chkForceOriginal
        '
        Me.chkForceOriginal.AutoSize = True
        Me.chkForceOriginal.Location = New System.Drawing.Point(23, 42)
        Me.chkForceOriginal.Name = "chkForceOriginal"
        Me.chkForceOriginal.Size = New System.Drawing.Size(276, 16)
        Me.chkForceOriginal.TabIndex = 1
        Me.chkForceOriginal.Text = "Force to use original media if it's compatible"
        Me.chkForceOriginal.UseVisualStyleBackColor = True
        '
        'chkForceTranscode
        '
        Me.chkForceTranscode.AutoSize = True
        Me.chkForceTranscode.Location = New System.Drawing.Point(23, 20)
        Me.chkForceTranscode.Name = "chkForceTranscode"
        Me.chkForceTranscode.Size = New System.Drawing.Size(126, 16)
        Me.chkForceTranscode.TabIndex = 0
        Me.chkForceTranscode.Text = "Force transcoding"
        Me.chkForceTranscode.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cbVideoBitRate)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.cbScreenSize)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.cbTranscodingMethod)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 122)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(407, 119)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Video"
        '
        'cbScreenSize
        '
        Me.cbScreenSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbScreenSize.FormattingEnabled = True
        Me.cbScreenSize.Items.AddRange(New Object() {"Automatic", "480x320", "320x240"})
        Me.cbScreenSize.Location = New System.Drawing.Point(173, 53)
        Me.cbScreenSize.Name = "cbScreenSize"
        Me.cbScreenSize.Size = New System.Drawing.Size(222, 20)
        Me.cbScreenSize.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label2.Location = New System.Drawing.Point(21, 53)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(146, 20)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Screen size :"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cbTranscodingMethod
        '
        Me.cbTranscodingMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbTranscodingMethod.FormattingEnabled = True
        Me.cbTranscodingMethod.Items.AddRange(New Object() {"h264 - high quality", "h264 - high speed (recommended)", "mpeg4"})
        Me.cbTranscodingMethod.Location = New System.Drawing.Point(173, 23)
        Me.cbTranscodingMethod.Name = "cbTranscodingMethod"
        Me.cbTranscodingMethod.Size = New System.Drawing.Size(222, 20)
        Me.cbTranscodingMethod.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.Location = New System.Drawing.Point(21, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(146, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Transcoding method :"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkNormalize)
        Me.GroupBox3.Controls.Add(Me.cbBitRate)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 257)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(407, 83)
        Me.GroupBox3.TabIndex = 3
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Audio"
        '
        'chkNormalize
        '
        Me.chkNormalize.AutoSize = True
        Me.chkNormalize.Location = New System.Drawing.Point(20, 55)
        Me.chkNormalize.Name = "chkNormalize"
        Me.chkNormalize.Size = New System.Drawing.Size(147, 16)
        Me.chkNormalize.TabIndex = 3
        Me.chkNormalize.Text = "Normalize audio level"
        Me.chkNormalize.UseVisualStyleBackColor = True
        '
        'cbBitRate
        '
        Me.cbBitRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbBitRate.FormattingEnabled = True
        Me.cbBitRate.Items.AddRange(New Object() {"Automatic (if needed, it will encode to 96kbps)", "160 kpbs", "128 kpbs", "96 kbps", "64 kpbs"})
        Me.cbBitRate.Location = New System.Drawing.Point(173, 23)
        Me.cbBitRate.Name = "cbBitRate"
        Me.cbBitRate.Size = New System.Drawing.Size(222, 20)
        Me.cbBitRate.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label4.Location = New System.Drawing.Point(21, 23)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(146, 20)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Bit rate (kbps) :"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cbVideoBitRate
        '
        Me.cbVideoBitRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbVideoBitRate.FormattingEnabled = True
        Me.cbVideoBitRate.Items.AddRange(New Object() {"Automatic", "480x320", "320x240"})
        Me.cbVideoBitRate.Location = New System.Drawing.Point(172, 82)
        Me.cbVideoBitRate.Name = "cbVideoBitRate"
        Me.cbVideoBitRate.Size = New System.Drawing.Size(222, 20)
        Me.cbVideoBitRate.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label3.Location = New System.Drawing.Point(20, 82)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(146, 20)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Bitrate :"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmAdvanced
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(572, 353)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Name = "frmAdvanced"
        Me.Text = "Advanced Option"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkMultiThread As System.Windows.Forms.CheckBox
    Friend WithEvents chkForceOriginal As System.Windows.Forms.CheckBox
    Friend WithEvents chkForceTranscode As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cbScreenSize As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cbTranscodingMethod As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents chkNormalize As System.Windows.Forms.CheckBox
    Friend WithEvents cbBitRate As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cbVideoBitRate As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
End Class
