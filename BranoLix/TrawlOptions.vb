' Shows a dialog before an email trawl where the user picks whether to stay input tolerant and
' whether to process the full mailbox. The choices are pre-filled from registry values and can be
' saved back to them. The caller must call SetShiftPressed and SetEmails before the form loads,
' because Load builds both count texts at that point. After the form closes, the caller reads
' Cancelled, NoInput and FullMailbox.
Imports Microsoft.Win32

Public Class TrawlOptions

    Private mbShiftPressed As Boolean
    Private mnEmails As Integer
    Private mnAllEmails As Integer
    Private mbCancelled As Boolean
    Private mbNoInput As Boolean
    Private mbFullMailbox As Boolean
    ''' <summary>
    ''' Both label texts are built once in Load, because the label's "&amp;1" template is
    ''' overwritten right after that.
    ''' </summary>
    Private msEmails As String
    Private msAllEmails As String

    Sub SetShiftPressed(ByVal bNew As Boolean)
        mbShiftPressed = bNew
    End Sub

    Sub SetEmails(ByVal nNew As Integer,
                  ByVal nAllEmails As Integer)
        mnEmails = nNew
        mnAllEmails = nAllEmails
    End Sub

    Function Cancelled() As Boolean
        Cancelled = mbCancelled
    End Function

    Function NoInput() As Boolean
        NoInput = mbNoInput
    End Function

    Function FullMailbox() As Boolean
        FullMailbox = mbFullMailbox
    End Function

    Private Sub TrawlOptions_Load(sender As Object,
                                  e As EventArgs) Handles MyBase.Load
        ' Both strings come from the same template. For example, "&1 emails" with counts 40 and
        ' 900 gives "40 emails" and "900 emails".
        msEmails = lblNumberOfEmails.Text.Replace("&1", mnEmails.ToString)
        msAllEmails = lblNumberOfEmails.Text.Replace("&1", mnAllEmails.ToString)

        Dim nChecked As Integer
        Dim oReg As Microsoft.Win32.RegistryKey = Nothing

        oReg = GetLordaliaWDRegistryKey()
        ' Without a key, the boxes get the same defaults the registry reads use: tolerance on,
        ' full mailbox off.
        If oReg Is Nothing Then
            chkInputTolerance.Checked = True
            chkProcessFullMailbox.Checked = False
        Else
            'get registry key that sets whether we should be input tolerance after collecting emails
            nChecked = CInt(oReg.GetValue("TrawlInputTolerance", 1))
            ' Any stored value other than 1 leaves the box unchecked.
            If nChecked = 1 Then
                chkInputTolerance.Checked = True
            Else
                chkInputTolerance.Checked = False
            End If

            'get registry key that sets whether we should process full mailbox always
            nChecked = CInt(oReg.GetValue("TrawlAlwaysFullMailbox", 0))
            If nChecked = 1 Then
                chkProcessFullMailbox.Checked = True
            Else
                chkProcessFullMailbox.Checked = False
            End If
        End If

        ' Set whether shift key was pressed
        If mbShiftPressed Then
            lblShiftPressed.Visible = True
        Else
            lblShiftNotPressed.Visible = True
        End If

        ' This replaces the template text, so after this point only msEmails and msAllEmails can
        ' switch the count.
        If chkProcessFullMailbox.Checked Then
            lblNumberOfEmails.Text = msAllEmails
        Else
            lblNumberOfEmails.Text = msEmails
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        mbCancelled = True
        Me.Close()
    End Sub

    Public Sub New()
        InitializeComponent()

        ' Cancelled starts True, so closing the form any way other than OK reports a cancel.
        mbCancelled = True
    End Sub

    Private Sub btnOK_Click(sender As Object,
                            e As EventArgs) Handles btnOK.Click
        Dim oReg As Microsoft.Win32.RegistryKey

        'allow the user to not be asked again as to whether we want to process the full mailbox - in the case of Oct 2011 Exchange issue
        ' Without the registry key nothing is kept, but the choices still apply to this run.
        oReg = GetLordaliaWDRegistryKey()

        ' DoNotAskTrawl is only ever written as 1 here, and unticking the box never clears it.
        If oReg IsNot Nothing AndAlso chkNotAgain.Checked Then
            'save to registry the don't ask again
            oReg.SetValue("DoNotAskTrawl", 1, RegistryValueKind.DWord)
        End If

        ' chkRetain saves both settings together, so they are never stored one without the other.
        If oReg IsNot Nothing AndAlso chkRetain.Checked Then
            If chkInputTolerance.Checked Then
                oReg.SetValue("TrawlInputTolerance", 1, RegistryValueKind.DWord)
            Else
                oReg.SetValue("TrawlInputTolerance", 0, RegistryValueKind.DWord)
            End If

            If chkProcessFullMailbox.Checked Then
                oReg.SetValue("TrawlAlwaysFullMailbox", 1, RegistryValueKind.DWord)
            Else
                oReg.SetValue("TrawlAlwaysFullMailbox", 0, RegistryValueKind.DWord)
            End If
        End If

        ' NoInput is the reverse of the input tolerance box.
        If chkInputTolerance.Checked Then
            mbNoInput = False
        Else
            mbNoInput = True
        End If

        If chkProcessFullMailbox.Checked Then
            mbFullMailbox = True
        Else
            mbFullMailbox = False
        End If

        mbCancelled = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Keeps the shown count in step with the full-mailbox choice while the dialog is open.
    ''' </summary>
    Private Sub chkProcessFullMailbox_CheckedChanged(sender As Object, e As EventArgs) Handles chkProcessFullMailbox.CheckedChanged
        If chkProcessFullMailbox.Checked Then
            lblNumberOfEmails.Text = msAllEmails
        Else
            lblNumberOfEmails.Text = msEmails
        End If
    End Sub
End Class
