Public Class fSaveNew
    Public colItems As Collection
    Public bSentItemsFolder As Boolean
    Public WithEvents oDO As LordaliaOutlook

    Private bShown As Boolean

    ''' <summary>
    ''' Activated fires every time the form regains focus. bShown makes the save run only once, and
    ''' the form closes itself when it finishes.
    ''' </summary>
    Private Sub fSaveNew_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If bShown Then Exit Sub
        bShown = True

        Me.ProgressBar1.Minimum = 0
        ' CurDoc values are item counts, so 3 of 10 items shows 30%.
        Me.ProgressBar1.Maximum = colItems.Count

        Try
            oDO.SaveItemsToLordalia(Me.colItems, Me.bSentItemsFolder, 0)
        Catch ex As Exception
            ' The user is told that the mails were not all saved.
            MsgBox(ex.Message)
        End Try

        Me.Close()
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.bShown = False

        Me.Text = Replace(Me.Text, "LordaLia", gsBranding)

    End Sub

    Private Sub oDO_CurDoc(ByVal nValue As Integer) Handles oDO.CurDoc
        Try
            Me.ProgressBar1.Value = nValue
        Catch ex As Exception
            ' A value outside the range throws, so the bar is shown as full instead.
            Me.ProgressBar1.Value = Me.ProgressBar1.Maximum
        End Try

        ' Lets the bar repaint while the save runs on this thread.
        Application.DoEvents()
    End Sub

    Private Sub oDO_SavingNow() Handles oDO.SavingNow
        Me.Text = "Saving Items to " & gsBranding & "."
        Me.Label1.Text = "All mails have been read."
    End Sub
End Class
