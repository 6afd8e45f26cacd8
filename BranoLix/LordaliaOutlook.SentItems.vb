' Connects an Outlook session to LordaLia. moA_ItemSend strips two LordaLia properties from each
' outgoing mail and records its subject and creation time in the shared fields msSubject and
' mdCreationDateTime. moSentItems_ItemAdd then reads and clears that record to decide which
' sent-folder item is the one just sent, finds the message it answers by conversation index, and
' files it with that message's document ID. The order matters: ItemAdd accepts the new item
' directly only when it matches what ItemSend recorded just before. HTMLEncode turns text into
' HTML numeric references, and CheckFolderFields converts LordaLia fields in the current folder to
' text type.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.Win32


Partial Public Class LordaliaOutlook

    ''' <summary>
    ''' Builds the result one character at a time, keeping a small safe set and encoding the rest.
    ''' Example: "Hi there!" followed by CRLF and "x" becomes
    ''' "Hi&amp;#32;there&amp;#33;&lt;BR&gt;x".
    ''' </summary>
    Function HTMLEncode(ByVal strOrg As String) As String
        Dim a As Long
        Dim sChar As String
        Dim strTemp As String

        ' Each CRLF pair is swapped for a marker made only of letters, so the loop passes it
        ' through unchanged and it becomes <BR> at the end. A lone CR or LF is encoded as &#13; or
        ' &#10;.
        strOrg = Replace(strOrg, Chr(13) + Chr(10), "ZZZBRZZZ")

        strTemp = ""

        ' Mid is 1-based, so the loop runs from 1 to Len; an empty input skips the loop and
        ' returns an empty string.
        For a = 1 To Len(strOrg)
            sChar = Mid(strOrg, a, 1)
            If sChar >= "a" And sChar <= "z" Then
                strTemp = strTemp & sChar
            ElseIf sChar >= "A" And sChar <= "Z" Then
                strTemp = strTemp & sChar
            ElseIf sChar >= "0" And sChar <= "9" Then
                strTemp = strTemp & sChar
            ElseIf sChar = "." Then
                strTemp = strTemp & sChar
            ElseIf sChar = ":" Then
                strTemp = strTemp & sChar
            ElseIf sChar = ";" Then
                strTemp = strTemp & sChar
            ElseIf sChar = "_" Then
                strTemp = strTemp & sChar
            ElseIf sChar = "#" Then
                strTemp = strTemp & sChar
            Else
                ' Anything other than letters, digits and . : ; _ # becomes a numeric reference. A
                ' space gives "&#32;" and "<" gives "&#60;".
                strTemp = strTemp & "&#" & AscW(sChar) & ";"
            End If
        Next

        ' The marker is swapped for <BR> only after the loop, so the angle brackets of <BR> are
        ' not themselves encoded.
        strTemp = Replace(strTemp, "ZZZBRZZZ", "<BR>")
        HTMLEncode = strTemp

    End Function

    ''' <summary>
    ''' Files a newly sent mail item into LordaLia and links it to the document of the message it
    ''' answers. Nothing is filed when AutoSaveSent is 0 or missing, when no LordaLia window is
    ''' found, or when the item is not a MailItem.
    ''' </summary>
    Private Sub moSentItems_ItemAdd(ByVal Item As Object) Handles moSentItems.ItemAdd
        Dim oMail As Outlook.MailItem = Nothing
        Dim oExistingItems As Outlook.Items
        Dim bAmDone As Boolean
        Dim dGivenCreationDateTime As Date
        Dim sGivenSubject As String
        Dim oKey As RegistryKey = GetLordaliaWDRegistryKey()
        If oKey Is Nothing Then
            Exit Sub
        End If

        Dim nAutoSaveSent As Integer = oKey.GetValue("AutoSaveSent", 0)
        If nAutoSaveSent = 0 Then Exit Sub

        Dim lDTWindow As Integer = GetLordaLiaWindow()

        If lDTWindow = 0 Then Exit Sub
        ' The window found here is handed to moDTSling before any item is examined or filed.
        moDTSling.SetDTWindow(lDTWindow)

        Try
            oMail = Item
        Catch ex As Exception
            Exit Sub
        End Try

        Dim sConversationIndex As String

        oExistingItems = moSentItems
        bAmDone = False

        ' The values recorded by moA_ItemSend are copied and cleared at once, so each send is
        ' matched at most once. A later ItemAdd with no new send compares against an empty subject
        ' and the default date, and so falls through to the folder search.
        dGivenCreationDateTime = mdCreationDateTime
        sGivenSubject = msSubject
        mdCreationDateTime = CDate(Nothing)
        msSubject = ""

        If oMail.Subject <> sGivenSubject Then bAmDone = True

        ' Example: if the recorded time is 10:00:00, an item created at 10:00:04 differs by 4
        ' seconds and is accepted as is; one created at 10:00:07 differs by 7, which is more than
        ' 5, so the folder is searched.
        If 5 < Math.Abs(DateDiff(DateInterval.Second, dGivenCreationDateTime, oMail.CreationTime)) Then
            bAmDone = True
        End If

        If bAmDone Then

            ' This For Each sets oMail, so when a match is found it is the matched sent item,
            ' not the one just added, that gets filed below. If nothing matches, bAmDone stays
            ' True and nothing is filed.
            For Each oItem As Object In oExistingItems

                ' Items that are not mails, and items dated before today (a positive day
                ' difference), are skipped; the folder is in no set order.
                If Not TypeOf oItem Is Outlook.MailItem Then Continue For
                oMail = oItem
                ' DateDiff by day counts midnight boundaries, so an item created at 23:59
                ' yesterday is skipped when the check runs at 00:01 today.
                If DateDiff(DateInterval.Day, oMail.CreationTime, Now) > 0 Then
                    Continue For
                End If
                If oMail.Subject = sGivenSubject Then
                    If Math.Abs(DateDiff(DateInterval.Second, dGivenCreationDateTime, oMail.CreationTime)) <= 5 Then
                        bAmDone = False
                        Exit For
                    End If
                End If

            Next
        End If

        oExistingItems = Nothing

        If Not bAmDone Then
            ' SaveItemsToLordalia takes a collection, so the single mail to file is wrapped in
            ' one.
            Dim oColl As New Collection
            oColl.Add(oMail)
            Dim nLinkedDocID As Integer = 0
            Dim oOriginal As Outlook.MailItem
            Dim sCI As String = ""
            Try
                ' If ConversationIndex cannot be read, sCI stays empty and no answered message is
                ' looked for.
                sCI = oMail.ConversationIndex
            Catch ex As Exception

            End Try

            If sCI <> "" Then
                oOriginal = Nothing
                Try
                    ' Candidates for the answered message are tried in this order: the item in the
                    ' active inspector, the first selected item in the active explorer, then each
                    ' open inspector. The first whose ConversationIndex is a prefix of the sent
                    ' mail's index is kept.
                    oOriginal = moA.ActiveInspector.CurrentItem
                    sConversationIndex = oOriginal.ConversationIndex
                Catch ex As Exception
                    oOriginal = Nothing
                    sConversationIndex = ""
                End Try
                If oOriginal IsNot Nothing Then
                    Try
                        ' A reply's ConversationIndex begins with its parent's, so a prefix test
                        ' finds the parent. When the candidate's index is longer than the sent
                        ' mail's, Substring throws and the catch drops the candidate.
                        If sConversationIndex <> oMail.ConversationIndex.Substring(0, sConversationIndex.Length) Then
                            oOriginal = Nothing
                            sConversationIndex = ""
                        End If
                    Catch ex As Exception
                        oOriginal = Nothing
                        sConversationIndex = ""
                    End Try
                End If
                If oOriginal Is Nothing Then
                    Try
                        ' An empty selection, or a selected item that is not a MailItem, throws
                        ' here; the catch leaves no candidate.
                        oOriginal = moA.ActiveExplorer.Selection.Item(1)
                        sConversationIndex = oOriginal.ConversationIndex
                    Catch ex As Exception
                        oOriginal = Nothing
                        sConversationIndex = ""
                    End Try
                End If
                If oOriginal IsNot Nothing Then
                    Try
                        If sConversationIndex <> oMail.ConversationIndex.Substring(0, sConversationIndex.Length) Then
                            oOriginal = Nothing
                            sConversationIndex = ""
                        End If
                    Catch ex As Exception
                        oOriginal = Nothing
                        sConversationIndex = ""
                    End Try
                End If
                If oOriginal Is Nothing Then
                    ' Each open inspector is tried in turn. A CurrentItem that is not a MailItem
                    ' fails the assignment and is skipped.
                    For Each oI As Outlook.Inspector In moA.Inspectors
                        oOriginal = Nothing
                        Try
                            oOriginal = oI.CurrentItem
                            sConversationIndex = oOriginal.ConversationIndex
                        Catch ex As Exception
                            oOriginal = Nothing
                            sConversationIndex = ""
                        End Try
                        If oOriginal IsNot Nothing Then
                            Try
                                If sConversationIndex <> oMail.ConversationIndex.Substring(0, sConversationIndex.Length) Then
                                    oOriginal = Nothing
                                    sConversationIndex = ""
                                End If
                            Catch ex As Exception
                                oOriginal = Nothing
                                sConversationIndex = ""
                            End Try
                        End If
                        If oOriginal IsNot Nothing Then
                            Exit For
                        End If
                    Next
                End If
                If oOriginal IsNot Nothing Then
                    Dim bSame As Boolean
                    Try
                        ' The same prefix test is repeated against the kept candidate before its
                        ' document ID is used.
                        If oOriginal.ConversationIndex = oMail.ConversationIndex.Substring(0, sConversationIndex.Length) Then
                            bSame = True
                        Else
                            bSame = False
                        End If
                    Catch ex As Exception
                        bSame = False
                    End Try
                    If bSame Then
                        ' This is called on the answered message before its LordaLiaDocID property
                        ' is read.
                        CheckIfItemInLordalia(oOriginal)
                        Dim oProp As Outlook.UserProperty
                        Dim oProps As Outlook.UserProperties = Nothing
                        oProp = Nothing
                        Try
                            oProps = oOriginal.UserProperties
                        Catch ex As Exception
                        End Try

                        If oProps IsNot Nothing Then
                            Try
                                ' A Nothing result and an exception both leave oProp as Nothing,
                                ' which jumps straight to filing without a link.
                                oProp = oProps.Item("LordaLiaDocID")
                            Catch ex As Exception
                            End Try
                        End If
                        If oProp Is Nothing Then GoTo SaveSentItem
                        ' Val gives 0 for text that is not numeric. nLinkedDocID also stays 0 when
                        ' the property is missing, and the item is then filed without a link.
                        nLinkedDocID = Val(oProp.Value.ToString)
                    End If
                End If
            End If
