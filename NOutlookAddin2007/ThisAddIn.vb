Imports Microsoft.Office.Interop

''' <summary>
''' The class Outlook loads. Startup makes the filing object, the ribbon goes to Outlook through
''' CreateRibbonExtensibilityObject, and each ribbon action is handed on to the filing object.
''' </summary>
Public Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    Friend Application As Outlook.Application
    ''' <summary>
    ''' Set only in Startup. Shutdown and every action method call through it, and LordaLiaRibbon
    ''' reads its Branding through Globals.ThisAddIn, so it is Nothing until Startup has run.
    ''' </summary>
    Friend moDL As BranoLix.LordaliaOutlook
    Private moRibbon As LordaLiaRibbon
    ''' <summary>
    ''' WithEvents lets moExplorer_SelectionChange handle this explorer's SelectionChange. It is
    ''' bound once in Startup to whichever explorer is active at that moment.
    ''' </summary>
    Private WithEvents moExplorer As Outlook.Explorer

    Public Sub New(ByVal oFactory As Microsoft.Office.Tools.Outlook.Factory, ByVal oApplication As Outlook.Application)
        Globals.Factory = oFactory
        ' Globals.ThisAddIn is set here, before Startup, so the ribbon's callbacks can reach this
        ' instance.
        Globals.ThisAddIn = Me
        Application = oApplication
    End Sub

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup
        moDL = New BranoLix.LordaliaOutlook(My.Application.Info.Version.ToString, Application)
        moExplorer = Application.ActiveExplorer
    End Sub

    Private Sub ThisAddIn_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
        moDL.CloseAddin()
    End Sub

    Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        ' Kept so that SelectionChange can invalidate controls. Until Outlook calls this, moRibbon
        ' is Nothing and the handler below does nothing.
        moRibbon = New LordaLiaRibbon
        Return moRibbon
    End Function

    ' The find buttons are enabled only for a single filed mail, so they are asked again.
    Private Sub moExplorer_SelectionChange() Handles moExplorer.SelectionChange
        If moRibbon IsNot Nothing Then
            ' Outlook then calls IsEnabled again for this id, which rechecks the current item.
            moRibbon.Invalidate("FindInLordaLia")
        End If
    End Sub

    Friend Function GetFormRegions() As IList(Of Microsoft.Office.Tools.Outlook.IFormRegion)
        Return New List(Of Microsoft.Office.Tools.Outlook.IFormRegion)
    End Function

    Friend Function GetFormRegions(ByVal oWindow As Object, ByVal oType As System.Type) As Object
        ' Creates an instance of oType and passes the empty list from the overload above as its
        ' only constructor argument.
        Return Activator.CreateInstance(oType, GetFormRegions())
    End Function

    Public Sub About()
        moDL.About()
    End Sub

    Public Sub AddAttachments()
        moDL.AddAttachmentsFromLordaLia()
    End Sub

    Public Sub Trawl()
        moDL.CheckMailInLordalia(False, False)
    End Sub

    Public Sub SaveMailToLordaLia()
        moDL.SaveMailToLordalia()
    End Sub

    Public Sub SaveOpenMailToLordaLia()
        moDL.SaveOpenMailToLordalia()
    End Sub

    Public Sub FindInLordalia()
        moDL.FindMailInLordalia()
    End Sub

    Public Sub PreviousEmail()
        moDL.PreviousEmail()
    End Sub

    Public Sub NextEmail()
        moDL.NextEmail()
    End Sub
End Class
