' Builds the Outlook ribbon XML from an embedded resource and answers the ribbon's callbacks. It
' swaps "LordaLia" in button labels, tips and image names for the add-in's branding string.
' GetImage maps the rebranded image name back to the tick-box picture. Ribbon_Load keeps the
' IRibbonUI so Invalidate can later make Office re-query a control. IsEnabled enables the find
' button only when exactly one mail item is in view and carries a nonzero LordaLiaDocID user
' property, and the action callbacks pass straight to Globals.ThisAddIn.
Imports System
Imports System.IO
Imports System.Drawing
Imports System.Reflection
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.XPath

<System.Runtime.InteropServices.ComVisible(True)> _
Public Class LordaLiaRibbon
    Implements Microsoft.Office.Core.IRibbonExtensibility

    ''' <summary>
    ''' Set only by Ribbon_Load, so it stays Nothing until then and any earlier Invalidate call
    ''' fails silently.
    ''' </summary>
    Private ribbon As Microsoft.Office.Core.IRibbonUI

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Takes Object and converts it with CStr, so callers may pass any value that converts to a
    ''' control id; every failure, including a Nothing ribbon, is swallowed.
    ''' </summary>
    Public Sub Invalidate(ByVal sControlName As Object)
        Try
            ribbon.InvalidateControl(CStr(sControlName))
        Catch ex As Exception

        End Try
    End Sub

