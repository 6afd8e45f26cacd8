'essentially a dummy form just so we have a thread that can pump messages
Public Class fSave
    Public colItems As Collection
    Public bSentItemsFolder As Boolean      'if this is true, then the item is in the sent folder
    Public oDO As LordaliaOutlook
    Dim bShown As Boolean = False
    Private Sub fSave_Activated(sender As Object,
                                e As EventArgs) _
        Handles Me.Activated
        ' Activated fires each time the form regains focus, so this guard keeps the save from
        ' running more than once.
        If bShown Then Exit Sub
        bShown = True
        oDO.SaveItemsToLordalia(colItems, bSentItemsFolder, 0)
        Me.Close()
    End Sub

    Private Sub fSave_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
