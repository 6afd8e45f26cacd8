' Dialog that asks whether to delete and lets the user remember the choice. The constructor
' pre-checks chkDelete from the stored DeleteDefault value. OK writes DoNotAsk and DeleteDefault
' through GetLordaliaWDRegistryKey when the matching boxes are checked. After the form closes, the
' caller reads Cancelled and DoDelete.
Imports Microsoft.Win32

Friend Class fQuestion
    ''' <summary>
    ''' Both flags are 1 or 0. If the form is closed without either button, both stay at their
    ''' initial 0.
    ''' </summary>
    Private mlDelete As Integer
    Private mlCancelled As Integer

    Public ReadOnly Property Cancelled() As Integer
        Get
            Return (mlCancelled)
        End Get

    End Property
    Public ReadOnly Property DoDelete() As Integer
        Get
            Return (mlDelete)
        End Get
    End Property

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        mlCancelled = 1
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim oReg As RegistryKey

        oReg = GetLordaliaWDRegistryKey()

        mlCancelled = 0

        If Me.chkDelete.Checked Then
            mlDelete = 1
        Else
            mlDelete = 0
        End If

        ' A failed registry write, or a missing key, is ignored, and the choice still applies to
        ' this run through DoDelete.
        Try
            If oReg IsNot Nothing AndAlso Me.chkDoNotAsk.Checked Then
                ' Stored as DWord 1. chkRetain saves the current delete choice, which the
                ' constructor reads back as the next default.
                oReg.SetValue("DoNotAsk", 1, RegistryValueKind.DWord)
            End If

            If oReg IsNot Nothing AndAlso Me.chkRetain.Checked Then
                oReg.SetValue("DeleteDefault", mlDelete, RegistryValueKind.DWord)
            End If
        Catch ex As Exception
            'don't worry about this error
        End Try


        Me.Close()
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.chkDelete.Text = Replace(Me.chkDelete.Text, "LordaLia", gsBranding)

        Dim oReg As RegistryKey
        Dim bValue As Boolean
        Dim lValue As Integer

        oReg = GetLordaliaWDRegistryKey()
        If oReg Is Nothing Then
            Me.chkDelete.Checked = False
            Me.chkRetain.Checked = False
            Me.chkDoNotAsk.Checked = False
            Exit Sub
        End If

        ' A missing value defaults to 0, and any value other than 1 leaves the box unchecked.
        lValue = CInt(oReg.GetValue("DeleteDefault", 0))
        If lValue = 1 Then
            bValue = True
        Else
            bValue = False
        End If
        Me.chkDelete.Checked = bValue

        ' Retain and Do-not-ask always start unchecked, so they apply only when the user ticks
        ' them during this showing.
        Me.chkRetain.Checked = False
        Me.chkDoNotAsk.Checked = False
    End Sub
End Class