#Region "IRibbonExtensibility Members"

    ''' <summary>
    ''' The ribbonID argument is ignored, so every ribbon gets the same XML. A missing tab, group,
    ''' button or attribute makes a lookup return Nothing, and the NullReferenceException that
    ''' follows is not caught here.
    ''' </summary>
    Public Function GetCustomUI(ByVal ribbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI

        Dim oButton As XmlElement
        Dim oGroup As XmlElement
        Dim oTab As XmlElement
        Dim oNamespaceManager As XmlNamespaceManager
        Dim oRoot As XmlElement
        Dim oTabs As XmlElement
        Dim oAttr As XmlAttribute
        ' Kept when Branding throws; replacing "LordaLia" with itself changes nothing, so the
        ' resource text is returned as written.
        Dim sBranding As String = "LordaLia"

        Try
            sBranding = Globals.ThisAddIn.moDL.Branding()
        Catch
        End Try

        ' If no resource matches, GetResourceText returns Nothing and LoadXml throws.
        Dim sXML As String = GetResourceText("NOutlookAddin2007.LordaLiaRibbon.xml")

        Dim oXmlDoc As New XmlDocument()
        oXmlDoc.LoadXml(sXML)
        oNamespaceManager = New XmlNamespaceManager(oXmlDoc.NameTable)
        ' XPath cannot match a default namespace without a prefix, so "c" is bound to the customUI
        ' namespace used by the resource.
        oNamespaceManager.AddNamespace("c", "http://schemas.microsoft.com/office/2006/01/customui")

        oRoot = oXmlDoc.SelectSingleNode("//c:ribbon", oNamespaceManager)
        oTabs = oRoot.SelectSingleNode("c:tabs", oNamespaceManager)
        oTab = oTabs.SelectSingleNode("c:tab[@idMso=""TabReadMessage""]", oNamespaceManager)
        ' Only the first group of each tab is searched, so every rebranded button must sit in that
        ' group.
        oGroup = oTab.SelectSingleNode("c:group", oNamespaceManager)
        oButton = oGroup.SelectSingleNode("c:button[@id=""btnReadSaveToLordalia""]", oNamespaceManager)
        SetButtonBranding(oButton, sBranding)

        oButton = oGroup.SelectSingleNode("c:button[@id=""btnReadFindInLordalia""]", oNamespaceManager)
        SetButtonBranding(oButton, sBranding)

        oButton = oGroup.SelectSingleNode("c:button[@id=""btnReadAboutLordaLia""]", oNamespaceManager)
        SetButtonBranding(oButton, sBranding)

        oButton = oGroup.SelectSingleNode("c:button[@id=""btnPreviousEmailLordaLia""]", oNamespaceManager)
        SetButtonBranding(oButton, sBranding)

        oButton = oGroup.SelectSingleNode("c:button[@id=""btnNextEmailLordaLia""]", oNamespaceManager)
        SetButtonBranding(oButton, sBranding)

        ' The group label is rebranded as well as its buttons.
        oAttr = oGroup.Attributes.GetNamedItem("label")
        ' Replace is case-sensitive, so only the exact spelling "LordaLia" is rebranded.
        oAttr.Value = Replace(oAttr.Value, "LordaLia", sBranding)

        ' The compose-mail tab gets the same treatment for its two buttons.
        oTab = oTabs.SelectSingleNode("c:tab[@idMso=""TabNewMailMessage""]", oNamespaceManager)
        oGroup = oTab.SelectSingleNode("c:group", oNamespaceManager)
        oButton = oGroup.SelectSingleNode("c:button[@id=""btnNewAddAttachment""]", oNamespaceManager)
        SetButtonBranding(oButton, sBranding)

        oButton = oGroup.SelectSingleNode("c:button[@id=""btnNewAboutLordalia""]", oNamespaceManager)
        SetButtonBranding(oButton, sBranding)

        oAttr = oGroup.Attributes.GetNamedItem("label")
        oAttr.Value = Replace(oAttr.Value, "LordaLia", sBranding)

        sXML = oXmlDoc.InnerXml

        Return sXML
    End Function

    ''' <summary>
    ''' All five attributes must exist on every button passed in; GetNamedItem gives Nothing for an
    ''' absent one, and the assignment then throws.
    ''' </summary>
    Private Sub SetButtonBranding(ByVal oButton As XmlElement, ByVal sBranding As String)
        Dim oAttr As XmlAttribute

        oAttr = oButton.Attributes.GetNamedItem("label")
        oAttr.Value = Replace(oAttr.Value, "LordaLia", sBranding)

        oAttr = oButton.Attributes.GetNamedItem("screentip")
        oAttr.Value = Replace(oAttr.Value, "LordaLia", sBranding)

        oAttr = oButton.Attributes.GetNamedItem("supertip")
        oAttr.Value = Replace(oAttr.Value, "LordaLia", sBranding)

        oAttr = oButton.Attributes.GetNamedItem("description")
        oAttr.Value = Replace(oAttr.Value, "LordaLia", sBranding)

        ' With branding "Acme", an image value of "LordaLia" becomes "Acme", which GetImage's
        ' Branding case maps back to the tick-box bitmap.
        oAttr = oButton.Attributes.GetNamedItem("image")
        oAttr.Value = Replace(oAttr.Value, "LordaLia", sBranding)
    End Sub

#End Region

    Public Sub Ribbon_Load(ByVal ribbonUI As Microsoft.Office.Core.IRibbonUI)
        ribbon = ribbonUI
    End Sub

    ''' <summary>
    ''' Unknown names and any exception yield a blank 32x32 bitmap, so the ribbon always receives an
    ''' image. The fixed names are tested first, so a branding string equal to one of them, say
    ''' "Find", gets that image instead.
    ''' </summary>
    Public Function GetImage(ByVal strImage As String) As Bitmap
        Try
            Select Case strImage
                Case "Checklist"
                    Return My.Resources.Checklist
                Case "LordaLia"
                    Return My.Resources.DTTickBoxesWhite64
                Case "Question"
                    Return My.Resources.QuestionMark
                Case "Find"
                    Return My.Resources.search128
                Case "PreviousArr"
                    Return My.Resources.PreviousArr
                Case "NextArr"
                    Return My.Resources.NextArr
                Case "DownArr"
                    Return My.Resources.DownArr
                Case "UpArr"
                    Return My.Resources.UpArr
                ' GetCustomUI rebrands the "LordaLia" image name with the labels.
                Case Globals.ThisAddIn.moDL.Branding()
                    Return My.Resources.DTTickBoxesWhite64
                Case Else
                    Return New Bitmap(32, 32)
            End Select
        Catch ex As Exception
            Return New Bitmap(32, 32)
        End Try
    End Function

    ''' <summary>
    ''' Only the two find-button ids are checked; every other control is always enabled.
    ''' </summary>
    Public Function IsEnabled(ByVal oCtl As IRibbonControl) As Boolean
        Select Case oCtl.Id.ToString
            Case "FindInLordaLia", "btnReadFindInLordalia"
                Return FindInLordaliaEnabled()
            Case Else
                Return True
        End Select
    End Function
    ''' <summary>
    ''' Looks for the item in this order: the active window's current item, then the explorer's
    ''' selection, then the active inspector's item. A non-mail item fails the MailItem assignment
    ''' inside a Try and leaves oItem Nothing, which disables the button.
    ''' </summary>
    Private Function FindInLordaliaEnabled()
        Dim iDocID As Integer
        Dim oExplorer As Outlook.Explorer = Nothing
        Dim oInspector As Outlook.Inspector
        Dim oItem As Outlook.MailItem
        Dim oSelection As Outlook.Selection = Nothing

        oInspector = Nothing
        oItem = Nothing
        Try
            oItem = Globals.ThisAddIn.Application.ActiveWindow.CurrentItem
        Catch ex As Exception
        End Try
        If oItem Is Nothing Then
            Try
                oExplorer = Globals.ThisAddIn.Application.ActiveExplorer
                oSelection = oExplorer.Selection
            Catch ex As Exception
                oExplorer = Nothing
            End Try

            If oSelection Is Nothing Then
                Try
                    oInspector = Globals.ThisAddIn.Application.ActiveInspector
                    oItem = oInspector.CurrentItem
                Catch ex As Exception
                End Try
            Else
                ' Zero or several selected items disable the button, with no fallback to the
                ' inspector.
                If oSelection.Count <> 1 Then Return False
                Try
                    oItem = oSelection.Item(1)
                Catch ex As Exception
                End Try
            End If
        End If

        If oItem Is Nothing Then Return False

        Dim oProperty As Outlook.UserProperty
        oProperty = Nothing
        Try
            oProperty = oItem.UserProperties.Item("LordaLiaDocID")
            If Not oProperty Is Nothing Then
                ' A stored "0" is treated the same as a missing property.
                If oProperty.Value = "0" Then oProperty = Nothing
            End If
        Catch ex As Exception
        End Try
        If oProperty Is Nothing Then Return False

        iDocID = 0
        Try
            ' "42" gives 42 and enables the button; a non-numeric value such as "abc" fails CInt,
            ' falls back to 0 and disables it.
            iDocID = CInt(oProperty.Value)
        Catch ex As Exception
            iDocID = 0
        End Try
        If iDocID = 0 Then Return False

        Return True
    End Function


