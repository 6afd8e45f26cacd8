<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TrawlOptions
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TrawlOptions))
        Me.lblExplanation = New System.Windows.Forms.Label()
        Me.lblPleaseNote = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblShiftPressed = New System.Windows.Forms.Label()
        Me.lblShiftNotPressed = New System.Windows.Forms.Label()
        Me.lblNumberOfEmails = New System.Windows.Forms.Label()
        Me.LineShape1 = New Microsoft.VisualBasic.PowerPacks.LineShape()
        Me.ShapeContainer1 = New Microsoft.VisualBasic.PowerPacks.ShapeContainer()
        Me.chkRetain = New System.Windows.Forms.CheckBox()
        Me.chkNotAgain = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.chkInputTolerance = New System.Windows.Forms.CheckBox()
        Me.chkProcessFullMailbox = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lblExplanation
        '
        Me.lblExplanation.Location = New System.Drawing.Point(12, 31)
        Me.lblExplanation.Name = "lblExplanation"
        Me.lblExplanation.Size = New System.Drawing.Size(496, 34)
        Me.lblExplanation.TabIndex = 0
        Me.lblExplanation.Text = "This function checks whether emails in your mailbox have already been filed to " & _
    "LordaLia. You can choose to process your whole mailbox, or only the e-mails you se" & _
    "lected."
        '
        'lblPleaseNote
        '
        Me.lblPleaseNote.AutoSize = True
        Me.lblPleaseNote.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPleaseNote.Location = New System.Drawing.Point(12, 9)
        Me.lblPleaseNote.Name = "lblPleaseNote"
        Me.lblPleaseNote.Size = New System.Drawing.Size(80, 13)
        Me.lblPleaseNote.TabIndex = 1
        Me.lblPleaseNote.Text = "Please Note:"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 65)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(496, 19)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "To process the whole mailbox, hold down the Shift key while clicking the Check Fil" & _
    "ing button."
        '
        'lblShiftPressed
        '
        Me.lblShiftPressed.AutoSize = True
        Me.lblShiftPressed.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblShiftPressed.Location = New System.Drawing.Point(12, 84)
        Me.lblShiftPressed.Name = "lblShiftPressed"
        Me.lblShiftPressed.Size = New System.Drawing.Size(356, 13)
        Me.lblShiftPressed.TabIndex = 3
        Me.lblShiftPressed.Text = "You were holding down Shift when you clicked on the button."
        Me.lblShiftPressed.Visible = False
        '
        'lblShiftNotPressed
        '
        Me.lblShiftNotPressed.AutoSize = True
        Me.lblShiftNotPressed.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblShiftNotPressed.Location = New System.Drawing.Point(12, 84)
        Me.lblShiftNotPressed.Name = "lblShiftNotPressed"
        Me.lblShiftNotPressed.Size = New System.Drawing.Size(378, 13)
        Me.lblShiftNotPressed.TabIndex = 4
        Me.lblShiftNotPressed.Text = "You were not holding down Shift when you clicked on the button."
        Me.lblShiftNotPressed.Visible = False
        '
        'lblNumberOfEmails
        '
        Me.lblNumberOfEmails.Location = New System.Drawing.Point(12, 131)
        Me.lblNumberOfEmails.Name = "lblNumberOfEmails"
        Me.lblNumberOfEmails.Size = New System.Drawing.Size(449, 19)
        Me.lblNumberOfEmails.TabIndex = 5
        Me.lblNumberOfEmails.Text = "About to process &1 emails"
        '
        'LineShape1
        '
        Me.LineShape1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LineShape1.Name = "LineShape1"
        Me.LineShape1.X1 = 11
        Me.LineShape1.X2 = 507
        Me.LineShape1.Y1 = 181
        Me.LineShape1.Y2 = 181
        '
        'ShapeContainer1
        '
        Me.ShapeContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ShapeContainer1.Margin = New System.Windows.Forms.Padding(0)
        Me.ShapeContainer1.Name = "ShapeContainer1"
        Me.ShapeContainer1.Shapes.AddRange(New Microsoft.VisualBasic.PowerPacks.Shape() {Me.LineShape1})
        Me.ShapeContainer1.Size = New System.Drawing.Size(520, 232)
        Me.ShapeContainer1.TabIndex = 6
        Me.ShapeContainer1.TabStop = False
        '
        'chkRetain
        '
        Me.chkRetain.AutoSize = True
        Me.chkRetain.Location = New System.Drawing.Point(15, 195)
        Me.chkRetain.Name = "chkRetain"
        Me.chkRetain.Size = New System.Drawing.Size(145, 17)
        Me.chkRetain.TabIndex = 7
        Me.chkRetain.Text = "Retain the above options"
        Me.chkRetain.UseVisualStyleBackColor = True
        '
        'chkNotAgain
        '
        Me.chkNotAgain.AutoSize = True
        Me.chkNotAgain.Location = New System.Drawing.Point(166, 195)
        Me.chkNotAgain.Name = "chkNotAgain"
        Me.chkNotAgain.Size = New System.Drawing.Size(165, 17)
        Me.chkNotAgain.TabIndex = 8
        Me.chkNotAgain.Text = "Do not show this dialog again"
        Me.chkNotAgain.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(335, 192)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(82, 28)
        Me.btnOK.TabIndex = 9
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(425, 192)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(82, 28)
        Me.btnCancel.TabIndex = 10
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'chkInputTolerance
        '
        Me.chkInputTolerance.AutoSize = True
        Me.chkInputTolerance.Location = New System.Drawing.Point(15, 153)
        Me.chkInputTolerance.Name = "chkInputTolerance"
        Me.chkInputTolerance.Size = New System.Drawing.Size(245, 17)
        Me.chkInputTolerance.TabIndex = 11
        Me.chkInputTolerance.Text = "Let user input Tolerance after collecting emails"
        Me.chkInputTolerance.UseVisualStyleBackColor = True
        '
        'chkProcessFullMailbox
        '
        Me.chkProcessFullMailbox.AutoSize = True
        Me.chkProcessFullMailbox.Location = New System.Drawing.Point(15, 106)
        Me.chkProcessFullMailbox.Name = "chkProcessFullMailbox"
        Me.chkProcessFullMailbox.Size = New System.Drawing.Size(275, 17)
        Me.chkProcessFullMailbox.TabIndex = 12
        Me.chkProcessFullMailbox.Text = "Process the full mailbox even if Shift was not pressed"
        Me.chkProcessFullMailbox.UseVisualStyleBackColor = True
        '
        'TrawlOptions
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(520, 232)
        Me.Controls.Add(Me.chkProcessFullMailbox)
        Me.Controls.Add(Me.chkInputTolerance)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.chkNotAgain)
        Me.Controls.Add(Me.chkRetain)
        Me.Controls.Add(Me.lblNumberOfEmails)
        Me.Controls.Add(Me.lblShiftNotPressed)
        Me.Controls.Add(Me.lblShiftPressed)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblPleaseNote)
        Me.Controls.Add(Me.lblExplanation)
        Me.Controls.Add(Me.ShapeContainer1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "TrawlOptions"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Options for Check Filing"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblExplanation As System.Windows.Forms.Label
    Friend WithEvents lblPleaseNote As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblShiftPressed As System.Windows.Forms.Label
    Friend WithEvents lblShiftNotPressed As System.Windows.Forms.Label
    Friend WithEvents lblNumberOfEmails As System.Windows.Forms.Label
    Friend WithEvents LineShape1 As Microsoft.VisualBasic.PowerPacks.LineShape
    Friend WithEvents ShapeContainer1 As Microsoft.VisualBasic.PowerPacks.ShapeContainer
    Friend WithEvents chkRetain As System.Windows.Forms.CheckBox
    Friend WithEvents chkNotAgain As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents chkInputTolerance As System.Windows.Forms.CheckBox
    Friend WithEvents chkProcessFullMailbox As System.Windows.Forms.CheckBox
End Class
