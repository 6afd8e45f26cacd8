Imports Microsoft.Office.Interop

''' <summary>
''' The class Word loads. Startup makes the filing object; the ribbon hands itself over when it
''' loads, and the brand is put on it once both are there.
''' </summary>
Public Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    Friend Application As Word.Application
    Friend moDL As BranoLix.LordaliaWord
    Private moRibbon As LordaLiaRibbon

    Public Sub New(ByVal oFactory As Microsoft.Office.Tools.Word.Factory, ByVal oApplication As Word.Application)
        Globals.Factory = oFactory
        ' Setting Globals.ThisAddIn first lets LordaLiaRibbon_Load reach this instance through
        ' Globals.ThisAddIn.
        Globals.ThisAddIn = Me
        Application = oApplication
    End Sub

    Friend Property oRibbon() As LordaLiaRibbon
        Get
            Return moRibbon
        End Get
        Set(ByVal value As LordaLiaRibbon)
            moRibbon = value
            ' LordaLiaRibbon_Load calls this setter. Startup and the ribbon's Load can come in
            ' either order, so both call SetBranding, and whichever comes second passes the guard.
            SetBranding()
        End Set
    End Property

    Private Sub SetBranding()
        ' Branding needs the ribbon's controls and moDL.Branding. If either is still Nothing, this
        ' returns, and the later of the two calls applies the brand.
        If moRibbon IsNot Nothing AndAlso moDL IsNot Nothing Then
            moRibbon.SetBranding()
        End If
    End Sub

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup
        moDL = New BranoLix.LordaliaWord(My.Application.Info.Version.ToString, Application)
        SetBranding()
    End Sub

    Private Sub ThisAddIn_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
        moDL.CloseAddin()
    End Sub

    Protected Overrides Function CreateRibbonObjects() As Microsoft.Office.Tools.Ribbon.RibbonBase()
        ' Returns a new ribbon without keeping it. moRibbon is set only when that ribbon's Load
        ' handler assigns oRibbon.
        Return New Microsoft.Office.Tools.Ribbon.RibbonBase() {New LordaLiaRibbon}
    End Function

    Public Sub About()
        moDL.About()
    End Sub

    Public Sub SaveToLordalia()
        moDL.SaveToLordaLia()
    End Sub
End Class

Friend NotInheritable Class Globals

    ''' <summary>
    ''' Shared, so this one add-in instance is reachable from any code through Globals.ThisAddIn.
    ''' </summary>
    Private Shared _ThisAddIn As ThisAddIn
    Private Shared _factory As Microsoft.Office.Tools.Word.Factory
    Private Shared _ThisRibbonCollection As ThisRibbonCollection

    Friend Shared Property ThisAddIn() As ThisAddIn
        Get
            Return _ThisAddIn
        End Get
        Set(ByVal value As ThisAddIn)
            _ThisAddIn = value
        End Set
    End Property

    Friend Shared Property Factory() As Microsoft.Office.Tools.Word.Factory
        Get
            Return _factory
        End Get
        Set(ByVal value As Microsoft.Office.Tools.Word.Factory)
            _factory = value
            ' A new factory drops the cached collection, so the next read of Ribbons rebuilds it
            ' from this factory.
            _ThisRibbonCollection = Nothing
        End Set
    End Property

    Friend Shared ReadOnly Property Ribbons() As ThisRibbonCollection
        Get
            If _ThisRibbonCollection Is Nothing Then
                ' Built lazily on the first read. Factory must be set first, because a Nothing
                ' _factory makes this line throw.
                _ThisRibbonCollection = New ThisRibbonCollection(_factory.GetRibbonFactory)
            End If
            Return _ThisRibbonCollection
        End Get
    End Property
End Class
