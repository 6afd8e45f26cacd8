' Files a batch of Outlook mail items through the component held in moDTSling. Each item is saved
' as a .msg and parsed again with the OutlookStorage parser. The result becomes an HTML copy plus
' sender, recipients, subject, body text and a message key, stored under a timestamped temp folder
' with one numbered subfolder per item. The messages and their attachments are queued with
' AddMsgFile and AddAttachment, and a single DoDTSling call then files them all. Registry values
' and an optional fQuestion dialog decide logging, focus and later deletion. After filing, items
' are tagged with ID and name user properties; missing IDs or a failed filing end in
' CheckMailInLordalia(True, True).
Imports iwantedue.Outlook
Imports iwantedue.TextTruncater
Imports iwantedue.OutlookStorage
Imports System.Runtime.InteropServices.Marshal
Imports System.Text
Imports Microsoft.Office.Interop
Imports System.IO

Partial Public Class LordaliaOutlook

    ''' <summary>
    ''' Saves each mail item in colItems (1-based) to a temp folder and hands them to moDTSling for
    ''' filing. If filing succeeds, it tags each item with LordaLiaDocID, LordaLiaWDID and
    ''' LordaLiaWDName. Tagged items can then be deleted.
    ''' </summary>
    Friend Sub SaveItemsToLordalia(ByVal colItems As Collection, ByVal bSentItemsFolder As Boolean, ByVal nPreselected As Integer)

        ' Returns at once while DTDocsRunning reports True, before any component, temp folder or
        ' dialog is created.
        If DTDocsRunning() Then Exit Sub

        ' bDoNotAsk is inverted against its registry name: True means the fQuestion dialog is
        ' shown, False means it is skipped.
        Dim bCancelled, bDelDefault, bLogSaveToExist, bDoNotAsk, bAsk, bDoIt, bFocus, bWasVis As Boolean
        Dim colItemsAtt As Collection
        Dim nValue, l, nAtt, nDocID, nFileID As Integer
        Dim oReg As Microsoft.Win32.RegistryKey

        ' moDTSling is created only when the class field is empty, so later calls reuse the same
        ' instance; ClearMessages below resets it for each run.
        If moDTSling Is Nothing Then
            Try
                moDTSling = New WL.DTSling()
            Catch ex1 As Exception
                MsgBox("Cannot create " + gsBranding + " Component: " + ex1.ToString() + " - " + ex1.Message)
                Exit Sub
            End Try
        End If
        ' msCoName is read from moDTSling only while it is still empty, so the first successful
        ' read is kept for later runs.
        If msCoName = "" Then
            msCoName = moDTSling.CoName()
        End If

        ' colItemsAtt gathers only items whose tagging reached the final Save, and it is the only
        ' list used for deletion at the end.
        colItemsAtt = New Collection()
        moDTSling.ClearMessages()

        ' Builds a yyyyMMddHHmmss stamp by padding each part to two digits: month 3 gives 100 + 3
        ' = 103, and Right(…, 2) gives "03"; hour 9 gives "09" the same way.
        Dim sExt As String = Now.Year.ToString & Right((100 + Now.Month).ToString, 2) & Right((100 + Now.Day).ToString, 2) & Right((100 + Now.Hour).ToString, 2) & Right((100 + Now.Minute).ToString, 2) & Right((100 + Now.Second).ToString, 2)

        ' Directory.CreateDirectory succeeds when the folder already exists, so two runs started
        ' in the same second write into one WDDTSave folder.
        Dim sPath As String = System.IO.Path.GetTempPath()
        If Right(sPath, 1) <> "\" Then sPath = sPath & "\"
        sPath = sPath & "WDDTSave" & sExt
        Directory.CreateDirectory(sPath)
        Dim sDefFile As String = sPath & ".txt"

        'get the registry entries
        oReg = GetLordaliaWDRegistryKey()
        ' With no registry key, defaults apply and no question is asked, because the dialog is
        ' only reached in the Else branch, even though bDoNotAsk is set True here.
        If oReg Is Nothing Then
            'no registry settings found
            'delete items defaults to off
            bDelDefault = False
            'assume we want to be asked each time
            bDoNotAsk = True
            bLogSaveToExist = False
            bFocus = False
        Else
            'Branding
            If CStr(moDTSling.Branding()) <> gsBranding Then
                ' The branding reported by moDTSling takes precedence: it is written back to the
                ' registry and to gsBranding, which the message boxes later in this Sub use.
                oReg.SetValue("Branding", moDTSling.Branding())
                gsBranding = moDTSling.Branding()
            End If
            'FocusLordaLiaAfterFiling
            nValue = CInt(oReg.GetValue("FocusLordaLiaAfterFiling", 0))
            If nValue = 1 Then
                bFocus = True
            Else
                bFocus = False
            End If
            'LogSaveTo
            nValue = CInt(oReg.GetValue("LogSaveTo", 0))
            If nValue = 1 Then
                bLogSaveToExist = True
            Else
                bLogSaveToExist = False
            End If
            'DeleteDefault
            nValue = CInt(oReg.GetValue("DeleteDefault", 0))
            If nValue = 1 Then
                bDelDefault = True
            Else
                bDelDefault = False
            End If
            'DoNotAsk
            nValue = CInt(oReg.GetValue("DoNotAsk", 0))
            ' DoNotAsk = 1 suppresses the dialog, so bDoNotAsk ends False; any other value shows
            ' it.
            If nValue = 1 Then
                bDoNotAsk = False
            Else
                bDoNotAsk = True
            End If

            ' The dialog can only turn deletion on: DoDelete = 1 sets bDelDefault, and any other
            ' answer keeps the registry default. A non-zero Cancelled leaves before any item is
            ' saved, although the temp folder already exists.
            If bDoNotAsk Then
                Dim fDoQ As fQuestion = New fQuestion
                fDoQ.ShowDialog()
                If fDoQ.Cancelled <> 0 Then
                    Exit Sub
                Else
                    If fDoQ.DoDelete = 1 Then
                        bDelDefault = True
                    End If

                End If
            End If
        End If

        ' Both settings go to moDTSling before the first AddMsgFile call of the batch.
        moDTSling.LogSaveTo(bLogSaveToExist)
        moDTSling.UseDTDocs(False)

        Dim sSender As String = ""

        ' The first pass only checks the items. One item that is not fully downloaded stops the
        ' whole batch before anything is saved. An entry that cannot be cast to MailItem raises an
        ' exception that is swallowed, so it does not block the check.
        For l = 1 To colItems.Count
            Try
                Dim oMailItem As Outlook.MailItem = CType(colItems.Item(l), Outlook.MailItem)
                If oMailItem IsNot Nothing Then
                    ' Any download state other than olFullItem, such as a header-only item, ends
                    ' the Sub with a message box.
                    If oMailItem.DownloadState <> Outlook.OlDownloadState.olFullItem Then
                        MsgBox("Please make sure that the item(s) you are trying to add to " + gsBranding + " have been fully downloaded from your Server. If this doesn't happen automatically, you can force a download by opening and viewing the message.")
                        Exit Sub
                    End If
                End If
            Catch ex1 As Exception
            End Try
        Next

        ' The second pass gives each item its own subfolder, named by its 1-based index l, so
        ' equal file names from different items cannot collide. CurDoc is raised with that index
        ' before the item is processed.
        For l = 1 To colItems.Count
            RaiseEvent CurDoc(l)

            Dim oMsg As Outlook.MailItem = Nothing
            sSender = ""
            Dim sEnID As String = ""
            Dim sTOrecipients As String = ""
            Dim sSubject As String = ""
            Dim sFromAddress As String = ""
            Dim sTORecipientsOrig As String = ""
            Dim sBod As String = ""
            Dim sFrom As String

            Dim sMsgPath As String
            Dim sHTMPath As String

            Dim sHTML As String

            Dim sSentOnTime As String

            Try
                Directory.CreateDirectory(sPath & "\" & l.ToString)
                ' A non-MailItem entry raises an exception here, which leaves oMsg Nothing, so the
                ' item is skipped and its empty subfolder remains.
                oMsg = CType(colItems.Item(l), Outlook.MailItem)
            Catch ex1 As Exception
            End Try

            If oMsg IsNot Nothing Then

                'sent on when it was forwarded
                sSentOnTime = ""
                Try
                    ' EntryID names both the .msg and the .html file; if it cannot be read, the
                    ' names become just ".msg" and ".html" inside the item's subfolder.
                    sEnID = oMsg.EntryID
                Catch ex1 As Exception
                End Try
                Try
                    ' SentOn is formatted as yyyyMMddHHmmss for the message key; on failure it
                    ' stays empty, and the key uses the parsed ReceivedOrSentTime instead.
                    sSentOnTime = CDate(oMsg.SentOn).ToString("yyyyMMddHHmmss")
                Catch ex1 As Exception
                    sSentOnTime = ""
                End Try

                ' Attachments are handled before SaveAs, writing into the same subfolder; the
                ' numbered .txt files read in the attachment loop after AddMsgFile are expected
                ' there.
                ProcessItemAttachments(oMsg, sPath + "\" + l.ToString() + "\")

                sMsgPath = sPath & "\" & l.ToString & "\" & sEnID & ".msg" 'get the temp path to save the file too
                sHTMPath = sPath & "\" & l.ToString & "\" & sEnID & ".html" 'get the temp path to save the file too
                sHTML = ""

                ' The live item is written to disk as .msg so the OutlookStorage parser can read
                ' it; the same path is later given to AddMsgFile.
                oMsg.SaveAs(sMsgPath, Outlook.OlSaveAsType.olMSG)

                Dim lisRecips As List(Of iwantedue.OutlookStorage.Recipient) = Nothing

                Dim oMsgMSG As iwantedue.OutlookStorage.Message = Nothing
                ' If opening or parsing the saved .msg throws, it is retried from a copy under a
                ' temp name. An exception in this retry is not caught and leaves the whole Sub,
                ' after the copy is deleted.
                Try
                    ' The parsed Message supplies the non-LDAP From address and the recipient
                    ' list, which serve as fallbacks when Outlook's own addresses contain no @.
                    Using oStream As Stream = System.IO.File.OpenRead(sMsgPath)
                        oMsgMSG = New iwantedue.OutlookStorage.Message(oStream)
                    End Using
                    sFrom = oMsgMSG.FromAddressNOLDAP
                    lisRecips = oMsgMSG.Recipients
                Catch ex1 As Exception
                    ' GetTempFileName creates an empty file, so the copy must overwrite it, which
                    ' is why Copy is called with True.
                    Dim sTempCopy As String = System.IO.Path.GetTempFileName()
                    Try
                        System.IO.File.Copy(sMsgPath, sTempCopy, True)
                        Using oStream As Stream = System.IO.File.OpenRead(sTempCopy)
                            oMsgMSG = New iwantedue.OutlookStorage.Message(oStream)
                        End Using
                        sFrom = oMsgMSG.FromAddressNOLDAP
                        lisRecips = oMsgMSG.Recipients
                    Finally
                        System.IO.File.Delete(sTempCopy)
                    End Try
                End Try

                ' sBod stays empty when no parsed Message was produced.
                If oMsgMSG IsNot Nothing Then
                    sBod = GetMessageText(oMsg, oMsgMSG, sPath & "\" & l.ToString & "\")
                End If

                ' Chr(0) characters are removed from the parsed HTML body. sHTML is then passed to
                ' SetHTMLBody, SetHTMLImages and SetFieldInfo, and the string SetFieldInfo returns
                ' is what is written to the .html file.
                sHTML = RemoveChr0(oMsgMSG.BodyHTML)

                Dim oSenderEntry As Object = Nothing

                sSender = ""
                Try
                    ' Sender is read late-bound through CObj, so a missing member fails at run
                    ' time rather than at compile time; the swallowed exception leaves
                    ' oSenderEntry Nothing.
                    oSenderEntry = CObj(oMsg).Sender
                Catch ex1 As Exception
                End Try

                If oSenderEntry Is Nothing Then

                    Try
                        ' For gnOutlookVersion above 11, the sender is recovered from the
                        ' PR_SENT_REPRESENTING_ENTRYID MAPI property. BinaryToString turns the
                        ' binary ID into a hex string, which the session's GetAddressEntryFromID
                        ' resolves to an address entry.
                        If gnOutlookVersion > 11 Then


                            Dim oPA As Outlook.PropertyAccessor = oMsg.PropertyAccessor

                            Const PR_SENT_REPRESENTING_ENTRYID As String = _
                                "http://schemas.microsoft.com/mapi/proptag/0x00410102"

                            ' GetProperty raises when the property is absent; the Catch then
                            ' leaves oSenderEntry Nothing, and the fallbacks further down apply.
                            Dim sEntryID As String = oPA.BinaryToString(oPA.GetProperty(PR_SENT_REPRESENTING_ENTRYID))
                            Dim oNS As Outlook.NameSpace = moA.Session
                            oSenderEntry = oNS.GetAddressEntryFromID(sEntryID)

                        End If

                    Catch ex1 As Exception
                    End Try

                End If


                'Work out the sender
                If oSenderEntry IsNot Nothing Then 'sender address entry object exists

                    Try
                        ' Below version 12 the raw Address is used. From 12 on, Exchange and
                        ' remote Exchange users are mapped to their PrimarySmtpAddress, because
                        ' their Address is an Exchange-style string rather than an SMTP address.
                        If gnOutlookVersion < 12 Then

                            sSender = RemoveEmailBrackets(oSenderEntry.address)

                        Else

                            'vn.dt.04i
                            Dim lUser As Outlook.OlAddressEntryUserType = oSenderEntry.AddressEntryUserType
                            If lUser = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry Or lUser = Outlook.OlAddressEntryUserType.olExchangeRemoteUserAddressEntry Then
                                Dim oEU As Object = Nothing
                                oEU = oSenderEntry.GetExchangeUser()
                                If oEU IsNot Nothing Then
                                    sSender = oEU.PrimarySmtpAddress
                                End If
                                oEU = Nothing
                            Else
                                sSender = RemoveEmailBrackets(oSenderEntry.address)
                            End If

                        End If

                    Catch ex1 As Exception
                        'no address found
                    End Try
                End If

                ' The sender is chosen from a fallback chain: the resolved entry, then
                ' GetSMTPAddress on SenderName and SenderEmailAddress, then GetSMTPAddress on the
                ' parsed non-LDAP From, and last the display name. Only a result from the parsed
                ' From that contains @ is added to colAddresses, keyed by SenderName.
                Try
                    If sSender = "" Then sSender = GetSMTPAddress(oMsg.SenderName(), RemoveEmailBrackets(oMsg.SenderEmailAddress))
                    If sSender.IndexOf("@") < 0 Then
                        sSender = GetSMTPAddress(oMsg.SenderName(), RemoveEmailBrackets(sFrom))
                        If sSender.IndexOf("@") >= 0 Then
                            colAddresses.Add(sSender, oMsg.SenderName())
                        End If
                    End If
                    If sSender.IndexOf("@") < 0 Then sSender = oMsg.SenderName()
                Catch ex1 As Exception
                End Try

                ' Builds sTORecipients with one CRLF-separated line per recipient. Each line is
                ' "TO " plus the resolved address, for every member of Recipients whatever its
                ' type.
                Try
                    With oMsg
                        For l1 As Integer = 1 To .Recipients.Count
                            If sTORecipients <> "" Then sTORecipients = sTORecipients & vbCrLf
                            Dim sUse As String = ""
                            Dim oRecipient As Outlook.Recipient = .Recipients.Item(l1)
                            If oRecipient.AddressEntry IsNot Nothing Then
                                If gnOutlookVersion < 12 Then
                                    sUse = RemoveEmailBrackets(oRecipient.AddressEntry.Address)
                                Else
                                    Dim lUser As Outlook.OlAddressEntryUserType = oRecipient.AddressEntry.AddressEntryUserType
                                    If lUser = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry Or lUser = Outlook.OlAddressEntryUserType.olExchangeRemoteUserAddressEntry Then
                                        Dim oEU As Object
                                        oEU = oRecipient.AddressEntry.GetExchangeUser()
                                        If oEU IsNot Nothing Then
                                            sUse = oRecipient.AddressEntry.GetExchangeUser().PrimarySmtpAddress
                                        End If
                                    Else
                                        sUse = RemoveEmailBrackets(oRecipient.AddressEntry.Address)
                                    End If
                                End If
                            End If

                            ' String.IsNullOrEmpty turns Nothing into "", so the IndexOf calls
                            ' below cannot fail on a null string.
                            If String.IsNullOrEmpty(sUse) Then sUse = ""
                            If sUse = "" Then sUse = GetSMTPAddress(oRecipient.Name(), RemoveEmailBrackets(oRecipient.Address()))
                            If String.IsNullOrEmpty(sUse) Then sUse = ""
                            ' Outlook's 1-based recipient l1 is paired with the parsed list's
                            ' 0-based entry l1 - 1. If lisRecips is Nothing or shorter, the
                            ' exception ends the loop through the outer Catch, and later
                            ' recipients are left out.
                            If sUse.IndexOf("@") < 0 Then sUse = lisRecips(l1 - 1).EmailNOLDAP
                            If sUse.IndexOf("@") < 0 Then sUse = oRecipient.Name()
                            If sUse <> "" Then sTORecipients = sTORecipients & "TO " & sUse
                            oRecipient = Nothing
                        Next
                    End With
                Catch ex1 As Exception
                End Try

                Try
                    sSubject = oMsg.subject
                    If String.IsNullOrEmpty(sSubject) Then sSubject = "No Subject"
                Catch ex1 As Exception
                End Try
                ' sFromAddress keeps the sender worked out above. It feeds SetFieldInfo and the
                ' key.
                sFromAddress = sSender

                ' Repeats the same address resolution, but without the "TO " prefix, so
                ' sTORecipientsOrig holds plain CRLF-separated addresses; this is the list
                ' SetFieldInfo receives.
                Try
                    With oMsg
                        For l1 As Integer = 1 To .Recipients.Count
                            If Err.Number = 0 Then
                                If sTORecipientsOrig <> "" Then sTORecipientsOrig = sTORecipientsOrig & vbCrLf
                                Dim oRecipient As Outlook.Recipient = .Recipients.Item(l1)
                                Dim sUse As String = ""
                                If gnOutlookVersion < 12 Then

                                    If oRecipient.AddressEntry IsNot Nothing Then sUse = RemoveEmailBrackets(oRecipient.AddressEntry.Address)

                                Else
                                    If oRecipient.AddressEntry IsNot Nothing Then

                                        Dim lUser As Outlook.OlAddressEntryUserType = oRecipient.AddressEntry.AddressEntryUserType
                                        If lUser = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry Or lUser = Outlook.OlAddressEntryUserType.olExchangeRemoteUserAddressEntry Then
                                            Dim oEU As Object
                                            oEU = oRecipient.AddressEntry.GetExchangeUser()
                                            If oEU IsNot Nothing Then
                                                sUse = oRecipient.AddressEntry.GetExchangeUser().PrimarySmtpAddress
                                            End If
                                        Else
                                            sUse = RemoveEmailBrackets(oRecipient.AddressEntry.Address)
                                        End If

                                    End If
                                End If

                                If String.IsNullOrEmpty(sUse) Then sUse = ""
                                If sUse = "" Then sUse = GetSMTPAddress(oRecipient.Name(), RemoveEmailBrackets(oRecipient.Address()))
                                If String.IsNullOrEmpty(sUse) Then sUse = ""
                                If sUse.IndexOf("@") < 0 Then sUse = lisRecips(l1 - 1).EmailNOLDAP
                                If sUse.IndexOf("@") < 0 Then sUse = oRecipient.Name()

                                If sUse <> "" Then sTORecipientsOrig = sTORecipientsOrig & sUse
                                oRecipient = Nothing
                            End If
                        Next
                    End With
                Catch ex1 As Exception
                End Try

                ' Each HTML step is wrapped in its own Try, so a failure in one does not stop the
                ' later ones; the item is still filed with whatever HTML exists at that point.
                Try
                    SetHTMLBody(oMsgMSG, sHTML)
                Catch ex1 As Exception
                End Try

                'save attachments etc.
                Try
                    SetHTMLImages(oMsgMSG, sHTML, sPath & "\" & l.ToString & "\")
                Catch ex1 As Exception
                End Try

                Try
                    sHTML = SetFieldInfo(oMsgMSG, sFromAddress, sHTML, sTORecipientsOrig)
                Catch ex1 As Exception
                End Try

                Try
                    Dim fstr As StreamWriter = New StreamWriter(sHTMPath)
                    ' Every occurrence of the item's subfolder path, with its trailing backslash,
                    ' is removed before writing. A path such as …\3\image001.png is therefore
                    ' stored as image001.png, relative to the .html file beside it.
                    fstr.Write(Replace(sHTML, sPath & "\" & l.ToString & "\", ""))
                    fstr.Dispose()
                Catch ex1 As Exception
                End Try

                Dim sMsgKey As String
                ' Key = 14-digit time + the first 50 characters of the sender, at most 64
                ' characters. SentOn is used first, else the parsed ReceivedOrSentTime.
                If sSentOnTime <> "" Then
                    sMsgKey = sSentOnTime
                Else
                    ' There is no Try here, so if ReceivedOrSentTime cannot be converted to a
                    ' date, the exception leaves the Sub and nothing is filed.
                    sMsgKey = CDate(oMsgMSG.ReceivedOrSentTime()).ToString("yyyyMMddHHmmss")
                End If
                If String.IsNullOrEmpty(sFromAddress) Then sFromAddress = ""
                If sFromAddress.Length > 50 Then
                    sMsgKey = sMsgKey & sFromAddress.Substring(0, 50)
                Else
                    sMsgKey = sMsgKey & sFromAddress
                End If

                ' The subject passed to AddMsgFile comes from the parsed .msg and is trimmed; a
                ' missing or blank subject becomes "No Subject".
                Dim sSub As String = ""
                Try
                    sSub = oMsgMSG.subject
                    sSub = Trim(sSub)
                Catch ex1 As Exception
                End Try
                If String.IsNullOrEmpty(sSub) Then sSub = "No Subject"

                ' AddAttachment is called only right after the AddMsgFile call that accepted the
                ' message, and never for a rejected message.
                If moDTSling.AddMsgFile(sMsgPath, sHTMPath, sFromAddress, sTORecipients, sMsgKey, sSub, sBod) Then

                    For nAtt = 1 To oMsg.Attachments.Count

                        Dim sAttPath As String = ""
                        ' Three-digit attachment prefix: 1000 + 7 = "1007", and Right(…, 3) gives
                        ' "007". It must match the name ProcessItemAttachments used for the .txt
                        ' file. Above 999 attachments the prefix wraps, so 1000 gives "000".
                        Dim sNext As String = CStr(1000 + nAtt)
                        sNext = Right(sNext, 3)
                        Dim sFname As String
                        Dim bUnNamed As Boolean

                        Try
                            ' If reading FileName raises an exception, the loop looks for
                            ' "<nnn>UnNamedAtt.txt" instead, and that attachment is never passed
                            ' to AddAttachment.
                            sFname = sPath & "\" & l.ToString & "\" & sNext & oMsg.Attachments.Item(nAtt).FileName & ".txt" 'get the temp path to save the file too
                            bUnNamed = False
                        Catch ex1 As Exception
                            sFname = sPath & "\" & l.ToString & "\" & sNext & "UnNamedAtt.txt"
                            bUnNamed = True
                        End Try

                        ' The .txt file's text becomes sAttPath. When the file is absent, sAttPath
                        ' stays empty, but AddAttachment is still called for a named attachment.
                        If File.Exists(sFname) Then sAttPath = File.ReadAllText(sFname)

                        If Not bUnNamed Then
                            ' CStr(1000 + nAtt).Substring(1) gives the same digits as sNext, so
                            ' 1012 gives "012" and the name sent is "012" followed by the
                            ' attachment's FileName.
                            If moDTSling.AddAttachment(CStr(1000 + nAtt).Substring(1) & oMsg.Attachments.Item(nAtt).FileName, sAttPath) Then

                            End If
                        End If

                    Next
                End If
            End If
        Next
        ' SavingNow is raised once, after every item is queued and before filing starts.
        RaiseEvent SavingNow()
        moDTSling.SetFocusOnLordalia(bFocus)

        ' DoDTSling files everything queued in this run in one call; bSentItemsFolder and
        ' nPreselected are passed through unchanged.
        If moDTSling.DoDTSling(bSentItemsFolder, nPreselected) Then 'add the saved item into the folder specified
            nFileID = 0
            Try
                ' Val reads the leading number of GetFid's reply, so an empty or non-numeric reply
                ' gives 0. A file ID of 0 runs CheckMailInLordalia and leaves without tagging or
                ' deleting anything; unlike the failure branch, Cancelled is not checked here.
                nFileID = CInt(Val(moDTSling.GetFid()))
            Catch ex2 As Exception
            End Try
            If nFileID = 0 Then
                CheckMailInLordalia(True, True)
                Exit Sub
            End If

            Dim sFileNo As String = ""
            Try
                ' If GetFil raises an exception, sFileNo stays "", and the items are still tagged
                ' with an empty LordaLiaWDName.
                sFileNo = moDTSling.GetFil()
            Catch ex2 As Exception
            End Try

            bAsk = False
            Dim nLastDocID As Integer = 0
            ' The third pass asks GetFDOCID with the same 1-based index l that colItems uses,
            ' matching each item to a document ID in the order the messages were added.
            For l = 1 To colItems.Count
                Dim oMsg As Outlook.MailItem = Nothing
                bDoIt = False
                Try
                    oMsg = CType(colItems.Item(l), Outlook.MailItem)
                Catch ex2 As Exception
                    bDoIt = True
                End Try
                If oMsg IsNot Nothing Then

                    'get file ID
                    nDocID = 0
                    Try
                        ' A document ID of 0 marks the item as not filed: bAsk is set so
                        ' CheckMailInLordalia runs later, and the tagging block below is skipped.
                        ' If GetFDOCID raises an exception, nDocID also stays 0, but bAsk is not
                        ' set. nLastDocID ends as the last non-zero ID in collection order.
                        nDocID = CInt(Val(moDTSling.GetFDOCID(l)))
                        If nDocID = 0 Then
                            bAsk = True
                            bDoIt = True
                            Exit Try
                        Else
                            nLastDocID = nDocID
                        End If
                    Catch ex As Exception
                    End Try
                    Dim oUserProperty As Outlook.UserProperty = Nothing
                    If nDocID <> 0 Then

                        ' Each property is fetched by name and added as olText when absent. If
                        ' setting the value fails, or the value reads back as "0", the property is
                        ' deleted, so a zero ID is not stored at this stage.
                        Try
                            oUserProperty = oMsg.UserProperties("LordaLiaDocID")
                        Catch ex2 As Exception
                        End Try
                        If oUserProperty Is Nothing Then
                            Try
                                oUserProperty = oMsg.UserProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText)
                            Catch ex2 As Exception
                            End Try
                        End If
                        If oUserProperty Is Nothing Then
                            Try
                                oUserProperty = oMsg.UserProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText)
                            Catch ex2 As Exception
                            End Try
                        End If
                        If oUserProperty IsNot Nothing Then
                            Try
                                If nDocID = 0 Then
                                    oUserProperty.Delete()
                                    oUserProperty = Nothing
                                Else
                                    oUserProperty.Value = nDocID.ToString
                                    If oUserProperty.Value = "0" Then
                                        oUserProperty.Delete()
                                        oUserProperty = Nothing
                                    End If
                                End If
                            Catch ex2 As Exception
                                oUserProperty.Delete()
                                oUserProperty = Nothing
                            End Try
                        End If

                        oUserProperty = Nothing
                        Try
                            oUserProperty = oMsg.UserProperties("LordaLiaWDID")
                        Catch ex2 As Exception
                        End Try
                        If oUserProperty Is Nothing Then
                            Try
                                oUserProperty = oMsg.UserProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
                            Catch ex2 As Exception
                            End Try
                        End If
                        If oUserProperty Is Nothing Then
                            Try
                                oUserProperty = oMsg.UserProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
                            Catch ex2 As Exception
                            End Try
                        End If
                        If oUserProperty IsNot Nothing Then
                            Try
                                oUserProperty.Value = nFileID.ToString
                                If oUserProperty.Value = "0" Then
                                    oUserProperty.Delete()
                                    oUserProperty = Nothing
                                End If
                            Catch ex2 As Exception
                                oUserProperty.Delete()
                                oUserProperty = Nothing
                            End Try
                        End If
                        ' LordaLiaWDName is written only while a LordaLiaWDID property exists.
                        ' Otherwise any old name is removed, so a name is never left without an
                        ' ID.
                        If oUserProperty IsNot Nothing Then
                            oUserProperty = Nothing
                            Try
                                oUserProperty = oMsg.UserProperties("LordaLiaWDName")
                            Catch ex2 As Exception
                            End Try
                            If oUserProperty Is Nothing Then
                                Try
                                    oUserProperty = oMsg.UserProperties.Add("LordaLiaWDName", Outlook.OlUserPropertyType.olText)
                                Catch ex2 As Exception
                                    MsgBox("Adding " + gsBranding + " user Property: " + ex2.ToString + ": " + ex2.Message)
                                End Try
                            End If
                            If oUserProperty IsNot Nothing Then
                                Try
                                    oUserProperty.Value = sFileNo
                                Catch ex2 As Exception
                                    MsgBox("Setting " + gsBranding + " user Property: " + ex2.ToString + ": " + ex2.Message)
                                    oUserProperty.Delete()
                                    oUserProperty = Nothing
                                    ' When the name cannot be set, the ID property is deleted too,
                                    ' so neither property of the pair is left on its own.
                                    oUserProperty = oMsg.UserProperties("LordaLiaWDID")
                                    oUserProperty.Delete()
                                    oUserProperty = Nothing
                                End Try
                            End If
                        Else
                            oUserProperty = Nothing
                            Try
                                oUserProperty = oMsg.UserProperties("LordaLiaWDName")
                            Catch ex2 As Exception
                            End Try
                            If oUserProperty IsNot Nothing Then
                                Try
                                    oUserProperty.Delete()
                                Catch ex2 As Exception
                                End Try
                            End If
                        End If

                        ' Below version 12, the subject is first changed to something other than
                        ' its current value, and "..." is appended before each of the next two
                        ' saves, so each Save follows a real change. sWasSubject is restored
                        ' before the final Save.
                        Try
                            Dim sWasSubject As String = oMsg.Subject()
                            If gnOutlookVersion < 12 Then
                                If sWasSubject <> "saving ..." Then
                                    oMsg.Subject = "saving ..."
                                Else
                                    oMsg.Subject = "saving ...."
                                End If
                            End If
                            oMsg.Save()

                            ' All three properties are written again after the first Save, each
                            ' followed by its own Save; failures here are swallowed for each
                            ' property separately.
                            oUserProperty = Nothing
                            Try
                                oUserProperty = oMsg.UserProperties("LordaLiaDocID")
                            Catch ex2 As Exception
                            End Try
                            If oUserProperty Is Nothing Then
                                Try
                                    oUserProperty = oMsg.UserProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText)
                                Catch ex2 As Exception
                                End Try
                            End If
                            If oUserProperty Is Nothing Then
                                Try
                                    oUserProperty = oMsg.UserProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText)
                                Catch ex2 As Exception
                                End Try
                            End If
                            If oUserProperty IsNot Nothing Then
                                Try
                                    oUserProperty.Value = nDocID.ToString
                                    If gnOutlookVersion < 12 Then oMsg.Subject() = oMsg.Subject() & "..."
                                    oMsg.Save()
                                Catch ex2 As Exception
                                End Try
                            End If

                            oUserProperty = Nothing
                            Try
                                oUserProperty = oMsg.UserProperties("LordaLiaWDID")
                            Catch ex2 As Exception
                            End Try
                            If oUserProperty Is Nothing Then
                                Try
                                    oUserProperty = oMsg.UserProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
                                Catch ex2 As Exception
                                End Try
                            End If
                            If oUserProperty Is Nothing Then
                                Try
                                    oUserProperty = oMsg.UserProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
                                Catch ex2 As Exception
                                End Try
                            End If
                            If oUserProperty IsNot Nothing Then
                                Try
                                    oUserProperty.Value = nFileID.ToString
                                    If gnOutlookVersion < 12 Then oMsg.Subject() = oMsg.Subject() & "..."
                                    oMsg.Save()
                                Catch ex2 As Exception
                                End Try
                            End If

                            oUserProperty = Nothing
                            Try
                                oUserProperty = oMsg.UserProperties("LordaLiaWDName")
                            Catch ex2 As Exception
                            End Try
                            If oUserProperty Is Nothing Then
                                Try
                                    oUserProperty = oMsg.UserProperties.Add("LordaLiaWDName", Outlook.OlUserPropertyType.olText)
                                Catch ex2 As Exception
                                    MsgBox("Adding " + gsBranding + " name Property: " + ex2.ToString + ": " + ex2.Message)
                                End Try
                            End If
                            If oUserProperty IsNot Nothing Then
                                Try
                                    oUserProperty.Value = sFileNo
                                Catch ex2 As Exception
                                End Try
                            End If
                            If gnOutlookVersion < 12 Then
                                oMsg.Subject() = sWasSubject
                            End If
                            oMsg.Save()
                            ' Only items that reach this line without any exception in the
                            ' enclosing Try, and without a cast failure, are collected for
                            ' deletion.
                            If Not bDoIt Then
                                colItemsAtt.Add(oMsg)
                            End If

                        Catch ex2 As Exception
                        End Try

                    End If

                End If
            Next


            ' Some item got no document ID. Unless the user cancelled, CheckMailInLordalia runs.
            If bAsk Then

                ' If reading Cancelled fails, it counts as not cancelled, so CheckMailInLordalia
                ' still runs.
                Try
                    bCancelled = moDTSling.Cancelled
                Catch ex1 As Exception
                    bCancelled = False
                End Try
                If Not bCancelled Then
                    Try
                        CheckMailInLordalia(True, True)
                    Catch ex2 As Exception
                    End Try
                End If

            End If

            'Give the focus to LordaLia - or at least try and do so - the doc just added
            'vn.DT.05d
            If nLastDocID > 0 Then
                ' The two message numbers differ only by the
                ' focus setting, and the document ID goes as the parameter.
                Dim nHWND As Integer = GetLordaLiaWindow()
                ' A handle of 0 means no window was found, and no message is posted. Otherwise the
                ' handle goes to SetDTWindow before the focus flag is read back.
                If nHWND <> 0 Then
                    moDTSling.SetDTWindow(nHWND)
                    ' Re-read from moDTSling, so it can differ from the registry value passed to
                    ' SetFocusOnLordalia.
                    bFocus = moDTSling.GetFocusOnLordalia()
                    If nHWND <> 0 Then
                        If bFocus Then
                            Try
                                'do it 
                                TryToPostMessage(nHWND, 4096 + 1, nLastDocID)
                            Catch ex2 As Exception
                            End Try

                        Else
                            'make it stick
                            Try
                                'do it 
                                TryToPostMessage(nHWND, 4096 + 2, nLastDocID)
                            Catch ex2 As Exception
                            End Try
                        End If
                    End If
                End If
            End If

            'check if the screen has been refreshed
            bWasVis = moA.ActiveExplorer().IsPaneVisible(Outlook.OlPane.olPreview)

            ' The pane is hidden only when it was visible, and it is shown again after the
            ' deletions, so the visible state the user had is restored.
            If bWasVis Then moA.ActiveExplorer().ShowPane(Outlook.OlPane.olPreview, False)

            ' Only items in colItemsAtt are deleted, so items with a zero document ID or with
            ' failed tagging stay where they are.
            If bDelDefault Then
                For Each oMsg As Outlook.MailItem In colItemsAtt
                    ' Delete is tried up to ten times per item, with message pumping after each
                    ' failure, until it succeeds.
                    For nTry As Integer = 0 To 9
                        Try
                            ' Exit For leaves only the retry loop. After ten failed attempts the
                            ' item stays, and the next item is tried.
                            oMsg.Delete()
                            Exit For
                        Catch ex2 As Exception
                            System.Windows.Forms.Application.DoEvents()
                        End Try
                    Next
                Next
            End If

            If bWasVis Then moA.ActiveExplorer().ShowPane(Outlook.OlPane.olPreview, True)

        Else
            ' Filing returned False. Unless the user cancelled, CheckMailInLordalia runs, and
            ' nothing is tagged or deleted.
            Try
                bCancelled = moDTSling.Cancelled
            Catch ex2 As Exception
                bCancelled = False
            End Try
            If Not bCancelled Then
                CheckMailInLordalia(True, True)
                Exit Sub
            End If

        End If

    End Sub
End Class
