<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LordaLiaRibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list. This must be
    'retained for the design manager.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso (components IsNot Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Tab1 = Me.Factory.CreateRibbonTab
        Me.grpLordaLia = Me.Factory.CreateRibbonGroup
        Me.btnAddToLordalia = Me.Factory.CreateRibbonButton
        Me.btnAbout = Me.Factory.CreateRibbonButton
        Me.Tab1.SuspendLayout()
        Me.grpLordaLia.SuspendLayout()
        '
        'Tab1
        '
        Me.Tab1.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.Tab1.ControlId.OfficeId = "TabHome"
        Me.Tab1.Groups.Add(Me.grpLordaLia)
        Me.Tab1.Label = "TabHome"
        Me.Tab1.Name = "Tab1"
        '
        'grpLordaLia
        '
        Me.grpLordaLia.Items.Add(Me.btnAddToLordalia)
        Me.grpLordaLia.Items.Add(Me.btnAbout)
        Me.grpLordaLia.Label = "LordaLia"
        Me.grpLordaLia.Name = "grpLordaLia"
        Me.grpLordaLia.Position = Me.Factory.RibbonPosition.AfterOfficeId("GroupClipboard")
        '
        'btnAddToLordalia
        '
        Me.btnAddToLordalia.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnAddToLordalia.Image = My.Resources.Resources.DTTickBoxesWhite64
        Me.btnAddToLordalia.Label = "Save to LordaLia"
        Me.btnAddToLordalia.Name = "btnAddToLordalia"
        Me.btnAddToLordalia.ShowImage = True
        '
        'btnAbout
        '
        Me.btnAbout.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnAbout.Image = My.Resources.Resources.QuestionMark
        Me.btnAbout.Label = "About LordaLia"
        Me.btnAbout.Name = "btnAbout"
        Me.btnAbout.ShowImage = True
        '
        'LordaLiaRibbon
        '
        Me.Name = "LordaLiaRibbon"
        Me.RibbonType = "Microsoft.Word.Document"
        Me.Tabs.Add(Me.Tab1)
        Me.Tab1.ResumeLayout(False)
        Me.Tab1.PerformLayout()
        Me.grpLordaLia.ResumeLayout(False)
        Me.grpLordaLia.PerformLayout()

    End Sub
    Friend WithEvents Tab1 As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents grpLordaLia As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents btnAddToLordalia As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnAbout As Microsoft.Office.Tools.Ribbon.RibbonButton

End Class

Partial Class ThisRibbonCollection

    <System.Diagnostics.DebuggerNonUserCode()> _
    Friend ReadOnly Property Ribbon1() As LordaLiaRibbon
        Get
            Return Me.GetRibbon(Of LordaLiaRibbon)()
        End Get
    End Property
End Class
