Partial Public Class LordaLiaRibbon
    ''' <summary>
    ''' Rewrites the LordaLia name in button and group text with the add-in's brand. If reading the
    ''' brand throws, "LordaLia" is kept and nothing changes.
    ''' </summary>
    Public Sub SetBranding()
        Dim sBrand As String = "LordaLia"
        'SetBranding
        Try
            sBrand = Globals.ThisAddIn.moDL.Branding
        Catch
        End Try
        ' Only this brand swaps the icon; other brands keep the LordaLia image.
        If sBrand = "CalveTra" Then
            'then Replace - set 64x64 icon to CalveTra rather than LordaLia
            Me.btnAddToLordalia.Image = My.Resources.OB64
        End If
        If sBrand <> "LordaLia" Then
            ' Replace changes every "LordaLia" in the text, so a second call finds none left and
            ' changes nothing.
            Me.btnAddToLordalia.Label = Replace(Me.btnAddToLordalia.Label, "LordaLia", sBrand)
            Me.btnAddToLordalia.Description = Replace(Me.btnAddToLordalia.Description, "LordaLia", sBrand)
            Me.btnAddToLordalia.ScreenTip = Replace(Me.btnAddToLordalia.ScreenTip, "LordaLia", sBrand)
            Me.btnAddToLordalia.SuperTip = Replace(Me.btnAddToLordalia.SuperTip, "LordaLia", sBrand)
            Me.btnAbout.Label = Replace(Me.btnAbout.Label, "LordaLia", sBrand)
            Me.btnAbout.Description = Replace(Me.btnAbout.Description, "LordaLia", sBrand)
            Me.btnAbout.ScreenTip = Replace(Me.btnAbout.ScreenTip, "LordaLia", sBrand)
            Me.btnAbout.SuperTip = Replace(Me.btnAbout.SuperTip, "LordaLia", sBrand)
            Me.grpLordaLia.Label = Replace(Me.grpLordaLia.Label, "LordaLia", sBrand)
        End If
    End Sub
    Private Sub LordaLiaRibbon_Load(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonUIEventArgs) Handles Me.Load
        Globals.ThisAddIn.oRibbon = Me
    End Sub

    Private Sub btnAbout_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnAbout.Click
        Globals.ThisAddIn.About()
    End Sub

    Private Sub btnAddToLordalia_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnAddToLordalia.Click
        Globals.ThisAddIn.SaveToLordalia()
    End Sub
End Class