#Region "Actions"
    ''' <summary>
    ''' Each action ignores oCtl, so one handler serves any control bound to it.
    ''' </summary>
    Public Sub About(ByVal oCtl As Microsoft.Office.Core.IRibbonControl)
        Globals.ThisAddIn.About()
    End Sub
    Public Sub AddAttachment(ByVal oCtl As Microsoft.Office.Core.IRibbonControl)
        Globals.ThisAddIn.AddAttachments()
    End Sub
    Public Sub Trawl(ByVal oCtl As Microsoft.Office.Core.IRibbonControl)
        Globals.ThisAddIn.Trawl()
    End Sub
    Public Sub SaveToLordalia(ByVal oCtl As Microsoft.Office.Core.IRibbonControl)
        Globals.ThisAddIn.SaveMailToLordaLia()
    End Sub
    Public Sub SaveCurrentToLordalia(ByVal oCtl As Microsoft.Office.Core.IRibbonControl)
        Globals.ThisAddIn.SaveOpenMailToLordaLia()
    End Sub
    Public Sub FindInLordalia(oCtl As Microsoft.Office.Core.IRibbonControl)
        Globals.ThisAddIn.FindInLordalia()
    End Sub
    Public Sub PreviousEmail(oCtl As Microsoft.Office.Core.IRibbonControl)
        Globals.ThisAddIn.PreviousEmail()
    End Sub
    Public Sub NextEmail(oCtl As Microsoft.Office.Core.IRibbonControl)
        Globals.ThisAddIn.NextEmail()
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Compares names case-insensitively and reads the first match to its end; the Using block
    ''' disposes the reader and its stream. Returns Nothing when no resource name matches.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            If [String].Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As StreamReader = New StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        Return Nothing
    End Function

#End Region

End Class
