' Shows an about-and-settings dialog. The constructor fills its controls from values under the key
' returned by GetLordaliaWDRegistryKey, and the OK handler writes them back to that key. The
' constructor must run first: it records the host application name, which decides whether the
' host-specific settings group is shown, and it resolves the branding text from WL.DTSling. The OK
' handler checks both minimum image size boxes before writing anything, so an invalid entry leaves
' the form open with a default put back. The picture handlers share one hover look and open a
' fixed web page.
Imports Microsoft.Win32
Friend Class fAbout

    ''' <summary>
    ''' Host application name from the constructor; the OK handler compares it with the literal
    ''' "Outlook", and the constructor uses it to show or hide the host-specific group.
    ''' </summary>
    Private msAppName As String
    ''' <summary>
    ''' Branding text used in the title, version label and group caption; it starts as a fixed value
    ''' and is replaced by the DTSling branding when that lookup succeeds, then stored under the
    ''' registry key.
    ''' </summary>
    Private msBranding As String

    ''' <summary>
    ''' Either picture opens the same fixed web address through the shell's default handler.
    ''' </summary>
    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click, PictureBox2.Click
        Process.Start("http://www.docfiling-vendor.example/LordaLia/index.html?activesub=Introduction")
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        If String.IsNullOrEmpty(msAppName) Then
            Me.Close()
        End If
        If msAppName <> "Outlook" Then Me.Close()

        ' A failure to get the key is swallowed here, leaving hk as Nothing, so the save step
        ' below shows the cannot-be-saved message instead of throwing.
        Dim hk As RegistryKey = Nothing
        Try
            hk = GetLordaliaWDRegistryKey()
        Catch ex As Exception

        End Try
        Dim nMinimWidth As Integer = -1  ' setting to -1 so comparison will fail and default will be set in next step
        Try
            ' Val reads the leading number, and CInt converts it to an integer; an overflowing
            ' entry such as "99999999999" throws in CInt, which leaves -1 so the default is
            ' restored.
            nMinimWidth = CInt(Val(Me.txtMinImageWidth.Text))
        Catch ex As Exception

        End Try
        If nMinimWidth < 0 Then
            Me.txtMinImageWidth.Text = "150"
            Exit Sub
        Else
            ' Turning the number back into text rejects anything that is not a plain non-negative
            ' integer: "150px" gives 150, "150" differs from "150px", so the box is reset; an
            ' empty box gives "0" against "" and is reset too. Exiting keeps the dialog open so
            ' the user sees the replaced value before pressing OK again.
            If CStr(nMinimWidth) <> Me.txtMinImageWidth.Text Then
                Me.txtMinImageWidth.Text = "150"
                Exit Sub
            End If
        End If

        Dim nMinimHeight As Integer = -1  ' setting to -1 so comparison will fail and default will be set in next step
        Try
            nMinimHeight = CInt(Val(Me.txtMinImageHeight.Text))
        Catch ex As Exception

        End Try
        ' Same checks as for the width, with 70 as the default; the width is checked first, so a
        ' bad width stops the handler before the height is looked at.
        If nMinimHeight < 0 Then
            Me.txtMinImageHeight.Text = "70"
            Exit Sub
        Else
            If CStr(nMinimHeight) <> Me.txtMinImageHeight.Text Then
                Me.txtMinImageHeight.Text = "70"
                Exit Sub
            End If
        End If


        If hk IsNot Nothing Then
            ' Both sizes are stored as DWORDs, and the constructor reads them back with the same
            ' 150 and 70 defaults.
            hk.SetValue("imgminwidth", Val(Me.txtMinImageWidth.Text), RegistryValueKind.DWord)
            hk.SetValue("imgminheight", Val(Me.txtMinImageHeight.Text), RegistryValueKind.DWord)
            ' Ticking the restore box clears both DoNotAsk flags to 0; leaving it unticked writes
            ' nothing, so the existing flags are kept.
            If Me.chkRestoreQuestionDialog.Checked Then
                hk.SetValue("DoNotAsk", 0, RegistryValueKind.DWord)
                hk.SetValue("DoNotAskTrawl", 0, RegistryValueKind.DWord)
            End If
            If Not Me.chkLogSaveTo.Checked Then
                hk.SetValue("LogSaveTo", 0, RegistryValueKind.DWord)
            Else
                hk.SetValue("LogSaveTo", 1, RegistryValueKind.DWord)
            End If
            If Me.chkAutoSave.Checked Then
                hk.SetValue("AutoSaveSent", 1, RegistryValueKind.DWord)
            Else
                hk.SetValue("AutoSaveSent", 0, RegistryValueKind.DWord)
            End If

            If Not Me.chkStartWithOutlook.Checked Then
                hk.SetValue("AutoStart", 0, RegistryValueKind.DWord)
            Else
                hk.SetValue("AutoStart", 1, RegistryValueKind.DWord)
            End If

            If Not Me.chkFocusLordaLia.Checked Then
                hk.SetValue("FocusLordaLiaAfterFiling", 0, RegistryValueKind.DWord)
            Else
                hk.SetValue("FocusLordaLiaAfterFiling", 1, RegistryValueKind.DWord)
            End If

            If Me.chkExistingEmails.Checked Then
                hk.SetValue("UseKnownAddress", 1, RegistryValueKind.DWord)
            Else
                hk.SetValue("UseKnownAddress", 0, RegistryValueKind.DWord)
            End If


            Try
                ' The existing-emails choice is also passed to DTSling; an exception here is only
                ' shown in a message box, and the key and form are still closed afterwards.
                Dim oDTSling As New WL.DTSling
                oDTSling.SetCheckSender(Me.chkExistingEmails.Checked)
                oDTSling = Nothing
            Catch ex As Exception
                MsgBox(ex.ToString & " - " & ex.Message)
            End Try
            hk.Close()

        Else ' eof - if there is a hives then there is some write permission and registry settings will take
            MsgBox("Please note that the settings you have chosen cannot be saved. This is most likely caused by you not having sufficient rights to write to the HKEY_LOCAL_USER\Software\Evlavel section of your Registry. Please ask your IT Support to correct this for you.")
        End If ' eof - no write permission - registry settings will not take

        Me.Close()
    End Sub


    ''' <summary>
    ''' Both hover handlers are wired to both pictures, so hovering either one changes the look of
    ''' both together.
    ''' </summary>
    Private Sub PictureBox1_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.MouseLeave, PictureBox2.MouseLeave
        Me.PictureBox1.BackColor = Color.Transparent
        Me.PictureBox1.Cursor = Cursors.Default
        Me.PictureBox2.BackColor = Color.Transparent
        Me.PictureBox2.Cursor = Cursors.Default
    End Sub

    Private Sub PictureBox1_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseMove, PictureBox2.MouseMove
        Me.PictureBox1.BackColor = Color.Azure
        Me.PictureBox1.Cursor = Cursors.Hand
        Me.PictureBox2.BackColor = Color.Azure
        Me.PictureBox2.Cursor = Cursors.Hand
    End Sub
    Public Sub New(ByVal sAddinVersion As String, ByVal sAppName As String)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Try
            ' msBranding keeps this fixed value if creating DTSling or reading its branding
            ' throws, so the later labels still have text.
            Me.msBranding = "LordaLia"
            Dim oDTSling As New WL.DTSling
            Me.Text = "About " & oDTSling.Branding
            ' For one particular branding value the first picture is hidden and the second is
            ' shown.
            If oDTSling.Branding = "CalveTra" Then
                Me.PictureBox1.Visible = False
                Me.PictureBox2.Visible = True
            End If
            Me.msBranding = oDTSling.Branding
            oDTSling = Nothing
        Catch ex As Exception
            MsgBox(ex.ToString & " - " & ex.Message)
        End Try

        msAppName = sAppName
        ' If this returns Nothing, the first GetValue below throws, and the Catch applies the
        ' defaults and shows the warning; an exception from this call itself is not caught here.
        Dim hk As RegistryKey = GetLordaliaWDRegistryKey()
        Dim nLogSaveTo As Integer
        Dim nAutoSaveSent As Integer
        Dim nAutoStart As Integer
        Dim nFocusLordaLiaAfterFiling As Integer
        Dim nMinimWidth As Integer
        Dim nMinimHeight As Integer
        Dim nUseKnownAddress As Integer
        Try
            nLogSaveTo = hk.GetValue("LogSaveTo", 0)
            nAutoStart = hk.GetValue("AutoStart", 1)
            nAutoSaveSent = hk.GetValue("AutoSaveSent", 1)
            nUseKnownAddress = hk.GetValue("UseKnownAddress", 0)
            nFocusLordaLiaAfterFiling = hk.GetValue("FocusLordaLiaAfterFiling", 1)
            ' These registry defaults match the ones the OK handler restores for invalid input.
            nMinimWidth = hk.GetValue("imgminwidth", 150)
            nMinimHeight = hk.GetValue("imgminheight", 70)

            ' A key that can be read but not written keeps the values read above.
            Try
                hk.SetValue("Branding", msBranding)
            Catch ex As Exception
            End Try
            hk.Close()
        Catch ex As Exception
            ' some default values
            nLogSaveTo = 0
            nUseKnownAddress = 0
            nAutoSaveSent = 1
            nAutoStart = 1
            nFocusLordaLiaAfterFiling = 1
            nMinimWidth = 150
            nMinimHeight = 70
            MsgBox("Please note that it is not possible to retrieve stored settings for this application. All settings have been reverted to default values. Please ask your IT Support to grant you the right to read and write from the HKEY_CURRENT_USER\Software\Evlavel section of your Registry.")
        End Try

        ' LogSaveTo, FocusLordaLiaAfterFiling and AutoStart tick their boxes only for exactly 1,
        ' while AutoSaveSent and UseKnownAddress tick for any nonzero value; a stored 2 leaves the
        ' start box unticked but the auto-save box ticked.
        If nLogSaveTo = 1 Then
            Me.chkLogSaveTo.Checked = True
        Else
            Me.chkLogSaveTo.Checked = False
        End If

        If nFocusLordaLiaAfterFiling = 1 Then
            Me.chkFocusLordaLia.Checked = True
        Else
            Me.chkFocusLordaLia.Checked = False
        End If

        If nAutoSaveSent = 0 Then
            Me.chkAutoSave.Checked = False
        Else
            Me.chkAutoSave.Checked = True
        End If

        If nAutoStart = 1 Then
            Me.chkStartWithOutlook.Checked = True
        Else
            Me.chkStartWithOutlook.Checked = False
        End If

        If nUseKnownAddress = 0 Then
            Me.chkExistingEmails.Checked = False
        Else
            Me.chkExistingEmails.Checked = True
        End If
        Me.txtMinImageWidth.Text = nMinimWidth
        Me.txtMinImageHeight.Text = nMinimHeight

        ' For any other host, the settings group is hidden, OK moves up to where the group began,
        ' and the client area shrinks to end 8 pixels below the button.
        If sAppName <> "Outlook" Then
            btnOk.Top = GroupOutlook.Top
            GroupOutlook.Visible = False
            Me.SetClientSizeCore(Me.ClientSize.Width, btnOk.Top + btnOk.Height + 8)
        End If
        Me.lblVersion.Text = msBranding & " " & sAppName & " Integration. Version: " & My.Application.Info.Version.ToString & " - Addin Version: " & sAddinVersion

        ' The group caption holds a %01 placeholder, which is replaced with the branding text.
        GroupOutlook.Text = Replace(GroupOutlook.Text, "%01", msBranding)
    End Sub

End Class
