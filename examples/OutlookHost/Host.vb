' Host example: plays Outlook for the Outlook add-in. It opens the mailbox folder named on the
' command line with the Outlook stand-in, starts the add-in as Office does, loads its ribbon XML
' and then reads commands, one a line (type "help").
Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook

Module Host

    ''' <summary>
    ''' moApp, moRibbon and moXml are set once in Main before the command loop; moNew holds the mail
    ''' being composed from "new" or "reply" until "send".
    ''' </summary>
    Private moApp As Outlook.Application
    Private moRibbon As IRibbonExtensibility
    Private moXml As XmlDocument
    Private moNew As Outlook.MailItem

    ''' <summary>
    ''' This is passed to ribbon callbacks; only Id is set, and Context is always Nothing.
    ''' </summary>
    Private Class Control
        Implements IRibbonControl
        Public Sub New(ByVal sId As String)
            Id = sId
        End Sub
        Public ReadOnly Property Id As String Implements IRibbonControl.Id
        Public ReadOnly Property Context As Object Implements IRibbonControl.Context
    End Class

    ''' <summary>
    ''' This is handed to the onLoad callback; Invalidate does nothing, and InvalidateControl only
    ''' prints the control id.
    ''' </summary>
    Private Class RibbonUI
        Implements IRibbonUI
        Public Sub Invalidate() Implements IRibbonUI.Invalidate
        End Sub
        Public Sub InvalidateControl(ByVal ControlID As String) Implements IRibbonUI.InvalidateControl
            Console.WriteLine("(ribbon: " & ControlID & " refreshed)")
        End Sub
    End Class

    <STAThread>
    Sub Main(ByVal args() As String)
        moApp = New Outlook.Application(If(args.Length > 0, args(0), "mailbox"))
        Dim oAddIn As New NOutlookAddin2007.ThisAddIn(New Microsoft.Office.Tools.Outlook.Factory, moApp)
        oAddIn.Start()
        moRibbon = oAddIn.GetRibbonExtensibility()
        moXml = New XmlDocument
        ' The XML for the explorer ribbon is kept in moXml, and every later button lookup and
        ' every getEnabled, loadImage and onAction method name is read from it.
        moXml.LoadXml(moRibbon.GetCustomUI("Microsoft.Outlook.Explorer"))
        ' The root element's onLoad attribute names the method, and CallByName calls it on
        ' moRibbon with a new RibbonUI.
        CallByName(moRibbon, moXml.DocumentElement.GetAttribute("onLoad"), CallType.Method, New RibbonUI)
        Console.WriteLine("Mailbox " & moApp.MailboxPath & ", folder " & moApp.ActiveExplorer.CurrentFolder.Name & ". Type help.")

        Dim sLine As String = Console.ReadLine()
        ' The loop ends at end of input, when ReadLine returns Nothing, or on "quit"; an exception
        ' from any command is printed and the loop goes on, so a bad index does not end the
        ' session.
        While sLine IsNot Nothing AndAlso sLine.Trim <> "quit"
            Try
                Run(sLine.Trim)
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
            sLine = Console.ReadLine()
        End While
        oAddIn.Stop()
    End Sub

    Private Function Mail(ByVal sIndex As String) As Outlook.MailItem
        ' The typed number goes straight to the 1-based Items collection, so it matches the
        ' numbers "list" prints, which also start at 1.
        Return CType(moApp.ActiveExplorer.CurrentFolder.Items(CInt(sIndex)), Outlook.MailItem)
    End Function

    Private Sub Run(ByVal sLine As String)
        ' The line splits at its first space: "reply 3" gives sCmd "reply" and sArg "3", and
        ' "list" gives sArg "".
        Dim nSpace As Integer = sLine.IndexOf(" ")
        Dim sCmd As String = If(nSpace < 0, sLine, sLine.Substring(0, nSpace))
        Dim sArg As String = If(nSpace < 0, "", sLine.Substring(nSpace + 1).Trim)
        Select Case sCmd
            Case "list"
                Dim i As Integer = 0
                For Each oMail As Outlook.MailItem In moApp.ActiveExplorer.CurrentFolder.Items
                    i += 1
                    ' SentOn is shown only when Sent is true; Prop prints "-" for a custom
                    ' property the mail lacks.
                    Console.WriteLine(i & ". " & oMail.Subject & " | " & oMail.SenderName & " | " & If(oMail.Sent, oMail.SentOn.ToString("yyyy-MM-dd HH:mm"), "unsent") &
                                      " | DocID=" & Prop(oMail, "LordaLiaDocID") & " WDID=" & Prop(oMail, "LordaLiaWDID") & " WDName=" & Prop(oMail, "LordaLiaWDName"))
                Next
            Case "folder"
                moApp.ActiveExplorer.CurrentFolder = moApp.GetFolder(sArg)
            Case "select"
                ' "select 1  3" splits into "1", "" and "3"; the empty piece is dropped, so mails
                ' 1 and 3 are selected.
                moApp.ActiveExplorer.Select(sArg.Split(" "c).Where(Function(s) s <> "").Select(Function(s) CObj(Mail(s))).ToArray())
            Case "open"
                Mail(sArg).Display()
            Case "close"
                ' With no inspector open, ActiveInspector is Nothing, and the resulting error is
                ' printed by the loop in Main.
                CType(moApp.ActiveInspector.CurrentItem, Outlook.MailItem).Close(Outlook.OlInspectorClose.olDiscard)
            Case "new", "reply"
                ' Both branches set moNew, which "to", "subject", "body", "attach" and "send" then
                ' act on; used before any "new" or "reply", they hit Nothing and the error is
                ' printed.
                moNew = If(sCmd = "new", moApp.CreateItem(Outlook.OlItemType.olMailItem), Mail(sArg).Reply())
                moNew.Display()
            Case "to"
                moNew.Recipients.Add(sArg)
            Case "subject"
                moNew.Subject = sArg
            Case "body"
                moNew.Body = sArg
            Case "attach"
                moNew.Attachments.Add(sArg)
            Case "send"
                moNew.Send()
                ' After sending, moNew is cleared, so compose commands fail until a new mail is
                ' started.
                moNew = Nothing
            Case "buttons"
                For Each oButton As XmlElement In Buttons()
                    Dim sEnabled As String = oButton.GetAttribute("getEnabled")
                    ' A button with no getEnabled attribute counts as enabled; otherwise the named
                    ' callback gets a Control carrying the button's id, and its result goes
                    ' through CBool.
                    Dim bEnabled As Boolean = sEnabled = "" OrElse CBool(CallByName(moRibbon, sEnabled, CallType.Method, New Control(oButton.GetAttribute("id"))))
                    ' Each image comes from the root's loadImage callback, given the button's
                    ' image attribute.
                    Dim oImage As System.Drawing.Bitmap = CallByName(moRibbon, moXml.DocumentElement.GetAttribute("loadImage"), CallType.Method, oButton.GetAttribute("image"))
                    Console.WriteLine(oButton.GetAttribute("id") & ": """ & oButton.GetAttribute("label") & """" & If(bEnabled, "", " (disabled)") &
                                      " image " & oButton.GetAttribute("image") & " " & oImage.Width & "x" & oImage.Height)
                Next
            Case "click"
                ' Only buttons on the tab of the window in front can be clicked, so an id from
                ' another tab prints "no button".
                Dim oButton As XmlElement = Buttons().FirstOrDefault(Function(b) b.GetAttribute("id") = sArg)
                If oButton Is Nothing Then
                    Console.WriteLine("no button " & sArg & " here")
                Else
                    CallByName(moRibbon, oButton.GetAttribute("onAction"), CallType.Method, New Control(sArg))
                End If
            Case Else
                Console.WriteLine("commands: list, folder NAME, select N [N...], open N, close, new, reply N, to ADDRESS, subject TEXT, body TEXT, attach FILE, send, buttons, click BUTTONID, quit")
        End Select
    End Sub

    ' The buttons of the window in front: a mail being written, a mail open for reading, or the explorer.
    Private Function Buttons() As IEnumerable(Of XmlElement)
        ' With no inspector open, the explorer tab is used; an open sent mail selects the reading
        ' tab, and an unsent one the compose tab.
        Dim sTab As String = "TabMail"
        If moApp.ActiveInspector IsNot Nothing Then
            sTab = If(CType(moApp.ActiveInspector.CurrentItem, Outlook.MailItem).Sent, "TabReadMessage", "TabNewMailMessage")
        End If
        ' local-name() matches tab and button elements whatever their XML namespace, and the //
        ' below the tab finds buttons at any depth, such as inside groups.
        Return moXml.SelectNodes("//*[local-name()='tab'][@idMso='" & sTab & "']//*[local-name()='button']").Cast(Of XmlElement)()
    End Function

    Private Function Prop(ByVal oMail As Outlook.MailItem, ByVal sName As String) As String
        Dim oProp As Outlook.UserProperty = oMail.UserProperties(sName)
        Return If(oProp Is Nothing, "-", CStr(oProp.Value))
    End Function
End Module
