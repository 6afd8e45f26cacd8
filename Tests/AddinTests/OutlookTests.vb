Imports System.Xml
Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' The Outlook add-in's jobs, run as Outlook runs them: one mailbox and one started add-in for all
''' tests (Globals takes one add-in a process), buttons pressed by the callbacks the ribbon XML names.
''' </summary>
<Collection("Client")>
Public Class OutlookTests
    Private Shared moApp As Outlook.Application
    Private Shared moAddIn As NOutlookAddin2007.ThisAddIn
    Private Shared moRibbon As IRibbonExtensibility
    Private Shared ReadOnly moXml As New XmlDocument
    Private Shared ReadOnly moInvalidated As New List(Of String)
    Private Shared msMailbox As String

    Private Class RibbonControl
        Implements IRibbonControl
        Public Property Id As String Implements IRibbonControl.Id
        Public ReadOnly Property Context As Object Implements IRibbonControl.Context
    End Class

    Private Class RibbonUI
        Implements IRibbonUI
        Public Sub Invalidate() Implements IRibbonUI.Invalidate
        End Sub
        Public Sub InvalidateControl(ByVal ControlID As String) Implements IRibbonUI.InvalidateControl
            moInvalidated.Add(ControlID)
        End Sub
    End Class

    ''' <summary>
    ''' Runs before every test, since xUnit builds a new instance for each one: the store, the
    ''' registry settings and the client are reset each time, but the mailbox, add-in, ribbon and
    ''' XML are set up only on the first run, when moApp is still Nothing.
    ''' </summary>
    Public Sub New()
        ResetStore()
        QuietSettings()
        StartClient()
        If moApp Is Nothing Then
            msMailbox = Path.Combine(Root, "mailbox")
            Directory.CreateDirectory(msMailbox)
            File.WriteAllText(Path.Combine(msMailbox, "account.txt"), "Test User <me@example.com>")
            moApp = New Outlook.Application(msMailbox)
            moAddIn = New NOutlookAddin2007.ThisAddIn(New Microsoft.Office.Tools.Outlook.Factory, moApp)
            moAddIn.Start()
            moRibbon = moAddIn.GetRibbonExtensibility()
            ' The Explorer ribbon XML is loaded once; its root onLoad attribute names the
            ' callback, and Press later reads each button's onAction from the same document.
            moXml.LoadXml(moRibbon.GetCustomUI("Microsoft.Outlook.Explorer"))
            ' Passing a RibbonUI gives the add-in the object whose InvalidateControl fills
            ' moInvalidated.
            CallByName(moRibbon, moXml.DocumentElement.GetAttribute("onLoad"), CallType.Method, New RibbonUI)
        End If
        ' Mail windows left open by an earlier test are closed without saving, so ActiveInspector
        ' starts empty; the cast expects each open inspector to hold a MailItem.
        For Each oIns As Outlook.Inspector In moApp.Inspectors
            CType(oIns.CurrentItem, Outlook.MailItem).Close(Outlook.OlInspectorClose.olDiscard)
        Next
    End Sub

    ' Presses a button as Office does: the callback named in the XML, on the ribbon object.
    Private Shared Function Press(ByVal sId As String, ParamArray aAnswers() As Action(Of Form)) As Dialogs
        ' The XPath matches an element of any kind with that id, and Single fails the test when
        ' the id is missing or appears twice.
        Dim oButton As XmlElement = moXml.SelectNodes("//*[@id='" & sId & "']").Cast(Of XmlElement).Single()
        ' The Dialogs timer must already run when the callback opens a modal dialog, so it is made
        ' before the call; its answers are used in the order given.
        Dim oDialogs As New Dialogs(aAnswers)
        CallByName(moRibbon, oButton.GetAttribute("onAction"), CallType.Method, New RibbonControl With {.Id = sId})
        ' After the callback returns, Done fails the test if an unexpected dialog came or a given
        ' answer was left unused.
        oDialogs.Done()
        Return oDialogs
    End Function

    Private Shared Function Enabled(ByVal sId As String) As Boolean
        ' IsEnabled is called by this fixed name, not by a getEnabled name taken from the XML.
        Return CBool(CallByName(moRibbon, "IsEnabled", CallType.Method, New RibbonControl With {.Id = sId}))
    End Function

    Private Shared Function Written(ByVal sSubject As String, ParamArray aAttachments() As String) As Outlook.MailItem
        Dim oMail As Outlook.MailItem = moApp.CreateItem(Outlook.OlItemType.olMailItem)
        oMail.Recipients.Add("bob@example.com")
        oMail.Subject = sSubject
        oMail.Body = "Body of " & sSubject
        ' Each attachment is written under Root with known text, e.g. "notes.txt" holds "text
        ' inside notes.txt", so a test can compare the stored copy.
        For Each sName As String In aAttachments
            Dim sFile As String = Path.Combine(Root, sName)
            File.WriteAllText(sFile, "text inside " & sName)
            oMail.Attachments.Add(sFile)
        Next
        Return oMail
    End Function

    Private Shared Function Sent(ByVal sSubject As String, ParamArray aAttachments() As String) As Outlook.MailItem
        Written(sSubject, aAttachments).Send()
        ' The sent copy is taken as the last item of Sent Items, not the written object, because
        ' the stamps the tests check are on that copy.
        Return moApp.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items.Cast(Of Outlook.MailItem).Last()
    End Function

    Private Shared Sub SelectMails(ParamArray aMails() As Outlook.MailItem)
        ' The explorer switches to the first mail's folder before selecting, so every mail passed
        ' must sit in that folder, and an empty array throws here.
        moApp.ActiveExplorer.CurrentFolder = aMails(0).Parent
        moApp.ActiveExplorer.Select(aMails)
    End Sub

    Private Shared Function Prop(ByVal oMail As Outlook.MailItem, ByVal sName As String) As String
        Dim oProp As Outlook.UserProperty = oMail.UserProperties(sName)
        ' A missing property gives Nothing, so a test can tell an unstamped mail from one stamped
        ' with an empty value.
        Return If(oProp Is Nothing, Nothing, CStr(oProp.Value))
    End Function

    Private Shared Function FiledMail(ByVal sSubject As String) As Outlook.MailItem
        Dim oMail As Outlook.MailItem = Sent(sSubject)
        SelectMails(oMail)
        ' Under QuietSettings the save asks nothing, so no answers are passed; in a freshly reset
        ' store the mail becomes document 1 in file 1.
        Press("SaveToLordaLia")
        Return oMail
    End Function

    <Fact>
    Public Sub FindButtonIsEnabledOnlyForOneFiledMailAndRefreshedOnSelection()
        Dim aMails() As Outlook.MailItem = {Sent("enabled 1"), Sent("enabled 2"), Sent("enabled 3"), Sent("enabled 4")}
        Dim aValues() As String = {"42", "abc", "0"}
        For i As Integer = 0 To 2
            ' The fourth mail gets no id; this test shows that only "42" enables Find, while
            ' "abc", "0" and a missing id do not.
            aMails(i).UserProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText).Value = aValues(i)
        Next
        ' The list is cleared first, so the Contains below proves that the selection change itself
        ' invalidated the button.
        moInvalidated.Clear()
        SelectMails(aMails(0))
        Assert.Contains("FindInLordaLia", moInvalidated)
        Assert.True(Enabled("FindInLordaLia"))
        For i As Integer = 1 To 3
            SelectMails(aMails(i))
            Assert.False(Enabled("FindInLordaLia"))
        Next
        ' Selecting the same mail twice still makes a two-item selection.
        SelectMails(aMails(0), aMails(0))
        Assert.False(Enabled("btnReadFindInLordalia"))
        Assert.Equal(64, CType(CallByName(moRibbon, "GetImage", CallType.Method, "LordaLia"), System.Drawing.Bitmap).Width)
    End Sub

    <Fact>
    Public Sub SavingTakesTheStoreBrandAndTheRibbonShowsIt()
        ' The brand is read from the store when saving, so the ribbon XML fetched again afterwards
        ' carries it, and it is also written to the registry's Branding value.
        ResetStore("CalveTra")
        FiledMail("brand")
        Dim sXml As String = moRibbon.GetCustomUI("Microsoft.Outlook.Explorer")
        Assert.Contains("label=""Save to CalveTra""", sXml)
        Assert.Contains("label=""CalveTra""", sXml)
        Assert.Equal(64, CType(CallByName(moRibbon, "GetImage", CallType.Method, "CalveTra"), System.Drawing.Bitmap).Width)
        Assert.Equal("CalveTra", Setting("Branding"))
        ' The brand is put back and a mail filed again, so the next GetCustomUI call must no
        ' longer contain the other brand.
        ResetStore()
        FiledMail("brand back")
        Assert.DoesNotContain("CalveTra", moRibbon.GetCustomUI("Microsoft.Outlook.Explorer"))
    End Sub

    <Fact>
    Public Sub AboutPutsBackAnInvalidWidthAndSavesTheSettings()
        Dim sPutBack As String = Nothing
        Press("AboutLordaLia", Sub(f)
                                   ' "12px" is not a valid width; after the first OK the same form
                                   ' is still used, and the box shows 150 again, read at the next
                                   ' line.
                                   f.Controls.Find("txtMinImageWidth", True)(0).Text = "12px"
                                   CType(f.Controls.Find("btnOk", True)(0), Button).PerformClick()
                                   sPutBack = f.Controls.Find("txtMinImageWidth", True)(0).Text
                                   ' A valid height and unchecked auto save, then a second OK,
                                   ' store imgminwidth 150, imgminheight 90 and AutoSaveSent 0.
                                   f.Controls.Find("txtMinImageHeight", True)(0).Text = "90"
                                   CType(f.Controls.Find("chkAutoSave", True)(0), CheckBox).Checked = False
                                   CType(f.Controls.Find("btnOk", True)(0), Button).PerformClick()
                               End Sub)
        Assert.Equal("150", sPutBack)
        Assert.Equal({150, 90, 0}, {CInt(Setting("imgminwidth")), CInt(Setting("imgminheight")), CInt(Setting("AutoSaveSent"))})
    End Sub

    <Fact>
    Public Sub SaveSelectedMailFilesItStampsItAndTellsLordaLia()
        ' The client log lines are counted first, so ClientSaid only looks at lines printed after
        ' this point.
        Dim nLines As Integer = ClientLines().Length
        Dim oMail As Outlook.MailItem = Sent("Quarterly report", "notes.txt")
        SelectMails(oMail)
        Press("SaveToLordaLia")
        Dim aDoc() As String = Documents().Single()
        ' Fields are document id 1, file id 1 (the store's CurrentFile), a key made of the sent
        ' time as yyyyMMddHHmmss followed by the account address, and the subject.
        Assert.Equal({"1", "1", oMail.SentOn.ToString("yyyyMMddHHmmss") & "me@example.com", "Quarterly report"}, aDoc.Take(4).ToArray())
        Dim sDocDir As String = Path.Combine(StorePath, "docs", "1")
        Assert.True(File.Exists(Path.Combine(sDocDir, aDoc(5))))
        ' aDoc(5) is the stored mail file, and an .html with the same base name holds the subject
        ' with each space written as &#32;.
        Assert.Contains("Quarterly&#32;report", File.ReadAllText(Path.Combine(sDocDir, Path.ChangeExtension(aDoc(5), ".html"))))
        ' The attachment is stored as "001" plus its name plus ".txt", e.g. notes.txt becomes
        ' 001notes.txt.txt.
        Assert.Equal("text inside notes.txt", File.ReadAllText(Path.Combine(sDocDir, "001notes.txt.txt")).Trim())
        Assert.True(ClientSaid(nLines, "4098: document 1 filed"))
        ' The stamps are kept with the mail: a new start of the mailbox sees them.
        Dim oAgain As Outlook.MailItem = New Outlook.Application(msMailbox).Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items.Cast(Of Outlook.MailItem).Single(Function(m) m.Subject = "Quarterly report")
        Assert.Equal({"1", "1", "General"}, {Prop(oAgain, "LordaLiaDocID"), Prop(oAgain, "LordaLiaWDID"), Prop(oAgain, "LordaLiaWDName")})
    End Sub

    <Fact>
    Public Sub UnsentItemsAnsweredNoFileOnlyTheSentOnes()
        Dim oDraft As Outlook.MailItem = Written("draft")
        oDraft.Save()
        Dim oSent As Outlook.MailItem = Sent("sent one")
        SelectMails(oSent)
        ' Select is called directly after SelectMails has shown Sent Items, so the draft and the
        ' sent mail are selected together.
        moApp.ActiveExplorer.Select(oDraft, oSent)
        ' Answering No to the unsent-items question files only the sent mail.
        Dim oDialogs As Dialogs = Press("SaveToLordaLia", Dialogs.Reply(MsgBoxResult.No))
        Assert.StartsWith("Unsent Items|", oDialogs.Seen(0))
        Assert.Equal({"sent one"}, Documents().Select(Function(d) d(3)))
        Press("SaveToLordaLia", Dialogs.Reply(MsgBoxResult.Yes))
        ' Yes files the draft too, and the sent mail a second time, so documents.txt holds three
        ' entries.
        Assert.Equal({"sent one", "draft", "sent one"}, Documents().Select(Function(d) d(3)))
        Press("SaveToLordaLia", Dialogs.Reply(MsgBoxResult.Cancel))
        Assert.Equal(3, Documents().Length)
    End Sub

    <Fact>
    Public Sub DeleteAfterSavingAskedOrTakenFromTheSettings()
        ' With DoNotAsk at 0 the delete question appears; ticking Delete, DoNotAsk and Retain and
        ' pressing OK moves the mail to Deleted Items after filing.
        Settings("DoNotAsk", 0)
        Dim oMail As Outlook.MailItem = Sent("delete me")
        SelectMails(oMail)
        Press("SaveToLordaLia", Dialogs.Click("btnOK", "chkDelete", True, "chkDoNotAsk", True, "chkRetain", True))
        Dim oDeleted As Outlook.MAPIFolder = moApp.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems)
        ' The deleted mail still carries its document id 1.
        Assert.Contains(oDeleted.Items.Cast(Of Outlook.MailItem), Function(m) m.Subject = "delete me" AndAlso Prop(m, "LordaLiaDocID") = "1")
        ' The ticked boxes are kept in the registry as DoNotAsk 1 and DeleteDefault 1.
        Assert.Equal({1, 1}, {CInt(Setting("DoNotAsk")), CInt(Setting("DeleteDefault"))})
        ' Not asked again, and deleted as the kept default says.
        Dim oSecond As Outlook.MailItem = Sent("delete me too")
        SelectMails(oSecond)
        Assert.Empty(Press("SaveToLordaLia").Seen)
        Assert.Contains(oDeleted.Items.Cast(Of Outlook.MailItem), Function(m) m.Subject = "delete me too")
        ' Cancelled: nothing is filed.
        Settings("DoNotAsk", 0)
        SelectMails(Sent("kept"))
        Press("SaveToLordaLia", Dialogs.Click("btnCancel"))
        ' Cancelling the question files nothing, so the count stays at the two earlier documents.
        Assert.Equal(2, Documents().Length)
    End Sub

    <Fact>
    Public Sub FocusSettingPostsOpenInsteadOfFiled()
        ' With this setting the client logs an open line for the document instead of a filed line.
        Settings("FocusLordaLiaAfterFiling", 1)
        Dim nLines As Integer = ClientLines().Length
        FiledMail("focus")
        Assert.True(ClientSaid(nLines, "4097: open document 1"))
    End Sub

    <Fact>
    Public Sub SaveOpenMailFilesTheMailInTheWindow()
        Dim oMail As Outlook.MailItem = Sent("open one")
        oMail.Display()
        ' The read-window button files the mail shown in the open inspector, not the explorer
        ' selection.
        Press("btnReadSaveToLordalia")
        Assert.Equal("open one", Documents().Single()(3))
        Assert.Equal("1", Prop(oMail, "LordaLiaDocID"))
    End Sub

    <Fact>
    Public Sub CheckFilingFindsAFiledMailAndFollowsItToAnotherFile()
        Dim oMail As Outlook.MailItem = FiledMail("trawled")
        ' Removing all three stamps makes the trawl find the mail in the store by its key alone;
        ' with DoNotAskTrawl at 1 it asks nothing.
        For Each sName As String In {"LordaLiaDocID", "LordaLiaWDID", "LordaLiaWDName"}
            oMail.UserProperties(sName).Delete()
        Next
        oMail.Save()
        Press("TrawlLordaLia")
        Assert.Equal({"1", "1", "General"}, {Prop(oMail, "LordaLiaDocID"), Prop(oMail, "LordaLiaWDID"), Prop(oMail, "LordaLiaWDName")})
        ' Document 1 now sits in file 2, which the store's files.txt names Archive.
        MoveDocument("1", "2")
        Settings("DoNotAskTrawl", 0)
        ' With DoNotAskTrawl at 0 the trawl asks first; OK lets it update the file id and file
        ' name on the mail.
        Press("TrawlLordaLia", Dialogs.Click("btnOK"))
        Assert.Equal({"1", "2", "Archive"}, {Prop(oMail, "LordaLiaDocID"), Prop(oMail, "LordaLiaWDID"), Prop(oMail, "LordaLiaWDName")})
        ' A non-numeric id set by hand stays unchanged when the trawl question is cancelled.
        oMail.UserProperties("LordaLiaDocID").Value = "abc"
        Press("TrawlLordaLia", Dialogs.Click("btnCancel"))
        Assert.Equal("abc", Prop(oMail, "LordaLiaDocID"))
    End Sub

    <Fact>
    Public Sub FindPostsTheDocumentOrAsksForAFiledMail()
        Dim nLines As Integer = ClientLines().Length
        FiledMail("find me")
        Press("FindInLordaLia")
        ' The posted line carries the subject and the file id and name.
        Assert.True(ClientSaid(nLines, "4097: open document 1 - ""find me"" in file 1 General"))
        SelectMails(Sent("never filed"))
        ' A mail that was never filed gets a message box instead, answered OK.
        Dim oDialogs As Dialogs = Press("FindInLordaLia", Dialogs.Reply(MsgBoxResult.Ok))
        Assert.Contains("Please select a document that has been stored in LordaLia.", oDialogs.Seen(0))
    End Sub

    <Fact>
    Public Sub FindStartsLordaLiaWhenItIsNotRunning()
        FiledMail("start it")
        ' With no client left, the add-in finds no process by that name; the assert stops a client
        ' from another run from hiding the login question.
        StopClient()
        Assert.True(Diagnostics.Process.GetProcessesByName("lordalia").Length = 0, "A LordaLia client of another run is running here, and the add-in looks for LordaLia by process name.")
        ' Yes starts the client; WaitForClient confirms it registered its window, and StopClient
        ' leaves mnClient at 0, so the next constructor starts a fresh client.
        Dim oDialogs As Dialogs = Press("FindInLordaLia", Dialogs.Reply(MsgBoxResult.Yes))
        Assert.Contains("Do you wish to Login now?", oDialogs.Seen(0))
        WaitForClient()
        StopClient()
    End Sub

    <Fact>
    Public Sub PreviousAndNextCloseTheMailAndPostItsDocument()
        Dim nLines As Integer = ClientLines().Length
        Dim oMail As Outlook.MailItem = FiledMail("walk")
        oMail.Display()
        Press("btnPreviousEmailLordaLia")
        ' Previous closes the mail window, so no inspector stays active.
        Assert.Null(moApp.ActiveInspector)
        Assert.True(ClientSaid(nLines, "4101: previous email from document 1"))
        ' The mail is displayed again because Previous closed it.
        oMail.Display()
        Press("btnNextEmailLordaLia")
        Assert.True(ClientSaid(nLines, "4102: next email from document 1"))
    End Sub

    <Fact>
    Public Sub AddAttachmentsAttachesThePickedStoredDocument()
        FiledMail("stored mail")
        Dim oNew As Outlook.MailItem = Written("with attachment")
        oNew.Display()
        Press("btnNewAddAttachment", Sub(f)
                                         ' The first stored document is checked and OK attaches
                                         ' it, under the same file name as in the store.
                                         CType(f.Controls.Find("lstDocuments", True)(0), CheckedListBox).SetItemChecked(0, True)
                                         CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                     End Sub)
        Assert.Equal(Documents().Single()(5), oNew.Attachments(1).FileName)
    End Sub

    <Fact>
    Public Sub SentReplyIsFiledWithTheDocumentItAnswers()
        Dim oInbox As Outlook.MAPIFolder = moApp.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
        ' Receiving a MsgKit .msg places the mail in the Inbox; it is filed as document 1 in file
        ' 1, then moved to file 2.
        Dim oOriginal As Outlook.MailItem = oInbox.Receive(MakeMsg("Question", "alice@example.com", "Alice"))
        SelectMails(oOriginal)
        Press("SaveToLordaLia")
        MoveDocument("1", "2")
        ' AutoSaveSent 1 makes sending file the reply; the Dialogs created around Send has no
        ' answers, so any dialog fails the test.
        Settings("AutoSaveSent", 1)
        Dim oReply As Outlook.MailItem = oOriginal.Reply()
        oReply.Body = "An answer"
        Dim oDialogs As New Dialogs()
        oReply.Send()
        oDialogs.Done()
        ' The reply becomes document 2 and is filed in file 2, where the document it answers now
        ' sits.
        Dim aReplyDoc() As String = Documents().Single(Function(d) d(0) = "2")
        Assert.Equal({"2", "RE: Question"}, {aReplyDoc(1), aReplyDoc(3)})
        Assert.Equal("2", Prop(oOriginal, "LordaLiaWDID"))
        Assert.Equal("2", Prop(moApp.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items.Cast(Of Outlook.MailItem).Last(), "LordaLiaDocID"))
    End Sub

    <Fact>
    Public Sub FilingKeyIsSentTimeAndSenderAddressCutAt64()
        Dim oInbox As Outlook.MAPIFolder = moApp.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
        ' 60 x's plus "@example.com" is 72 characters; the key keeps the first 50, and with the
        ' 14-digit time that makes 64.
        Dim sLong As String = New String("x"c, 60) & "@example.com"
        Dim aMails() As Outlook.MailItem = {oInbox.Receive(MakeMsg("brackets Ж", "Bob Smith <bob@example.com>", "Bob Smith")),
                                            oInbox.Receive(MakeMsg("no address", "", "Nobody Known")),
                                            oInbox.Receive(MakeMsg("long", sLong, "Long"))}
        SelectMails(aMails)
        Press("SaveToLordaLia")
        ' All three mails share MakeMsg's sent time of 2024-03-04 17:06:07, so only the sender
        ' part differs.
        Assert.Equal({"20240304170607bob@example.com", "20240304170607Nobody Known", "20240304170607" & sLong.Substring(0, 50)},
                     Documents().Select(Function(d) d(2)))
        ' The header of the filed HTML gives the afternoon time and the subject's Unicode value.
        Dim sHtml As String = File.ReadAllText(Path.Combine(StorePath, "docs", "1", Path.ChangeExtension(Documents()(0)(5), ".html")))
        Assert.Contains("2024&#32;17:06:07", sHtml)
        Assert.Contains("brackets&#32;&#1046;", sHtml)
        ' Check filing builds the same keys, so it finds each of them again.
        For Each oMail As Outlook.MailItem In aMails
            ' Only the document id is removed; the trawl refills 1, 2 and 3 in the order the mails
            ' were filed.
            oMail.UserProperties("LordaLiaDocID").Delete()
        Next
        Press("TrawlLordaLia")
        Assert.Equal({"1", "2", "3"}, aMails.Select(Function(m) Prop(m, "LordaLiaDocID")))
    End Sub

    <Fact>
    Public Sub ShutdownDisconnectsAndTheNextJobConnectsAgain()
        Dim nLines As Integer = ClientLines().Length
        FiledMail("after shutdown")
        ' After Stop disconnects, the next Find must connect again by itself to post its line.
        moAddIn.Stop()
        Press("FindInLordaLia")
        Assert.True(ClientSaid(nLines, "4097: open document 1"))
    End Sub
End Class
