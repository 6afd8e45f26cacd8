' Checks Outlook mail items against the Lordalia database through the WL.DTTrawl component, then
' records the matches on each item as the user properties LordaLiaDocID, LordaLiaWDID and
' LordaLiaWDName. Registry options, the Shift key and an optional options dialog decide whether
' the current selection or every item in the current folder is trawled. Items are then processed
' in numbered component steps: 1 collects MailItems into a Collection keyed by EntryID, 2 checks
' or cleans existing properties and queues unfiled items with a key built from sent time and
' sender address, and 4 stamps the results. The component is held in the field moDTTrawl and
' reused across calls. Sender names are cached in colAddresses and colUnresolvableAddresses, which
' are not declared here, so their contents outlive a single item.
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Windows.Forms
Imports IOL = iwantedue.OutlookStorage
Imports Microsoft.Win32

#Region " Lordalia Functions "
Partial Public Class LordaliaOutlook

#Region "LordaLiaTrawl"

    ''' <summary>
    ''' bSilent skips the options dialog, forces selection scope and is passed to every SetStep
    ''' call. bForSelection only matters for an empty selection: when it is False the call ends, and
    ''' when it is True the call carries on.
    ''' </summary>
    Public Sub CheckMailInLordalia(ByVal bForSelection As Boolean, ByVal bSilent As Boolean)
        ' The trawl component is created once and kept for later calls. If creation fails, the
        ' message box is the only feedback and nothing else runs.
        If moDTTrawl Is Nothing Then
            Try
                moDTTrawl = New WL.DTTrawl
            Catch ex As Exception
                MsgBox("Cannot Create " & gsBranding & " Trawl Component: " & ex.ToString() & ": " & ex.Message)
                Exit Sub
            End Try
        End If

        'this tool checks the mail Item in Outlook against the Lordalia database. 

        Dim ok As Boolean, bNoInput As Boolean, bFullMailbox As Boolean
        Dim colMSG As Collection
        Dim oLordaliaSettings As RegistryKey
        Dim lTemp As Int32, lCount As Int32, lMailCount As Int32

        ' The key may be Nothing. Each read below then falls back to the same default a missing
        ' value would give.
        oLordaliaSettings = GlobalProcedures.GetLordaliaWDRegistryKey()
        ' Only a stored value of 1 hides the options dialog. A missing value, or key, defaults to 0,
        ' so the dialog is shown.
        lTemp = CInt(If(oLordaliaSettings Is Nothing, 0, oLordaliaSettings.GetValue("DoNotAskTrawl", 0)))
        Dim bShowTrawlDialog As Boolean
        If lTemp = 1 Then
            bShowTrawlDialog = False
        Else
            bShowTrawlDialog = True
        End If
        ' A stored value of 1, or a missing value, leaves bNoInput False. Any other number sets it
        ' True, so a stored 0 gives True.
        lTemp = CInt(If(oLordaliaSettings Is Nothing, 1, oLordaliaSettings.GetValue("TrawlInputTolerance", 1)))
        If lTemp = 1 Then
            bNoInput = False
        Else
            bNoInput = True
        End If
        ' Only a stored 1 sets bFullMailbox. It is applied at the check further down, where it
        ' replaces the selection with every item in the current folder.
        lTemp = CInt(If(oLordaliaSettings Is Nothing, 0, oLordaliaSettings.GetValue("TrawlAlwaysFullMailbox", 0)))
        If lTemp = 1 Then
            bFullMailbox = True
        Else
            bFullMailbox = False
        End If

        ' This runs after the registry reads but before Outlook is touched, so a True result
        ' leaves nothing changed.
        If GlobalProcedures.DTDocsRunning() Then
            Exit Sub
        End If

        Dim bDirectFolderTrawl As Boolean = False
        ' Holding Shift when the call is made trawls the whole current folder. The selection is
        ' not read here, so oSelection stays Nothing unless the call is silent.
        If (Control.ModifierKeys And Keys.Shift) Then
            bDirectFolderTrawl = True
        End If

        Dim oExplr As Outlook.Explorer = Nothing
        Dim oSelection As Outlook.Selection = Nothing
        ' Any failure reading the explorer or the selection ends the call silently. With
        ' bForSelection True, an empty selection carries on and produces an empty trawl.
        Try
            oExplr = moA.ActiveExplorer()
            If Not bDirectFolderTrawl Then
                oSelection = oExplr.Selection
                If Not bForSelection Then
                    If oSelection.Count < 1 Then
                        Exit Sub
                    Else
                        If oSelection.Count = 1 Then
                        Else
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Exit Sub
        End Try
        If oExplr Is Nothing Then Exit Sub

        ' The dialog only appears in non-silent mode, and only when the registry has not disabled
        ' it. Its NoInput and FullMailbox answers replace the registry values, and cancelling ends
        ' the call before the component is initialised.
        If Not bSilent Then
            If bShowTrawlDialog Then
                Dim oTrawlOptions As TrawlOptions = New TrawlOptions
                oTrawlOptions.SetShiftPressed(bDirectFolderTrawl)
                Try
                    If (oSelection Is Nothing) Then
                        ' With no selection read, both counts given to the dialog are the folder
                        ' count. A failure reading the counts is ignored and the dialog is still
                        ' shown.
                        oTrawlOptions.SetEmails(oExplr.CurrentFolder.Items.Count, oExplr.CurrentFolder.Items.Count)
                    Else
                        oTrawlOptions.SetEmails(oSelection.Count, oExplr.CurrentFolder.Items.Count)
                    End If
                Catch ex As Exception

                End Try
                oTrawlOptions.ShowDialog()
                If oTrawlOptions.Cancelled Then
                    oTrawlOptions = Nothing
                    Exit Sub
                End If
                bNoInput = oTrawlOptions.NoInput
                bFullMailbox = oTrawlOptions.FullMailbox
                oTrawlOptions = Nothing
            End If
        Else
            ' Silent calls always trawl the selection, whatever the registry or the Shift key
            ' said.
            bFullMailbox = False
            bDirectFolderTrawl = False
            ' Shift skipped reading the selection above, so it is read now.
            If oSelection Is Nothing Then oSelection = oExplr.Selection
        End If

        ' Clearing the selection makes every later branch read oExplr.CurrentFolder.Items instead.
        If bFullMailbox Then
            oSelection = Nothing
        End If

        ' colMSG is keyed by EntryID so that step 4 can find an item again from the identifier the
        ' component returns.
        colMSG = New Collection

        ' Initialisation must succeed before the message list is cleared. On failure no item is
        ' read or changed.
        If Not moDTTrawl.DTTrawlInit() Then
            Exit Sub
        End If
        moDTTrawl.ClearMessages()

        ' Step 1 is sized to the number of items that will be scanned. Any failure here ends the
        ' call.
        Try
            If oSelection Is Nothing Then
                moDTTrawl.SetStep(1, oExplr.CurrentFolder.Items.Count, bSilent, bNoInput)
            Else
                moDTTrawl.SetStep(1, oSelection.Count, bSilent, bNoInput)
            End If
        Catch ex As Exception
            Exit Sub
        End Try
        ok = True
        If oSelection Is Nothing Then
            lMailCount = oExplr.CurrentFolder.Items.Count
        Else
            lMailCount = oSelection.Count
        End If

        ' Outlook collections are 1-based. An entry that cannot be taken as a MailItem raises
        ' inside the Try and is skipped. Any collected item whose Sent is False sets ok to False.
        For lCount = 1 To lMailCount
            moDTTrawl.SetStepValue(1, lCount)
            Dim oSelObj As Outlook.MailItem = Nothing
            Try
                If oSelection Is Nothing Then
                    oSelObj = oExplr.CurrentFolder.Items(lCount)
                Else
                    oSelObj = oSelection(lCount)
                End If
            Catch ex As Exception

            End Try
            If oSelObj IsNot Nothing Then
                colMSG.Add(oSelObj, oSelObj.EntryID, Nothing, Nothing)
                If Not oSelObj.Sent Then
                    ok = False
                End If
            End If
        Next lCount

        If Not ok Then
            ' The default button is Cancel, which ends the call. Yes keeps every item. No rebuilds
            ' colMSG from sent items only, so 3 items with 1 unsent leaves 2.
            Select Case MsgBox("Your selection contains items that have not been sent. Are you sure you want to save these to " & gsBranding & "?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.DefaultButton3, "Unsent Items")
                Case MsgBoxResult.No
                    moDTTrawl.SetStepValue(1, lCount)
                    colMSG = New Collection
                    For lCount = 1 To lMailCount
                        Dim oSelObj As Outlook.MailItem = Nothing
                        Try
                            If oSelection Is Nothing Then
                                oSelObj = oExplr.CurrentFolder.Items(lCount)
                            Else
                                oSelObj = oSelection(lCount)
                            End If

                        Catch ex As Exception

                        End Try
                        If oSelObj IsNot Nothing Then
                            If oSelObj.Sent Then
                                colMSG.Add(oSelObj, oSelObj.EntryID, Nothing, Nothing)
                            End If
                        End If
                    Next lCount
                Case MsgBoxResult.Cancel
                    Exit Sub
            End Select
        End If

        ' Step 2 covers only the collected MailItems, not every scanned entry.
        moDTTrawl.SetStep(2, colMSG.Count, bSilent, bNoInput)

        For lCount = 1 To colMSG.Count
            moDTTrawl.SetStepValue(2, lCount)
            Dim lDocID As Int32
            Dim sParsedSentTime As String
            Dim lDocWDID As Int32, sDocWDName As String
            Dim oMailItem As Outlook.MailItem
            ' colMSG is read by position here and by EntryID key in step 4.
            oMailItem = colMSG(lCount)
            sParsedSentTime = ""
            Dim oCustomProperty As Outlook.UserProperty

            oCustomProperty = Nothing
            ' The code treats a Nothing result as an absent property. Any exception in this block
            ' jumps to the outer Catch, which clears oCustomProperty so the item is treated as
            ' unfiled and queued.
            Try
                oCustomProperty = oMailItem.UserProperties.Item("LordaLiaDocID")
                If oCustomProperty IsNot Nothing Then
                    ' A stored DocID of 0 counts as no filing. It is deleted so that the next
                    ' branch also clears the two companion properties.
                    If oCustomProperty.Value = 0 Then
                        oCustomProperty.Delete()
                        oCustomProperty = Nothing
                        oMailItem.Save()
                    End If
                End If
                If oCustomProperty Is Nothing Then
                    ' A DocID is looked up again here, so none of the three properties is left on
                    ' an item that has no valid filing.
                    oCustomProperty = oMailItem.UserProperties.Item("LordaLiaDocID")
                    If oCustomProperty IsNot Nothing Then
                        oCustomProperty.Delete()
                        oCustomProperty = Nothing
                        oMailItem.Save()
                    End If
                    oCustomProperty = oMailItem.UserProperties.Item("LordaLiaWDID")
                    If oCustomProperty IsNot Nothing Then
                        oCustomProperty.Delete()
                        oCustomProperty = Nothing
                        oMailItem.Save()
                    End If
                    oCustomProperty = oMailItem.UserProperties.Item("LordaLiaWDName")
                    If oCustomProperty IsNot Nothing Then
                        oCustomProperty.Delete()
                        oCustomProperty = Nothing
                        oMailItem.Save()
                    End If
                Else
                    ' Val reads leading digits only, so "123abc" gives 123 and "abc" gives 0. A
                    ' zero result takes the same clean-up path as a missing DocID.
                    lDocID = 0
                    Try
                        lDocID = CInt(Val(oCustomProperty.Value))
                    Catch ex As Exception

                    End Try
                    If lDocID = 0 Then
                        oCustomProperty.Delete()
                        oMailItem.Save()
                        oCustomProperty = Nothing
                        Try
                            oCustomProperty = oMailItem.UserProperties.Item("LordaLiaWDID")
                        Catch ex As Exception

                        End Try
                        If oCustomProperty IsNot Nothing Then
                            oCustomProperty.Delete()
                            oCustomProperty = Nothing
                            oMailItem.Save()
                        End If
                        oCustomProperty = Nothing
                        Try
                            oCustomProperty = oMailItem.UserProperties.Item("LordaLiaWDName")
                        Catch ex As Exception

                        End Try
                        If oCustomProperty IsNot Nothing Then
                            oCustomProperty.Delete()
                            oCustomProperty = Nothing
                            oMailItem.Save()
                        End If
                    Else
                        ' Defaults of 0 and an empty name stand when either property is missing or
                        ' unreadable. These values go straight to DocInFile.
                        lDocWDID = 0
                        sDocWDName = ""
                        oCustomProperty = Nothing
                        Try
                            oCustomProperty = oMailItem.UserProperties.Item("LordaLiaWDID")
                            lDocWDID = CInt(Val(oCustomProperty.Value))
                        Catch ex As Exception

                        End Try
                        oCustomProperty = Nothing
                        Try
                            oCustomProperty = oMailItem.UserProperties.Item("LordaLiaWDName")
                            sDocWDName = CStr(oCustomProperty.Value)
                        Catch ex As Exception

                        End Try
                        ' When the component reports that the document is not in the stored file,
                        ' WDID and WDName are deleted and re-added as text with the file found by
                        ' the component. DocID stays as it was.
                        If Not moDTTrawl.DocInFile(lDocID, lDocWDID) Then
                            oCustomProperty = Nothing
                            Try
                                oCustomProperty = oMailItem.UserProperties.Item("LordaLiaWDID")
                            Catch ex As Exception
                                oCustomProperty = Nothing
                            End Try
                            If oCustomProperty IsNot Nothing Then
                                oCustomProperty.Delete()
                                oMailItem.Save()
                                oCustomProperty = Nothing
                            End If
                            If oCustomProperty Is Nothing Then
                                Try
                                    oCustomProperty = oMailItem.UserProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
                                Catch ex As Exception

                                End Try
                            End If
                            If oCustomProperty IsNot Nothing Then
                                oCustomProperty.Value = moDTTrawl.GetFoundInFile.ToString
                                oMailItem.Save()
                            End If
                            oCustomProperty = Nothing
                            Try
                                oCustomProperty = oMailItem.UserProperties.Item("LordaLiaWDName")
                            Catch ex As Exception
                                oCustomProperty = Nothing
                            End Try
                            If oCustomProperty IsNot Nothing Then
                                oCustomProperty.Delete()
                                oMailItem.Save()
                                oCustomProperty = Nothing
                            End If
                            If oCustomProperty Is Nothing Then
                                Try
                                    oCustomProperty = oMailItem.UserProperties.Add("LordaLiaWDName", Outlook.OlUserPropertyType.olText)
                                Catch ex As Exception

                                End Try
                            End If

                            If oCustomProperty IsNot Nothing Then
                                oCustomProperty.Value = moDTTrawl.GetFoundInFileName()
                            End If
                            oCustomProperty = Nothing
                            oMailItem.Save()
                        End If
                    End If
                    ' What this read yields decides the next step. A property object means the
                    ' item already carries a filing and is not queued. Nothing, or an exception
                    ' caught below, sends it on to key building.
                    oCustomProperty = oMailItem.UserProperties.Item("LordaLiaDocID")
                End If
            Catch ex As Exception
                oCustomProperty = Nothing
            End Try

            If oCustomProperty Is Nothing Then

                Dim oAddressEntry As Outlook.AddressEntry
                Dim sSMTPAddress As String = "", sFoundAddress As String
                oAddressEntry = Nothing
                Try
                    ' The call is late-bound through CObj, so an item or Outlook build without
                    ' Sender only raises here, and the PropertyAccessor route below takes over.
                    oAddressEntry = CObj(oMailItem).Sender
                Catch ex As Exception

                End Try
                If oAddressEntry Is Nothing Then
                    Try
                        ' For versions above 11, a binary MAPI property read by its schema name is
                        ' converted to a hex string. That string is used as an entry ID to resolve
                        ' the sender through the session.
                        If gnOutlookVersion > 11 Then
                            Dim oPA As Outlook.PropertyAccessor = oMailItem.PropertyAccessor
                            Dim sAddressEx As String
                            sAddressEx = oPA.BinaryToString(oPA.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x00410102"))
                            Dim oNS As Outlook.NameSpace = moA.Session
                            oAddressEntry = oNS.GetAddressEntryFromID(sAddressEx)
                        End If
                    Catch ex As Exception

                    End Try
                End If

                sParsedSentTime = ""
                Dim bKnownUnresolvable As Boolean
                Try
                    If Not (oAddressEntry Is Nothing) Then
                        Try
                            ' Versions up to 12 take Address directly. Later versions ask Exchange
                            ' users for PrimarySmtpAddress, because their Address is not in SMTP
                            ' form, and use Address for every other entry type.
                            If gnOutlookVersion <= 12 Then
                                sSMTPAddress = RemoveEmailBrackets(oAddressEntry.Address)
                            Else
                                Dim oEntryTp As Outlook.OlAddressEntryUserType = oAddressEntry.AddressEntryUserType
                                If (oEntryTp = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry) Or (oEntryTp = Outlook.OlAddressEntryUserType.olExchangeRemoteUserAddressEntry) Then
                                    Dim oExchUser As Outlook.ExchangeUser = Nothing
                                    oExchUser = oAddressEntry.GetExchangeUser()
                                    If Not (oExchUser Is Nothing) Then
                                        sSMTPAddress = oExchUser.PrimarySmtpAddress
                                    End If
                                    oExchUser = Nothing
                                Else
                                    sSMTPAddress = RemoveEmailBrackets(oAddressEntry.Address)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    ' The value is normalised to "" so that the IndexOf checks below cannot fail
                    ' on Nothing.
                    If String.IsNullOrEmpty(sSMTPAddress) Then sSMTPAddress = ""

                    bKnownUnresolvable = False
                    ' A value without "@" is not taken as an SMTP address. A sender name already
                    ' known to be unresolvable is found in colUnresolvableAddresses, and that
                    ' skips every lookup below. A missing key throws, which leaves the flag False.
                    If sSMTPAddress.IndexOf("@") < 0 Then
                        Try
                            sSMTPAddress = colUnresolvableAddresses(oMailItem.SenderName())
                            bKnownUnresolvable = True
                        Catch ex As Exception

                        End Try
                    End If

                    If Not bKnownUnresolvable Then
                        If sSMTPAddress.IndexOf("@") < 0 Then
                            Try
                                ' colAddresses maps sender name to address. On a miss the sender
                                ' name itself is used, which has no "@" in most cases and so falls
                                ' through to the next checks.
                                sSMTPAddress = colAddresses(oMailItem.SenderName())
                            Catch ex As Exception
                                sSMTPAddress = oMailItem.SenderName()
                            End Try
                        End If
                        ' A SenderEmailAddress containing "@" is cached and used directly.
                        ' Otherwise GetSMTPAddress is tried with the name and the raw address, and
                        ' only a result with "@" is kept and cached.
                        If sSMTPAddress.IndexOf("@") < 0 Then
                            sFoundAddress = RemoveEmailBrackets(oMailItem.SenderEmailAddress)
                            If String.IsNullOrEmpty(sFoundAddress) Then sFoundAddress = ""
                            If sFoundAddress <> "" Then
                                If sFoundAddress.IndexOf("@") >= 0 Then
                                    Try
                                        colAddresses.Add(sFoundAddress, oMailItem.SenderName())
                                    Catch ex As Exception

                                    End Try
                                    sSMTPAddress = sFoundAddress
                                Else
                                    sFoundAddress = GetSMTPAddress(oMailItem.SenderName(), RemoveEmailBrackets(oMailItem.SenderEmailAddress))
                                    If sFoundAddress.IndexOf("@") >= 0 Then
                                        'ok we have an internal email in the From name
                                        Try
                                            colAddresses.Add(sFoundAddress, oMailItem.SenderName())
                                        Catch ex As Exception

                                        End Try
                                        sSMTPAddress = sFoundAddress
                                    End If
                                End If
                            End If
                        End If

                        ' As a last resort, the message is saved to a temporary .msg file and
                        ' parsed to read the sender address. The sent time is kept in
                        ' sParsedSentTime for use when the key is built.
                        If sSMTPAddress.IndexOf("@") < 0 Then
                            ' The temporary file is deleted as soon as the stream is closed,
                            ' whether or not parsing succeeded. Only the parsed object is used
                            ' afterwards.
                            Dim sFileName As String = Path.GetTempFileName()
                            oMailItem.SaveAs(sFileName, Outlook.OlSaveAsType.olMSG)
                            Dim oMsg As IOL.Message = Nothing
                            Try
                                Using oSr As System.IO.FileStream = System.IO.File.OpenRead(sFileName)
                                    oMsg = New IOL.Message(oSr)
                                End Using
                            Catch ex As Exception

                            End Try
                            Try
                                System.IO.File.Delete(sFileName)
                            Catch ex As Exception
                            End Try
                            If oMsg IsNot Nothing Then
                                Try
                                    sSMTPAddress = GetSMTPAddress(oMailItem.SenderName(), RemoveEmailBrackets(oMsg.FromAddressNOLDAP))
                                    If sSMTPAddress.IndexOf("@") >= 0 Then
                                        colAddresses.Add(sSMTPAddress, oMailItem.SenderName())
                                    End If
                                    sParsedSentTime = oMsg.ReceivedOrSentTime.ToString("yyyyMMddHHmmss")
                                Catch ex As Exception

                                End Try
                                oMsg.Dispose()
                            End If
                        End If
                    End If

                    ' When every route fails, the sender name becomes the address and is cached in
                    ' both collections. A later item from the same name then stops at the
                    ' unresolvable lookup instead of repeating the file parsing. Duplicate-key
                    ' errors are ignored.
                    If Not sSMTPAddress.IndexOf("@") >= 0 Then
                        sSMTPAddress = oMailItem.SenderName()
                        Try
                            colAddresses.Add(sSMTPAddress, sSMTPAddress)
                            colUnresolvableAddresses.Add(sSMTPAddress, sSMTPAddress)
                        Catch ex As Exception

                        End Try
                    End If

                Catch ex As Exception

                End Try

                ' Items without an EntryID are never queued, so step 4 never touches them.
                If Not String.IsNullOrEmpty(oMailItem.EntryID) Then
                    Dim sDesc As String
                    If String.IsNullOrEmpty(oMailItem.Subject) Then
                        sDesc = "No Subject"
                    Else
                        sDesc = oMailItem.Subject()
                    End If
                    If String.IsNullOrEmpty(sSMTPAddress) Then sSMTPAddress = ""
                    Dim sMsgKey As String = ""
                    Try
                        ' The format gives 14 zero-padded digits: a 4-digit year, then month, day,
                        ' hour, minute and second. The address is appended after them.
                        sMsgKey = Format(oMailItem.SentOn(), "yyyyMMddHHmmss")
                    Catch ex As Exception
                        If sParsedSentTime <> "" Then
                            sMsgKey = sParsedSentTime
                        End If
                    End Try

                    ' sMsgKey is only empty here when SentOn failed and no parsed time was kept, so
                    ' the message is saved and parsed now just to get its time.
                    If sMsgKey = "" Then
                        If sParsedSentTime = "" Then
                            Dim sFileName As String = Path.GetTempFileName()
                            oMailItem.SaveAs(sFileName, Outlook.OlSaveAsType.olMSG)
                            Dim oMsg As IOL.Message = Nothing
                            Try
                                Using oSr As System.IO.FileStream = System.IO.File.OpenRead(sFileName)
                                    oMsg = New IOL.Message(oSr)
                                End Using
                            Catch ex As Exception

                            End Try
                            Try
                                System.IO.File.Delete(sFileName)
                            Catch ex As Exception
                            End Try
                            If oMsg IsNot Nothing Then
                                Try
                                    sParsedSentTime = oMsg.ReceivedOrSentTime.ToString("yyyyMMddHHmmss")
                                Catch ex As Exception

                                End Try
                                oMsg.Dispose()
                            End If
                        End If

                        If sParsedSentTime <> "" Then
                            sMsgKey = sParsedSentTime
                        Else
                            ' Fourteen spaces keep the address at the same offset as in dated keys
                            ' when no time can be found.
                            sMsgKey = "              "
                        End If
                    End If

                    ' The address part is cut to 50 characters, so a key is at most 64 characters
                    ' long. A 60-character address keeps only its first 50.
                    If sSMTPAddress.Length() > 50 Then
                        sMsgKey = sMsgKey & sSMTPAddress.Substring(0, 50)
                    Else
                        sMsgKey = sMsgKey & sSMTPAddress
                    End If

                    ' The component receives the EntryID, the subject (or "No Subject") and the
                    ' key. The EntryID is what GetMSG later has to return for the lookup in step
                    ' 4.
                    moDTTrawl.AddMsg(oMailItem.EntryID(), sDesc, sMsgKey)
                End If
            End If
        Next lCount

        ' Step 3 is only sized here. Step 4 is sized from MSGCount, the number of queued messages,
        ' which can be smaller than colMSG.Count because filed items and items without an EntryID
        ' were not queued.
        moDTTrawl.SetStep(3, colMSG.Count, bSilent, bNoInput)
        moDTTrawl.SetStep(4, moDTTrawl.MSGCount(), bSilent, bNoInput)
        For lCount = 1 To moDTTrawl.MSGCount()
            moDTTrawl.SetStepValue(4, lCount)
            ' Only messages the component gives a nonzero document ID are stamped. The lookup into
            ' colMSG succeeds only when GetMSG yields the EntryID given to AddMsg, and a miss is
            ' swallowed and the message skipped.
            If moDTTrawl.GetFDOCID(lCount) <> 0 Then
                Dim oMailItem As Outlook.MailItem = Nothing
                Try
                    oMailItem = colMSG.Item(moDTTrawl.GetMSG(lCount))
                Catch ex As Exception

                End Try
                If oMailItem IsNot Nothing Then
                    Dim oCustomProperty As Outlook.UserProperty
                    oCustomProperty = Nothing
                    Try
                        oCustomProperty = oMailItem.UserProperties.Item("LordaLiaDocID")
                    Catch ex As Exception
                        oCustomProperty = Nothing
                    End Try
                    ' A missing property is added as text, and the Add is tried a second time if
                    ' the first attempt leaves nothing.
                    If oCustomProperty Is Nothing Then
                        Try
                            oCustomProperty = oMailItem.UserProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText)
                        Catch ex As Exception

                        End Try
                    End If
                    If oCustomProperty Is Nothing Then
                        Try
                            oCustomProperty = oMailItem.UserProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText)
                        Catch ex As Exception

                        End Try
                    End If
                    If oCustomProperty IsNot Nothing Then
                        ' GetFDOCID, GetFID and GetFIL go into DocID, WDID and WDName
                        ' respectively. All three are saved together by the single Save below.
                        oCustomProperty.Value = moDTTrawl.GetFDOCID(lCount)
                    End If
                    oCustomProperty = Nothing
                    Try
                        oCustomProperty = oMailItem.UserProperties.Item("LordaLiaWDID")
                    Catch ex As Exception
                        oCustomProperty = Nothing
                    End Try
                    If oCustomProperty Is Nothing Then
                        Try
                            oCustomProperty = oMailItem.UserProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
                        Catch ex As Exception

                        End Try
                    End If
                    If oCustomProperty Is Nothing Then
                        Try
                            oCustomProperty = oMailItem.UserProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
                        Catch ex As Exception

                        End Try
                    End If
                    If oCustomProperty IsNot Nothing Then
                        oCustomProperty.Value = moDTTrawl.GetFID(lCount)
                    End If
                    oCustomProperty = Nothing
                    Try
                        oCustomProperty = oMailItem.UserProperties.Item("LordaLiaWDName")
                    Catch ex As Exception
                        oCustomProperty = Nothing
                    End Try
                    If oCustomProperty Is Nothing Then
                        Try
                            oCustomProperty = oMailItem.UserProperties.Add("LordaLiaWDName", Outlook.OlUserPropertyType.olText)
                        Catch ex As Exception

                        End Try
                    End If
                    If oCustomProperty IsNot Nothing Then
                        oCustomProperty.Value = moDTTrawl.GetFIL(lCount)
                    End If
                    ' The item is saved once after all three properties are set. An item whose
                    ' properties could not be created is still saved with whatever was set.
                    oMailItem.Save()
                End If
            End If
        Next lCount

        ' Done is only reached after the full run. Every early Exit Sub after DTTrawlInit leaves
        ' the component without this call.
        moDTTrawl.Done()
    End Sub

#End Region

End Class
#End Region
