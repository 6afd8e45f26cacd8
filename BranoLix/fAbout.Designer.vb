<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fAbout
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
        Me.btnOk = New System.Windows.Forms.Button
        Me.GroupOutlook = New System.Windows.Forms.GroupBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtMinImageHeight = New System.Windows.Forms.TextBox
        Me.txtMinImageWidth = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.chkFocusLordaLia = New System.Windows.Forms.CheckBox
        Me.chkExistingEmails = New System.Windows.Forms.CheckBox
        Me.chkRestoreQuestionDialog = New System.Windows.Forms.CheckBox
        Me.chkAutoSave = New System.Windows.Forms.CheckBox
        Me.chkStartWithOutlook = New System.Windows.Forms.CheckBox
        Me.chkLogSaveTo = New System.Windows.Forms.CheckBox
        Me.lblVersion = New System.Windows.Forms.Label
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.GroupOutlook.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(590, 308)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(87, 25)
        Me.btnOk.TabIndex = 1
        Me.btnOk.Text = "Ok"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'GroupOutlook
        '
        Me.GroupOutlook.Controls.Add(Me.Label4)
        Me.GroupOutlook.Controls.Add(Me.Label3)
        Me.GroupOutlook.Controls.Add(Me.txtMinImageHeight)
        Me.GroupOutlook.Controls.Add(Me.txtMinImageWidth)
        Me.GroupOutlook.Controls.Add(Me.Label2)
        Me.GroupOutlook.Controls.Add(Me.Label1)
        Me.GroupOutlook.Controls.Add(Me.chkFocusLordaLia)
        Me.GroupOutlook.Controls.Add(Me.chkExistingEmails)
        Me.GroupOutlook.Controls.Add(Me.chkRestoreQuestionDialog)
        Me.GroupOutlook.Controls.Add(Me.chkAutoSave)
        Me.GroupOutlook.Location = New System.Drawing.Point(12, 240)
        Me.GroupOutlook.Name = "GroupOutlook"
        Me.GroupOutlook.Size = New System.Drawing.Size(665, 66)
        Me.GroupOutlook.TabIndex = 2
        Me.GroupOutlook.TabStop = False
        Me.GroupOutlook.Text = "%01 Outlook Add-in Options"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(601, 43)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(56, 13)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "pixels high"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(601, 20)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(58, 13)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "pixels wide"
        '
        'txtMinImageHeight
        '
        Me.txtMinImageHeight.Location = New System.Drawing.Point(538, 40)
        Me.txtMinImageHeight.Name = "txtMinImageHeight"
        Me.txtMinImageHeight.Size = New System.Drawing.Size(57, 20)
        Me.txtMinImageHeight.TabIndex = 9
        '
        'txtMinImageWidth
        '
        Me.txtMinImageWidth.Location = New System.Drawing.Point(538, 17)
        Me.txtMinImageWidth.Name = "txtMinImageWidth"
        Me.txtMinImageWidth.Size = New System.Drawing.Size(57, 20)
        Me.txtMinImageWidth.TabIndex = 8
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(414, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(118, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Ignore images less than"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(414, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(118, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Ignore images less than"
        '
        'chkFocusLordaLia
        '
        Me.chkFocusLordaLia.AutoSize = True
        Me.chkFocusLordaLia.Location = New System.Drawing.Point(6, 42)
        Me.chkFocusLordaLia.Name = "chkFocusLordaLia"
        Me.chkFocusLordaLia.Size = New System.Drawing.Size(171, 17)
        Me.chkFocusLordaLia.TabIndex = 5
        Me.chkFocusLordaLia.Text = "Focus on " & GlobalProcedures.gsBranding & " after Filing"
        Me.chkFocusLordaLia.UseVisualStyleBackColor = True
        '
        'chkExistingEmails
        '
        Me.chkExistingEmails.AutoSize = True
        Me.chkExistingEmails.Location = New System.Drawing.Point(6, 19)
        Me.chkExistingEmails.Name = "chkExistingEmails"
        Me.chkExistingEmails.Size = New System.Drawing.Size(186, 17)
        Me.chkExistingEmails.TabIndex = 2
        Me.chkExistingEmails.Text = "Enable ""Use Known Address"" tab"
        Me.chkExistingEmails.UseVisualStyleBackColor = True
        '
        'chkRestoreQuestionDialog
        '
        Me.chkRestoreQuestionDialog.AutoSize = True
        Me.chkRestoreQuestionDialog.Location = New System.Drawing.Point(236, 42)
        Me.chkRestoreQuestionDialog.Name = "chkRestoreQuestionDialog"
        Me.chkRestoreQuestionDialog.Size = New System.Drawing.Size(154, 17)
        Me.chkRestoreQuestionDialog.TabIndex = 1
        Me.chkRestoreQuestionDialog.Text = "Re-enable Options prompts"
        Me.chkRestoreQuestionDialog.UseVisualStyleBackColor = True
        '
        'chkAutoSave
        '
        Me.chkAutoSave.AutoSize = True
        Me.chkAutoSave.Location = New System.Drawing.Point(236, 19)
        Me.chkAutoSave.Name = "chkAutoSave"
        Me.chkAutoSave.Size = New System.Drawing.Size(167, 17)
        Me.chkAutoSave.TabIndex = 0
        Me.chkAutoSave.Text = "Automatically save Sent Items"
        Me.chkAutoSave.UseVisualStyleBackColor = True
        '
        'chkStartWithOutlook
        '
        Me.chkStartWithOutlook.AutoSize = True
        Me.chkStartWithOutlook.Location = New System.Drawing.Point(248, 217)
        Me.chkStartWithOutlook.Name = "chkStartWithOutlook"
        Me.chkStartWithOutlook.Size = New System.Drawing.Size(165, 17)
        Me.chkStartWithOutlook.TabIndex = 4
        Me.chkStartWithOutlook.Text = "Start automatically with Office"
        Me.chkStartWithOutlook.UseVisualStyleBackColor = True
        '
        'chkLogSaveTo
        '
        Me.chkLogSaveTo.AutoSize = True
        Me.chkLogSaveTo.Location = New System.Drawing.Point(18, 217)
        Me.chkLogSaveTo.Name = "chkLogSaveTo"
        Me.chkLogSaveTo.Size = New System.Drawing.Size(153, 17)
        Me.chkLogSaveTo.TabIndex = 3
        Me.chkLogSaveTo.Text = "Create log file when saving"
        Me.chkLogSaveTo.UseVisualStyleBackColor = True
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Location = New System.Drawing.Point(13, 186)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(39, 13)
        Me.lblVersion.TabIndex = 3
        Me.lblVersion.Text = "Label1"
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = My.Resources.Resources.CalveTraLogo640
        Me.PictureBox2.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(665, 165)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.PictureBox2.TabIndex = 5
        Me.PictureBox2.TabStop = False
        Me.PictureBox2.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.LordaliaLogoSharp640
        Me.PictureBox1.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(665, 165)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'fAbout
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.ClientSize = New System.Drawing.Size(689, 343)
        Me.ControlBox = False
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.GroupOutlook)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.chkLogSaveTo)
        Me.Controls.Add(Me.chkStartWithOutlook)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "fAbout"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About " & GlobalProcedures.gsBranding
        Me.GroupOutlook.ResumeLayout(False)
        Me.GroupOutlook.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents GroupOutlook As System.Windows.Forms.GroupBox
    Friend WithEvents chkRestoreQuestionDialog As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoSave As System.Windows.Forms.CheckBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents chkExistingEmails As System.Windows.Forms.CheckBox
    Friend WithEvents chkLogSaveTo As System.Windows.Forms.CheckBox
    Friend WithEvents chkStartWithOutlook As System.Windows.Forms.CheckBox
    Friend WithEvents chkFocusLordaLia As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtMinImageHeight As System.Windows.Forms.TextBox
    Friend WithEvents txtMinImageWidth As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
End Class