SaveSentItem:
            ' nLinkedDocID is 0 when no answered message was found, when its index did not match,
            ' or when it had no LordaLiaDocID.
            SaveItemsToLordalia(oColl, True, nLinkedDocID)
        End If

    End Sub

    ''' <summary>
    ''' Runs when a mail is sent, before its copy reaches the sent folder. It removes the
    ''' LordaLiaWDID and LordaLiaWDName properties, forces a save, and records the subject and
    ''' creation time that moSentItems_ItemAdd matches against.
    ''' </summary>
    Private Sub moA_ItemSend(ByVal Item As Object, ByRef Cancel As Boolean) Handles moA.ItemSend

        Dim oMail As Outlook.MailItem
        Dim oProperty As Outlook.UserProperty

        Dim sSubject As String

        Try
            oMail = Item
        Catch ex As Exception
            Exit Sub
        End Try

        oProperty = Nothing
        Try
            ' Either a Nothing result or a caught exception means the property is absent, and
            ' nothing is deleted.
            oProperty = oMail.UserProperties.Item("LordaLiaWDID")
        Catch ex As Exception

        End Try
        If oProperty IsNot Nothing Then
            oProperty.Delete()
        End If

        oProperty = Nothing
        Try
            oProperty = oMail.UserProperties.Item("LordaLiaWDName")
        Catch ex As Exception

        End Try
        If oProperty IsNot Nothing Then
            oProperty.Delete()
        End If

        sSubject = ""
        ' Below version 12 the subject is changed and then restored, with a save after each
        ' change. If the subject already is "saving ...", a fourth dot is added so that it still
        ' differs.
        If gnOutlookVersion < 12 Then
            sSubject = oMail.Subject
            If sSubject <> "saving ..." Then
                oMail.Subject = "saving ..."
            Else
                oMail.Subject = "saving ...."
            End If
        End If

        'need to set item as saved
        'otherwise when the subject changes the new subject is passed to Lordalia
        'during moSentItems_ItemAdd

        oMail.Save()

        If gnOutlookVersion < 12 Then
            oMail.Subject = sSubject
            oMail.Save()
        End If

        mdCreationDateTime = oMail.CreationTime
        ' DateDiff by year counts calendar-year boundaries. A creation time more than 20 years
        ' from now is treated as unusable and replaced by Now, so the 5-second window in ItemAdd
        ' compares against the send time.
        If 20 < Math.Abs(DateDiff(DateInterval.Year, mdCreationDateTime, Now)) Then
            mdCreationDateTime = Now
        End If
        ' This is read after the subject has been restored, so the real subject is recorded rather
        ' than the temporary "saving ..." text.
        msSubject = oMail.Subject

    End Sub

    ''' <summary>
    ''' Converts the LordaLiaDocID and LordaLiaWDID fields of the current folder and its items to
    ''' text. Returns True when no change is needed, on Outlook versions below 12, or when the check
    ''' throws. Returns False after upgrading or when there is no active explorer.
    ''' </summary>
    Private Function CheckFolderFields() As Boolean

        Dim lCount As Integer
        Dim oExplorer As Outlook.Explorer
        Dim oUDP As Outlook.UserDefinedProperty

        Dim oM As Outlook.MailItem
        Dim oP As Outlook.UserProperty
        Dim oNewP As Outlook.UserProperty

        Dim bHasChanged As Boolean
        Try
            oExplorer = moA.ActiveExplorer
        Catch ex As Exception
            Return False
        End Try

        ' The version check comes after the explorer lookup, so a missing explorer gives False
        ' even on versions below 12.
        If gnOutlookVersion < 12 Then Return True

        Try
            ' Only the type of the folder's LordaLiaWDID definition decides whether an upgrade
            ' runs. A non-text LordaLiaDocID definition on its own triggers nothing.
            oUDP = oExplorer.CurrentFolder.UserDefinedProperties.Item("LordaLiaWDID")
            If oUDP IsNot Nothing Then
                If oUDP.Type <> Outlook.OlUserPropertyType.olText Then
                    MsgBox("Your mailbox needs to be updated for this version of " + gsBranding + ".")
                    ' The wait cursor set here is reset to the default only after the final
                    ' message.
                    Cursor.Current = Cursors.WaitCursor

                    GoTo UpgradeFields
                Else
                    Return True
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            Return True
        End Try

