' Checks a single Outlook item against a document store through the WL.DTTrawl component held in
' moDTTrawl, and records the matching document on the mail as three text user properties. Only
' sent MailItems go any further. Existing stamps are checked first: a zero or unparsable
' LordaLiaDocID clears all three properties, while a nonzero one is only re-checked with DocInFile
' against its stored LordaLiaWDID. For an unstamped item, the sender is resolved to an SMTP
' address and the message is queued with AddMsg under a sent-time-plus-sender key. Sender
' resolution tries the Outlook object model, then the colAddresses and colUnresolvableAddresses
' caches keyed by display name, then a temporary .msg parse. The trawl's results are then written
' back to the properties and the item is saved, with SetStep and SetStepValue reporting progress
' through steps 1 to 4.
Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Partial Public Class LordaliaOutlook

    ''' <summary>
    ''' Checks one Outlook item against the document store and stamps it with LordaLiaDocID,
    ''' LordaLiaWDID and LordaLiaWDName. An item that already carries a valid stored ID is not
    ''' submitted for lookup again, but its folder is still checked.
    ''' </summary>
    Public Sub CheckIfItemInLordalia(ByVal oTheItem As Object)
        Dim bDoNotAskTrawl As Boolean
        Dim bTrawlInputTolerance As Boolean
        Dim bTrawlAlwaysFullMailbox As Boolean

        Dim oKey As Microsoft.Win32.RegistryKey
        oKey = GetLordaliaWDRegistryKey()
        ' A missing key gives the same defaults as missing values.
        Dim nRegistryValue As Integer
        ' DoNotAskTrawl maps inversely: a stored 1 gives False, and anything else, including the
        ' default 0, gives True.
        nRegistryValue = If(oKey Is Nothing, 0, oKey.GetValue("DoNotAskTrawl", 0))
        If nRegistryValue = 1 Then
            bDoNotAskTrawl = False
        Else
            bDoNotAskTrawl = True
        End If
        ' TrawlInputTolerance is also inverted and defaults to 1, so with no key or no value it
        ' ends up False; it is passed as the last argument of each SetStep call below.
        nRegistryValue = If(oKey Is Nothing, 1, oKey.GetValue("TrawlInputTolerance", 1))
        If nRegistryValue = 1 Then
            bTrawlInputTolerance = False
        Else
            bTrawlInputTolerance = True
        End If
        ' TrawlAlwaysFullMailbox is read directly: only a stored 1 gives True.
        nRegistryValue = If(oKey Is Nothing, 0, oKey.GetValue("TrawlAlwaysFullMailbox", 0))
        If nRegistryValue = 1 Then
            bTrawlAlwaysFullMailbox = True
        Else
            bTrawlAlwaysFullMailbox = False
        End If

        ' While DTDocsRunning returns True, nothing is created or changed; only the settings above
        ' have been read.
        If DTDocsRunning() Then Exit Sub

        Dim lCount As Integer
        Dim oMail As iwantedue.OutlookStorage.Message
        Dim ouMailConverted As Outlook.MailItem
        Dim sParsedSentTime As String

        Dim pa As Outlook.PropertyAccessor
        Dim oExchangeUser As Outlook.ExchangeUser
        Dim NS As Outlook.NameSpace
        Dim strTempMsgFile As String

        ' moDTTrawl is a class field created on first use and reused by later calls; if
        ' construction throws, the user sees the exception text and the check is abandoned.
        If moDTTrawl Is Nothing Then
            Try
                moDTTrawl = New WL.DTTrawl
            Catch ex As Exception
                MsgBox("Cannot Create " & gsBranding & " Trawl Component: " & ex.ToString & ": " & ex.Message)
                Exit Sub
            End Try
        End If


        ' Init must succeed before anything else touches the trawl, and ClearMessages runs on
        ' every call before the single AddMsg further down.
        If Not moDTTrawl.DTTrawlInit() Then
            Exit Sub
        End If
        moDTTrawl.ClearMessages()

        Dim up As Outlook.UserProperty

        Try
            ' Step 1 covers classifying the item; if setting up the step throws, the method
            ' returns quietly.
            moDTTrawl.SetStep(1, 1, True, bTrawlInputTolerance)
        Catch ex As System.Exception
            Exit Sub
        End Try
        Dim bMailItem As Boolean
        bMailItem = True

        lCount = 1
        moDTTrawl.SetStepValue(1, 1)

        ouMailConverted = Nothing
        Try
            ' CType throws when the COM object does not expose the MailItem interface; the empty
            ' Catch leaves ouMailConverted as Nothing, which the test below treats as not mail.
            ouMailConverted = CType(oTheItem, Microsoft.Office.Interop.Outlook.MailItem)
        Catch ex As System.Exception
        End Try

        If Not ouMailConverted Is Nothing Then
            ' An unsent MailItem stops here, so drafts are never looked up.
            If Not ouMailConverted.Sent Then
                bMailItem = False
            End If
        Else
            ' So does an item that is not a MailItem.
            bMailItem = False
        End If


        ' Drafts and non-mail items leave here, after Init has already run.
        If Not bMailItem Then
            Exit Sub
        Else

            ' Step 2 covers validating any existing stamp and building the lookup key.
            moDTTrawl.SetStep(2, 1, True, bTrawlInputTolerance)
            moDTTrawl.SetStepValue(2, 1)

            sParsedSentTime = ""

            up = Nothing

            'determine if LordaLiaDocID is there, if it is there, it is valid, if it is there ensure that all DT User Props are there
            'else, clear all dt user props (delete them if they exist) 

            Try
                ' By the end of this block, up is non-Nothing only when a usable LordaLiaDocID
                ' remains, and that later means the lookup is skipped. A stored 0 is treated as no
                ' ID and removed before the checks below.
                up = ouMailConverted.UserProperties.Item("LordaLiaDocID")
                If Not up Is Nothing Then
                    If up.Value = 0 Then
                        up.Delete()
                        up = Nothing
                        ouMailConverted.Save()
                    End If
                End If
                ' Without a DocID, any leftover LordaLiaWDID or LordaLiaWDName is stale and is
                ' deleted, with a Save after each deletion.
                If up Is Nothing Then
                    up = ouMailConverted.UserProperties.Item("LordaLiaDocID")
                    If Not up Is Nothing Then
                        up.Delete()
                        up = Nothing
                        ouMailConverted.Save()
                    End If
                    up = ouMailConverted.UserProperties.Item("LordaLiaWDID")
                    If Not up Is Nothing Then
                        up.Delete()
                        up = Nothing
                        ouMailConverted.Save()
                    End If
                    up = ouMailConverted.UserProperties.Item("LordaLiaWDName")
                    If Not up Is Nothing Then
                        up.Delete()
                        up = Nothing
                        ouMailConverted.Save()
                    End If
                Else 'LordaliaDocID Found, make sure all user props are in place
                    Dim lnDTDocID As Integer
                    lnDTDocID = 0
                    Try
                        ' Val parses the leading number of the value, so "12abc" gives 12 and
                        ' non-numeric text gives 0. A value too large for Integer throws and also
                        ' leaves 0; both cases are handled like a missing ID.
                        lnDTDocID = Val(up.Value)
                    Catch ex As Exception

                    End Try
                    ' An unparsable ID deletes all three properties, so the re-read at the end of
                    ' this branch returns Nothing and the item is looked up afresh.
                    If lnDTDocID = 0 Then
                        up.Delete()
                        ouMailConverted.Save()
                        up = Nothing
                        Try
                            up = ouMailConverted.UserProperties.Item("LordaLiaWDID")
                        Catch ex As Exception

                        End Try
                        If Not up Is Nothing Then
                            up.Delete()
                            up = Nothing
                            ouMailConverted.Save()
                        End If

                        up = Nothing
                        Try
                            up = ouMailConverted.UserProperties.Item("LordaLiaWDName")
                        Catch ex As Exception

                        End Try
                        If Not up Is Nothing Then
                            up.Delete()
                            up = Nothing
                            ouMailConverted.Save()
                        End If
                    Else
                        ' With a valid ID, the stored LordaLiaWDID is read the same way; if the
                        ' property is absent, up.Value throws and lnDTWDDocID stays 0.
                        Dim lnDTWDDocID As Integer
                        Dim lsDTWDDocName As String
                        lnDTWDDocID = 0
                        lsDTWDDocName = ""
                        up = Nothing
                        Try
                            up = ouMailConverted.UserProperties.Item("LordaLiaWDID")
                            lnDTWDDocID = Val(up.Value)
                        Catch
                        End Try
                        up = Nothing
                        Try
                            up = ouMailConverted.UserProperties.Item("LordaLiaWDName")
                            lsDTWDDocName = up.Value
                        Catch

                        End Try
                        ' When DocInFile cannot confirm the document in the recorded file,
                        ' GetFoundInFile and GetFoundInFileName replace the two properties, each
                        ' deleted and then re-added as text.
                        If moDTTrawl.DocInFile(lnDTDocID, lnDTWDDocID) Then
                            'all ok, don't need to do anything
                        Else
                            up = Nothing
                            Try
                                up = ouMailConverted.UserProperties.Item("LordaLiaWDID")
                            Catch
                                up = Nothing
                            End Try
                            If Not up Is Nothing Then
                                up.Delete()
                                ouMailConverted.Save()
                                up = Nothing
                            End If
                            If up Is Nothing Then
                                Try
                                    up = ouMailConverted.UserProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
                                Catch

                                End Try
                            End If
                            If Not up Is Nothing Then
                                up.Value = moDTTrawl.GetFoundInFile.ToString
                                ouMailConverted.Save()
                            End If
                            up = Nothing
                            Try
                                up = ouMailConverted.UserProperties.Item("LordaLiaWDName")
                            Catch
                                up = Nothing
                            End Try
                            If Not up Is Nothing Then
                                up.Delete()
                                ouMailConverted.Save()
                                up = Nothing
                            End If
                            If up Is Nothing Then
                                Try
                                    up = ouMailConverted.UserProperties.Add("LordaLiaWDName", Outlook.OlUserPropertyType.olText)
                                Catch

                                End Try
                            End If
                            If Not up Is Nothing Then
                                ' This value gets no Save of its own; the Save two lines below
                                ' commits it.
                                up.Value = moDTTrawl.GetFoundInFileName
                            End If

                            up = Nothing
                            ouMailConverted.Save()
                        End If

                    End If

                    ' Re-reading leaves up non-Nothing when the ID survived, so the lookup below
                    ' is skipped; when the ID was deleted, up becomes Nothing.
                    up = ouMailConverted.UserProperties.Item("LordaLiaDocID")
                End If

            Catch ex As System.Exception

                ' Any failure in the checks above falls through to a fresh lookup instead of
                ' leaving the item half-checked.
                up = Nothing
            End Try

            ' On the lookup path, the sender is resolved to something containing "@", the key is
            ' built and the message is queued.
            If up Is Nothing Then
                Dim oSenderEntry As Outlook.AddressEntry
                oSenderEntry = Nothing

                Dim sSenderAddress As String
                sSenderAddress = ""

                Try
                    ' Late-bound, so an item without a usable Sender just leaves oSenderEntry as
                    ' Nothing.
                    oSenderEntry = CObj(ouMailConverted).Sender
                Catch ex As Exception

                End Try
                ' When Sender gives nothing, versions above 11 read a binary entry ID through
                ' PropertyAccessor, convert it to a string and resolve it with the session's
                ' GetAddressEntryFromID.
                If oSenderEntry Is Nothing Then
                    Try

                        If gnOutlookVersion > 11 Then
                            pa = ouMailConverted.PropertyAccessor
                            Dim sEntryID As String

                            sEntryID = pa.BinaryToString(pa.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x00410102"))
                            NS = moA.Session
                            oSenderEntry = NS.GetAddressEntryFromID(sEntryID)
                        End If
                    Catch ex As Exception

                    End Try

                End If

                sParsedSentTime = ""
                Try
                    If Not oSenderEntry Is Nothing Then
                        Try
                            ' Versions up to 12 take the entry's Address directly. Later versions
                            ' ask Exchange user and remote-user entries for PrimarySmtpAddress,
                            ' and use Address for every other entry type.
                            If gnOutlookVersion <= 12 Then
                                sSenderAddress = RemoveEmailBrackets(oSenderEntry.Address)
                            Else

                                Dim oEntryType As Outlook.OlAddressEntryUserType
                                oEntryType = oSenderEntry.AddressEntryUserType

                                If oEntryType = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry Or _
                                  oEntryType = Outlook.OlAddressEntryUserType.olExchangeRemoteUserAddressEntry Then

                                    oExchangeUser = Nothing

                                    oExchangeUser = oSenderEntry.GetExchangeUser

                                    If Not oExchangeUser Is Nothing Then

                                        sSenderAddress = oExchangeUser.PrimarySmtpAddress
                                    End If
                                    oExchangeUser = Nothing
                                Else
                                    sSenderAddress = RemoveEmailBrackets(oSenderEntry.Address)
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                    ' Normalises Nothing to an empty string so the IndexOf calls below cannot fail
                    ' on a null.
                    If String.IsNullOrEmpty(sSenderAddress) Then
                        sSenderAddress = ""
                    End If

                    ' From here on, an address counts as resolved only when it contains "@".
                    Dim bKnownUnresolvable As Boolean
                    bKnownUnresolvable = False
                    If sSenderAddress.IndexOf("@") < 0 Then

                        Try
                            ' Senders that failed to resolve before are cached by display name. A
                            ' hit sets bKnownUnresolvable and skips every further step, including the
                            ' temporary .msg parse.
                            sSenderAddress = colUnresolvableAddresses.Item(ouMailConverted.SenderName)
                            bKnownUnresolvable = True
                        Catch ex As Exception

                        End Try

                    End If
                    If Not bKnownUnresolvable Then
                        If sSenderAddress.IndexOf("@") < 0 Then
                            Try
                                ' colAddresses maps a sender display name to a resolved address; a
                                ' miss throws, and the display name itself becomes the candidate.
                                sSenderAddress = colAddresses.Item(ouMailConverted.SenderName)
                            Catch ex As Exception
                                sSenderAddress = ouMailConverted.SenderName
                            End Try
                        End If

                        If sSenderAddress.IndexOf("@") < 0 Then
                            Dim sFoundAddress As String
                            ' A SenderEmailAddress containing "@" is used and cached as is.
                            ' Otherwise GetSMTPAddress gets the name and that raw address, and its
                            ' result is cached only if it contains "@". Add throws for a name
                            ' already cached, which the empty Catch absorbs.
                            sFoundAddress = RemoveEmailBrackets(ouMailConverted.SenderEmailAddress)
                            If String.IsNullOrEmpty(sFoundAddress) Then
                                sFoundAddress = ""
                            End If
                            If sFoundAddress <> "" Then
                                If sFoundAddress.IndexOf("@") >= 0 Then
                                    Try
                                        colAddresses.Add(sFoundAddress, ouMailConverted.SenderName)
                                    Catch ex As Exception

                                    End Try

                                    sSenderAddress = sFoundAddress

                                    'work has been done on sender
                                Else
                                    sFoundAddress = GetSMTPAddress(ouMailConverted.SenderName, RemoveEmailBrackets(ouMailConverted.SenderEmailAddress))

                                    If sFoundAddress.IndexOf("@") >= 0 Then
                                        Try
                                            colAddresses.Add(sFoundAddress, ouMailConverted.SenderName)
                                        Catch ex As Exception

                                        End Try
                                        sSenderAddress = sFoundAddress
                                    End If

                                End If
                            End If
                        End If
                        If sSenderAddress.IndexOf("@") < 0 Then

                            ' Last resort: save the item as a .msg file and read the sender from
                            ' the parsed file. The file is opened by path and deleted afterwards,
                            ' parsed or not.
                            strTempMsgFile = System.IO.Path.GetTempFileName

                            ' This parse also captures the sent time in sParsedSentTime, which the
                            ' key builder below reuses instead of saving and parsing the item a
                            ' second time.
                            ouMailConverted.SaveAs(strTempMsgFile, Microsoft.Office.Interop.Outlook.OlSaveAsType.olMSG)

                            oMail = Nothing
                            Try
                                Using objFileStream As System.IO.FileStream = System.IO.File.OpenRead(strTempMsgFile)
                                    oMail = New iwantedue.OutlookStorage.Message(objFileStream)
                                End Using
                            Catch ex As Exception
                            End Try
                            Try
                                System.IO.File.Delete(strTempMsgFile)
                            Catch ex As Exception
                            End Try
                            If Not oMail Is Nothing Then
                                Try
                                    sSenderAddress = GetSMTPAddress(ouMailConverted.SenderName, RemoveEmailBrackets(oMail.FromAddressNOLDAP))
                                    If sSenderAddress.IndexOf("@") >= 0 Then

                                        ' This Add shares the Try with the next statement, so a
                                        ' duplicate-key exception here also skips reading the
                                        ' parsed sent time.
                                        colAddresses.Add(sSenderAddress, ouMailConverted.SenderName)
                                    End If

                                    sParsedSentTime = oMail.ReceivedOrSentTime.ToString("yyyyMMddHHmmss")

                                Catch ex As Exception

                                End Try
                            End If
                        End If

                    End If

                    ' An unresolved sender falls back to the display name and is recorded in both
                    ' caches, so the next item from that name hits colUnresolvableAddresses and
                    ' skips every search. If the first Add throws on a duplicate, the second Add
                    ' is skipped too.
                    If sSenderAddress.IndexOf("@") < 0 Then
                        sSenderAddress = ouMailConverted.SenderName
                        Try
                            colAddresses.Add(sSenderAddress, sSenderAddress)
                            colUnresolvableAddresses.Add(sSenderAddress, sSenderAddress)
                        Catch ex As Exception

                        End Try
                    End If

                Catch ex As Exception

                End Try

                Dim sSubject As String
                ' An empty or missing subject is sent as "No Subject".
                If String.IsNullOrEmpty(ouMailConverted.Subject) Then
                    sSubject = "No Subject"
                Else
                    sSubject = ouMailConverted.Subject
                End If


                If String.IsNullOrEmpty(sSenderAddress) Then
                    sSenderAddress = ""
                End If

                Dim sMsgKey As String
                sMsgKey = ""
                Try
                    ' The key starts with a 14-character sent time from SentOn, or with the time
                    ' parsed from the .msg when reading SentOn throws.
                    sMsgKey = Format(ouMailConverted.SentOn, "yyyyMMddHHmmss")
                Catch ex As Exception
                    If sParsedSentTime <> "" Then
                        sMsgKey = sParsedSentTime
                    End If
                End Try

                ' If neither source gave a time, the item is saved and parsed here unless a parse
                ' already produced one. Failing that, 14 spaces stand in so the sender starts at
                ' the same offset in every key.
                If sMsgKey = "" Then

                    If sParsedSentTime = "" Then
                        strTempMsgFile = System.IO.Path.GetTempFileName

                        ouMailConverted.SaveAs(strTempMsgFile, Microsoft.Office.Interop.Outlook.OlSaveAsType.olMSG)

                        oMail = Nothing
                        Try
                            Using objFileStream As System.IO.FileStream = System.IO.File.OpenRead(strTempMsgFile)
                                oMail = New iwantedue.OutlookStorage.Message(objFileStream)
                            End Using
                        Catch ex As Exception
                        End Try
                        Try
                            System.IO.File.Delete(strTempMsgFile)
                        Catch ex As Exception
                        End Try
                        If Not oMail Is Nothing Then
                            Try
                                sParsedSentTime = oMail.ReceivedOrSentTime.ToString("yyyyMMddHHmmss")

                            Catch ex As Exception

                            End Try
                        End If
                    End If

                    If sParsedSentTime <> "" Then
                        sMsgKey = sParsedSentTime
                    Else
                        sMsgKey = "              "
                    End If
                End If

                ' The sender part is capped at 50 characters, so a key is at most 64 long: a
                ' 14-character time plus a 60-character address gives 14 + 50 = 64.
                If sSenderAddress.Length > 50 Then
                    sMsgKey &= sSenderAddress.Substring(0, 50)
                Else
                    sMsgKey &= sSenderAddress
                End If

                ' Queues this item with its subject and the time-plus-sender key built above.
                moDTTrawl.AddMsg("x", sSubject, sMsgKey)
            End If

            ' Steps 3 and 4 run whether or not a lookup was queued; step 4's range is the trawl's
            ' MSGCount, which the loop walks from 1.
            moDTTrawl.SetStep(3, 1, True, bTrawlInputTolerance)
            moDTTrawl.SetStep(4, moDTTrawl.MSGCount, True, bTrawlInputTolerance)
            For lCount = 1 To moDTTrawl.MSGCount
                moDTTrawl.SetStepValue(4, lCount)
                ' For each message where GetFDOCID gives a nonzero result, that value, GetFID and
                ' GetFIL are written to LordaLiaDocID, LordaLiaWDID and LordaLiaWDName.
                If moDTTrawl.GetFDOCID(lCount) Then

                    ouMailConverted = Nothing
                    Try
                        ' Every message with a result is written to oTheItem, the only item this
                        ' method handles, so it is cast to MailItem again here.
                        ouMailConverted = CType(oTheItem, Microsoft.Office.Interop.Outlook.MailItem)
                    Catch ex As System.Exception
                    End Try
                    If Not ouMailConverted Is Nothing Then

                        up = Nothing
                        Try
                            up = ouMailConverted.UserProperties.Item("LordaLiaDocID")
                        Catch

                            up = Nothing
                        End Try

                        ' Adding a missing property is tried twice for each of the two ID
                        ' properties before giving up silently; the name property gets a single
                        ' attempt.
                        If up Is Nothing Then
                            Try
                                up = ouMailConverted.UserProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText)
                            Catch

                            End Try
                        End If
                        If up Is Nothing Then
                            Try
                                up = ouMailConverted.UserProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText)
                            Catch

                            End Try
                        End If

                        If Not up Is Nothing Then
                            up.Value = moDTTrawl.GetFDOCID(lCount)
                        End If


                        up = Nothing
                        Try
                            up = ouMailConverted.UserProperties.Item("LordaLiaWDID")
                        Catch
                            up = Nothing
                        End Try
                        If up Is Nothing Then
                            Try
                                up = ouMailConverted.UserProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
                            Catch

                            End Try
                        End If
                        If up Is Nothing Then
                            Try
                                up = ouMailConverted.UserProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
                            Catch

                            End Try
                        End If

                        If Not up Is Nothing Then
                            up.Value = moDTTrawl.GetFID(lCount)
                        End If

                        up = Nothing
                        Try
                            up = ouMailConverted.UserProperties.Item("LordaLiaWDName")
                        Catch
                            up = Nothing
                        End Try
                        If up Is Nothing Then
                            Try
                                up = ouMailConverted.UserProperties.Add("LordaLiaWDName", Outlook.OlUserPropertyType.olText)
                            Catch

                            End Try
                        End If
                        If Not up Is Nothing Then
                            up.Value = moDTTrawl.GetFIL(lCount)
                        End If
                        ' A single Save commits all three values for this message.
                        ouMailConverted.Save()
                    End If

                End If
            Next
        End If

        ' Done is reached only by calls that got past the sent-MailItem check; the earlier exits
        ' return without calling it.
        moDTTrawl.Done()

    End Sub

End Class