UpgradeFields:
        Try
            ' Leftover temporary definitions are removed first, so that the existence checks after
            ' the first pass reflect only this run.
            oUDP = oExplorer.CurrentFolder.UserDefinedProperties.Item("LordaLiaDocID2")
            If oUDP IsNot Nothing Then oUDP.Delete()
        Catch ex As Exception

        End Try
        Try
            oUDP = oExplorer.CurrentFolder.UserDefinedProperties.Item("LordaLiaWDID2")
            If oUDP IsNot Nothing Then oUDP.Delete()
        Catch ex As Exception

        End Try
        ' First pass: each non-text property is copied as text to a temporary name ending in 2,
        ' and the original is deleted. Moving the value through a second name frees the original
        ' name, so it can be added again as text. Items that are not MailItems fail the assignment
        ' and are skipped.
        For lCount = 1 To oExplorer.CurrentFolder.Items.Count
            oM = Nothing
            bHasChanged = False
            Try
                oM = oExplorer.CurrentFolder.Items.Item(lCount)
            Catch ex As Exception
            End Try
            If oM IsNot Nothing Then
                oP = Nothing
                Try
                    oP = oM.UserProperties("LordaLiaDocID")
                Catch ex As Exception
                End Try
                If oP IsNot Nothing Then
                    If oP.Type <> Outlook.OlUserPropertyType.olText Then
                        Try
                            oNewP = oM.UserProperties.Add("LordaLiaDocID2", Outlook.OlUserPropertyType.olText)
                            oNewP.Value = oP.Value.ToString
                            oP.Delete()
                            bHasChanged = True
                        Catch ex As Exception

                        End Try
                    End If
                End If
                oP = Nothing
                Try
                    oP = oM.UserProperties("LordaLiaWDID")
                Catch ex As Exception
                End Try
                If oP IsNot Nothing Then
                    Try
                        If oP.Type <> Outlook.OlUserPropertyType.olText Then
                            oNewP = oM.UserProperties.Add("LordaLiaWDID2", Outlook.OlUserPropertyType.olText)
                            oNewP.Value = oP.Value.ToString
                            oP.Delete()
                            bHasChanged = True
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If
            ' An item is saved only when at least one of its properties was moved, so unchanged
            ' items are not rewritten.
            If bHasChanged Then
                oM.Save()
            End If
        Next
        Try
            oUDP = Nothing
            ' UserProperties.Add also adds the field to the folder by default, so the folder has a
            ' LordaLiaDocID2 definition only if some item was converted. Only then is the old
            ' non-text folder definition deleted.
            oUDP = oExplorer.CurrentFolder.UserDefinedProperties.Item("LordaLiaDocID2")
            If oUDP IsNot Nothing Then
                oUDP = oExplorer.CurrentFolder.UserDefinedProperties.Item("LordaLiaDocID")
                If oUDP IsNot Nothing Then oUDP.Delete()
            End If
        Catch ex As Exception

        End Try
        Try
            oUDP = Nothing
            oUDP = oExplorer.CurrentFolder.UserDefinedProperties.Item("LordaLiaWDID2")
            If oUDP IsNot Nothing Then
                oUDP = oExplorer.CurrentFolder.UserDefinedProperties.Item("LordaLiaWDID")
                If oUDP IsNot Nothing Then oUDP.Delete()
            End If
        Catch ex As Exception

        End Try
        ' Second pass: each temporary property is moved back under its original name with text
        ' type, then deleted.
        For lCount = 1 To oExplorer.CurrentFolder.Items.Count
            oM = Nothing
            bHasChanged = False
            Try
                oM = oExplorer.CurrentFolder.Items.Item(lCount)
            Catch ex As Exception
            End Try
            If oM IsNot Nothing Then
                oP = Nothing
                Try
                    oP = oM.UserProperties("LordaLiaDocID2")
                Catch ex As Exception
                End Try
                If oP IsNot Nothing Then
                    Try
                        oNewP = oM.UserProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText)
                        oNewP.Value = oP.Value
                        oP.Delete()
                        bHasChanged = True
                    Catch ex As Exception

                    End Try
                End If
                oP = Nothing
                Try
                    oP = oM.UserProperties("LordaLiaWDID2")
                Catch ex As Exception
                End Try
                If oP IsNot Nothing Then
                    Try
                        oNewP = oM.UserProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
                        oNewP.Value = oP.Value
                        oP.Delete()
                        bHasChanged = True
                    Catch ex As Exception

                    End Try
                End If
            End If
            If bHasChanged Then
                oM.Save()
            End If
        Next
        ' The temporary folder definitions are no longer needed once every item carries the
        ' original names again.
        Try
            oUDP = oExplorer.CurrentFolder.UserDefinedProperties.Item("LordaLiaDocID2")
            If oUDP IsNot Nothing Then oUDP.Delete()
        Catch ex As Exception

        End Try
        Try
            oUDP = oExplorer.CurrentFolder.UserDefinedProperties.Item("LordaLiaWDID2")
            If oUDP IsNot Nothing Then oUDP.Delete()
        Catch ex As Exception

        End Try
        ' The text definitions are added if missing, so the folder has both fields even when no
        ' item needed converting.
        Try
            oUDP = oExplorer.CurrentFolder.UserDefinedProperties.Item("LordaLiaDocID")
            If oUDP Is Nothing Then
                oUDP = oExplorer.CurrentFolder.UserDefinedProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText)
            End If
        Catch ex As Exception

        End Try
        Try
            oUDP = oExplorer.CurrentFolder.UserDefinedProperties.Item("LordaLiaWDID")
            If oUDP Is Nothing Then
                oUDP = oExplorer.CurrentFolder.UserDefinedProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
            End If
        Catch ex As Exception

        End Try
        MsgBox("The folder has been updated. Please remove the " + gsBranding + " view columns and re-introduce them into your view.")
        Cursor.Current = Cursors.Default

        Return False

    End Function

End Class
