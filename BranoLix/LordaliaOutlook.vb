' Files Outlook mail into a separate desktop document application, and asks that application to
' show stored mail. It finds the application by the title of its top-level window. Each command
' first gets that window through GetLordaLiaWindow. That function launches the application,
' creates moDTSling when needed and caches the company name in msCoName for the title match. The
' handle it finds is then either given to moDTSling.SetDTWindow or used with TryToPostMessage to
' send a numbered message carrying a document ID. The LordaLiaDocID user property on a mail item
' links it to a stored document, and the LordaLiaWDID field on its folder must be text before
' filing or lookup go ahead.
Imports Microsoft.Office.Interop

Partial Public Class LordaliaOutlook

    Private Declare Auto Function GetShortPathName Lib "kernel32.dll" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Int32) As Int32
    Private Declare Ansi Function PostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Ansi Function SendMessage Lib "user32.dll" Alias "SendMessageW" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Ansi Function FindWindow Lib "user32.dll" Alias "FindWindowA" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpClassName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpWindowName As String) As IntPtr
    Private Declare Auto Function FindWindowEx Lib "user32.dll" (ByVal lpParentWindow As IntPtr, ByVal lpNextChild As IntPtr, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpClassName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpWindowName As String) As IntPtr
    ''' <summary>
    ''' Returns the ID of the thread that created the window, or 0 for an invalid handle, and writes
    ''' the owning process ID into hPid; GetLordaLiaWindow uses both values to test each candidate
    ''' window.
    ''' </summary>
    Private Declare Auto Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef hPid As IntPtr) As Integer

    Private WithEvents moSentItems As Outlook.Items

    ''' <summary>
    ''' Every command reads the current item, inspector, explorer or selection through this Outlook
    ''' application object.
    ''' </summary>
    Private WithEvents moA As Outlook.Application

    Private mdCreationDateTime As Date
    Private msSubject As String
    ''' <summary>
    ''' Company name taken from moDTSling. It is fetched only while empty, then reused and appended
    ''' to both window titles that GetLordaLiaWindow searches for.
    ''' </summary>
    Private msCoName As String
    Public Event CurDoc As CurDocEventHandler
    Public Event SavingNow As SavingNowEventHandler

    ''' <summary>
    ''' Gives callers the same product name that every message box here builds from gsBranding.
    ''' </summary>
    Public Function Branding() As String
        Branding = gsBranding
    End Function

    ''' <summary>
    ''' Shows the about box for the Outlook host. An empty version string is shown as "unknown", and
    ''' if the form cannot be built the error is reported and no dialog appears.
    ''' </summary>
    Public Sub About()
        Dim oFrm As fAbout = Nothing

        If String.IsNullOrEmpty(gsOutlookAddinVersion) Then
            gsOutlookAddinVersion = "unknown"
        End If

        Try
            oFrm = New fAbout(gsOutlookAddinVersion, "Outlook")
        Catch ex As Exception
            MsgBox("error creating fAbout, " & ex.ToString & ": " & ex.Message)
        End Try

        If oFrm IsNot Nothing Then
            oFrm.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Files the one mail shown in the active window by passing it alone to SaveItemsToLordalia.
    ''' The command stops without filing when DTDocsRunning returns True, when no application window
    ''' is found, when the current item is not mail, or when its folder's field has the wrong type.
    ''' </summary>
    Public Sub SaveOpenMailToLordalia()

        If DTDocsRunning() Then
            Exit Sub
        End If

        Dim iHWND As Integer

        Dim colItems As Collection
        Dim oMAPIFold As Outlook.MAPIFolder
        Dim oUDP As Outlook.UserDefinedProperty

        ' check the necessary things are there
        iHWND = GetLordaLiaWindow()
        If iHWND = 0 Then
            Exit Sub
        End If
        ' Points moDTSling at the window just found before SaveItemsToLordalia runs.
        moDTSling.SetDTWindow(iHWND)

        Dim oMailItem As Outlook.MailItem

        ' it's not getting the mail item properly if a new one is selected. So:
        Try
            ' The cast throws when the current item is not a MailItem, for example a contact, and
            ' that ends the command.
            oMailItem = CType(moA.ActiveWindow.CurrentItem(), Outlook.MailItem)

        Catch ex As Exception
            Exit Sub
        End Try

        ' Returns the folder that an item is currently in:

        Try
            ' Any failure from here through the folder check ends the command without filing.
            oMailItem = CType(moA.ActiveWindow.CurrentItem, Outlook.MailItem)

            oMAPIFold = oMailItem.Parent
            ' ok.  check that the UDF is text, not currency or whatever.
            oUDP = oMAPIFold.UserDefinedProperties("LordaLiaWDID")

            ' A folder without the LordaLiaWDID field passes. Filing is blocked only when that
            ' field exists with a type other than text.
            If (oUDP IsNot Nothing) Then
                If Not oUDP.Type = Outlook.OlUserPropertyType.olText Then
                    MsgBox("Your " & gsBranding & " Folder """ & oMAPIFold.Name & """ needs to be updated for this version of " & gsBranding & ". This will happen automatically when you Check Filing on that folder. Please do that before using any other " & gsBranding & " functionality on this folder.")
                    Exit Sub
                End If
            End If


        Catch ex As Exception
            oMailItem = Nothing
            Exit Sub
        End Try

        ' Ok, just do one
        colItems = New Collection
        colItems.Add(oMailItem)

        ' The one-item collection is passed with False and 0. SaveMailToLordalia instead hands its
        ' collection to the fSaveNew form.
        SaveItemsToLordalia(colItems, False, 0)

    End Sub

    ''' <summary>
    ''' Lets the user pick files through the attachment component and adds each one to the mail open
    ''' in the active inspector.
    ''' </summary>
    Public Sub AddAttachmentsFromLordaLia()

        If DTDocsRunning() Then
            Exit Sub
        End If

        Dim lAttCount As Integer
        Dim lAtt As Integer

        Dim oIns As Outlook.Inspector
        Dim oMI As Outlook.MailItem

        ' The component is created once and kept in moAtt for later calls. If creation fails, the
        ' error is reported and nothing is attached.
        If moAtt Is Nothing Then
            Try
                moAtt = New WL.cAddAttachments

            Catch ex As Exception
                MsgBox("Cannot create Attachment Component: " & ex.ToString & ": " & ex.Message)
                Exit Sub
            End Try
        End If

        ' With no open inspector, oIns is Nothing and reading CurrentItem throws, so the command
        ' ends before SelectAttachments runs.
        Try
            oIns = moA.ActiveInspector

            oMI = oIns.CurrentItem
        Catch ex As Exception
            Exit Sub
        End Try

        moAtt.SelectAttachments()

        lAttCount = moAtt.AttachmentCount
        ' Indexes run from 1 to AttachmentCount, so a count of 0 adds nothing. Each Add passes the
        ' file path and the display name from the same index and leaves position and type at their
        ' defaults.
        For lAtt = 1 To lAttCount
            Try
                oMI.Attachments.Add(moAtt.AttachmentFile(lAtt), , , moAtt.AttachmentName(lAtt))

            Catch ex As Exception
                ' add as far as we can
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Asks the document application to show the stored document for one mail. The mail comes from
    ''' the active window first and, failing that, from an explorer selection of exactly one item.
    ''' Its LordaLiaDocID must be a nonzero integer, which is then posted with message number 4097
    ''' to the window found.
    ''' </summary>
    Public sub FindMailInLordalia

        If DTDocsRunning() Then
            Exit Sub
        End If

        Dim iHWND As Integer

        Dim iDocID As Integer

        Dim oEXP As Outlook.Explorer = Nothing
        Dim oMAPIFold As Outlook.MAPIFolder
        Dim oUDP As Outlook.UserDefinedProperty
        Dim oIns As Outlook.Inspector
        Dim oMI As Outlook.MailItem
        Dim oSelected As Outlook.Selection = Nothing
        Dim oUP As Outlook.UserProperty

        oIns = Nothing
        oMI = Nothing
        Try
            oMI = CType(moA.ActiveWindow.CurrentItem(), Outlook.MailItem)

            ' Returns the folder that an item is currently in:
            oMAPIFold = oMI.Parent
            ' ok.  check that the UDF is text, not currency or whatever.
            oUDP = oMAPIFold.UserDefinedProperties("LordaLiaWDID")
            If Not oUDP Is Nothing Then
                If Not oUDP.Type = Outlook.OlUserPropertyType.olText Then
                    MsgBox("Your " & gsBranding & " Folder """ & oMAPIFold.Name & """ needs to be updated for this version of " & gsBranding & ". This will happen automatically when you Check Filing on that folder. Please do that before using any other " & gsBranding & " functionality on this folder.")
                    Exit Sub
                End If

            End If

        Catch ex As Exception
            ' Any failure here, including a current item that is not mail, falls back to the
            ' explorer selection below instead of ending the command.
            oIns = Nothing
            oMI = Nothing
        End Try

        If oMI Is Nothing Then
            Try
                oEXP = moA.ActiveExplorer
                oSelected = oEXP.Selection
            Catch ex As Exception
                oEXP = Nothing
                oSelected = Nothing
            End Try
        End If

        ' A selection is only present when the active-window path found no mail.
        If oSelected IsNot Nothing Then

            If Not CheckFolderFields() Then
                Exit Sub
            End If

            ' An empty or multi-item selection ends the command with no prompt. A single item that
            ' is not mail leaves oMI as Nothing and reaches the prompt below.
            If oSelected.Count <> 1 Then
                Exit Sub
            End If

            Try
                oMI = oSelected(1)
            Catch ex As Exception

            End Try
        End If

        If oMI Is Nothing Then
            MsgBox("Please select a single Mail Item")
            Exit Sub
        End If

        oUP = Nothing
        Try
            oUP = oMI.UserProperties("LordaLiaDocID")
            If Not oUP Is Nothing Then
                ' A LordaLiaDocID of 0 counts as not filed, the same as a missing property.
                If oUP.Value = 0 Then
                    oUP = Nothing
                End If
            End If
        Catch ex As Exception

        End Try

        'This check is to see if the email active in outlook has a LordaliaDocId property set to a integer number
        If oUP Is Nothing Then
            MsgBox("Please select a document that has been stored in " & gsBranding & ". You may need to Check Filing to bring all your documents up to date.")
            Exit Sub
        End If

        iDocID = 0
        Try
            ' CType turns a text value such as "152" into 152. Text that is not a number throws,
            ' is treated as 0 and gives the same prompt.
            iDocID = CType(oUP.Value, Integer)

        Catch ex As Exception
            iDocID = 0
        End Try

        If iDocID = 0 Then
            MsgBox("Please select a document that has been stored in " & gsBranding & ". You may need to Check Filing to bring all your documents up to date.")
            Exit Sub

        End If

        iHWND = GetLordaLiaWindow()

        ' When no window is found the command ends silently, even though a valid document ID was
        ' read.
        If iHWND <> 0 Then

            TryToPostMessage(iHWND, 4097, iDocID)
            ' put the DTSling in touch with that window, may be important if there are 2 or more.
            moDTSling.SetDTWindow(iHWND)
        End If

    End Sub

    ''' <summary>
    ''' Returns the handle of the application's window that runs in the same Windows session as
    ''' Outlook, or 0. LaunchLordaLia(True) returning False, a failure to create moDTSling, or a
    ''' failed search also give 0. moDTSling is created before the search because the company name
    ''' in the title comes from it.
    ''' </summary>
    Public Function GetLordaLiaWindow() As Integer
        Dim iPid As IntPtr
        Dim lThreadId As Integer

        Dim iWin1 As Integer
        Dim iWinAfter As Integer

        Dim oProc As Process
        Dim oCurProc As Process

        If LaunchLordaLia(True) = False Then
            Return 0
        End If

        If moDTSling Is Nothing Then
            Try
                moDTSling = New WL.DTSling

            Catch ex As Exception
                MsgBox("Cannot create " & gsBranding & " Component: " & ex.ToString & " - " & ex.Message)
                Return 0
            End Try

        End If

        ' ok, got our reference to the dll
        ' locate the app

        If msCoName = "" Then
            msCoName = moDTSling.CoName
        End If

        Try

            ' Windows with a matching title are accepted only when their process runs in this
            ' session. For msCoName "North" the titles matched are exactly "LordaLia Office
            ' Control - North" and "CalveTra Docs - North".
            oCurProc = Process.GetCurrentProcess

            ' The search covers top-level windows, starting from the first. The second title is
            ' tried only when no window has the first.
            iWin1 = FindWindowEx(IntPtr.Zero, IntPtr.Zero, vbNullString, "LordaLia Office Control - " & msCoName)
            If iWin1 = 0 Then
                iWin1 = FindWindowEx(IntPtr.Zero, IntPtr.Zero, vbNullString, "CalveTra Docs - " & msCoName)
            End If


        Catch ex As Exception
            Return 0
        End Try

        ' Walks the matching windows until one belongs to a process in Outlook's session. When the
        ' walk runs out, iWin1 is 0, and that is returned.
        While iWin1 <> 0
            lThreadId = 0
            Try
                ' A zero thread ID means the handle is no longer a valid window, so it is skipped.
                lThreadId = GetWindowThreadProcessId(iWin1, iPid)
            Catch ex As Exception

            End Try

            If Not lThreadId = 0 Then

                oProc = Nothing
                Try
                    ' The process may have exited after its window was found; oProc then stays
                    ' Nothing and the search moves on.
                    oProc = Process.GetProcessById(iPid)
                Catch ex As Exception

                End Try

                If Not oProc Is Nothing Then
                    If oProc.SessionId = oCurProc.SessionId Then
                        Exit While

                    End If

                End If

            End If

            Try
                ' Both titles are searched after the window just skipped.
                iWinAfter = iWin1
                ' Searching after iWinAfter rather than from the start keeps the loop from finding
                ' the same rejected window again.
                iWin1 = FindWindowEx(IntPtr.Zero, iWinAfter, vbNullString, "LordaLia Office Control - " & msCoName)
                If iWin1 = 0 Then
                    iWin1 = FindWindowEx(IntPtr.Zero, iWinAfter, vbNullString, "CalveTra Docs - " & msCoName)
                End If

            Catch ex As Exception
                iWin1 = 0
            End Try

        End While

        GetLordaLiaWindow = iWin1

    End Function

    ''' <summary>
    ''' Closes the open mail and discards unsaved changes, then posts message number 4101 with its
    ''' document ID to the window found. Only mail open in an inspector is handled; the explorer
    ''' selection is not consulted.
    ''' </summary>
    Public sub PreviousEmail

        Dim iHWND As Integer
        Dim iDocID As Integer

        Dim oIns As Outlook.Inspector = Nothing
        Dim oMI As Outlook.MailItem
        Dim oUP As Outlook.UserProperty

        ' check the necessary things are there
        iHWND = GetLordaLiaWindow()
        If iHWND = 0 Then
            Exit Sub
        End If

        Try
            oIns = moA.ActiveInspector

        Catch ex As Exception

        End Try

        If oIns Is Nothing Then
            Exit Sub
        End If

        oMI = Nothing
        Try
            oMI = CType(oIns.CurrentItem, Outlook.MailItem)

        Catch ex As Exception

        End Try

        If oMI Is Nothing Then
            Exit Sub

        End If

        oUP = Nothing
        Try
            oUP = oMI.UserProperties("LordaLiaDocID")
            If Not oUP Is Nothing Then
                If oUP.Value = 0 Then
                    oUP = Nothing
                End If
            End If

        Catch ex As Exception

        End Try

        ' Mail without a usable LordaLiaDocID still sends 0.
        iDocID = 0
        If Not oUP Is Nothing Then

            Try
                iDocID = CType(oUP.Value, Integer)

            Catch ex As Exception
                iDocID = 0
            End Try
        End If

        Try
            ' Closing and posting share one Try, so if Close throws, nothing is posted.
            oMI.Close(Outlook.OlInspectorClose.olDiscard)

            TryToPostMessage(iHWND, 4101, iDocID)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Works like PreviousEmail, including closing the open mail and discarding changes, but posts
    ''' message number 4102.
    ''' </summary>
    Public sub NextEmail

        Dim iHWND As Integer
        Dim iDocID As Integer

        Dim oIns As Outlook.Inspector = Nothing
        Dim oMI As Outlook.MailItem
        Dim oUP As Outlook.UserProperty

        ' check the necessary things are there
        iHWND = GetLordaLiaWindow()
        If iHWND = 0 Then
            Exit Sub
        End If

        Try
            oIns = moA.ActiveInspector

        Catch ex As Exception

        End Try

        If oIns Is Nothing Then
            Exit Sub
        End If

        oMI = Nothing
        Try
            oMI = CType(oIns.CurrentItem, Outlook.MailItem)

        Catch ex As Exception

        End Try

        If oMI Is Nothing Then
            Exit Sub

        End If

        oUP = Nothing
        Try
            oUP = oMI.UserProperties("LordaLiaDocID")
            If Not oUP Is Nothing Then
                If oUP.Value = 0 Then
                    oUP = Nothing
                End If
            End If

        Catch ex As Exception

        End Try

        iDocID = 0
        If Not oUP Is Nothing Then

            Try
                iDocID = CType(oUP.Value, Integer)

            Catch ex As Exception
                iDocID = 0
            End Try
        End If

        Try
            ' As in PreviousEmail, a Close that throws skips the post.
            oMI.Close(Outlook.OlInspectorClose.olDiscard)

            TryToPostMessage(iHWND, 4102, iDocID)

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Files the mail selected in the active explorer through the fSaveNew form, after asking what
    ''' to do about unsent items. Selected items that are not mail are dropped silently.
    ''' </summary>
    Public Sub SaveMailToLordalia()

        If DTDocsRunning() Then
            Exit Sub
        End If

        Dim bSentFolder As Boolean
        Dim colItems As Collection
        Dim i As Integer

        Dim iHWND As Integer

        Dim oEXP As Outlook.Explorer = Nothing
        Dim oMI As Outlook.MailItem
        Dim olSelected As Outlook.Selection = Nothing
        Dim sFolderPath As String
        Dim oFrm As fSaveNew

        ' check the necessary things are there
        iHWND = GetLordaLiaWindow()
        If iHWND = 0 Then
            Exit Sub
        End If
        ' As in SaveOpenMailToLordalia, moDTSling is pointed at the window found before anything
        ' is filed.
        moDTSling.SetDTWindow(iHWND)

        ' see if we are in the SentFolder
        ' if we are then set the bSentFolder flag so it is remembered

        ' ok, get the items
        ' just get the selection, cos it is a toolbar event, not an event event.
        ' If it is an event event we'd get the item itself

        Try

            oEXP = moA.ActiveExplorer
            olSelected = oEXP.Selection
        Catch ex As Exception
            Exit Sub
        End Try

        If oEXP Is Nothing Then
            Exit Sub
        End If

        If olSelected Is Nothing Then
            Exit Sub
        End If

        ' Any folder path containing "sent", in any case, sets the flag; for example
        ' "\\Mailbox\Sent Items".
        sFolderPath = ""
        bSentFolder = False
        Try
            sFolderPath = oEXP.CurrentFolder.FolderPath
            If sFolderPath.IndexOf("sent", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                bSentFolder = True
            End If
        Catch ex As Exception

        End Try


        Dim bAllItemsSent As Boolean

        colItems = New Collection
        bAllItemsSent = True

        ' Each item that casts to MailItem is kept, and a single unsent one clears bAllItemsSent.
        For i = 1 To olSelected.Count
            oMI = Nothing
            Try
                oMI = CType(olSelected(i), Outlook.MailItem)

            Catch ex As Exception
            End Try

            If Not oMI Is Nothing Then
                colItems.Add(oMI)
                If Not oMI.Sent Then
                    bAllItemsSent = False
                End If
            End If
        Next i

        If Not bAllItemsSent Then

            ' vbDefaultButton3 makes Cancel the default. Yes keeps every selected mail item, No
            ' keeps only sent ones, and Cancel files nothing.
            Select Case MsgBox("Your selection contains items that have not been sent. Are you sure you want to save these to " & gsBranding & "?", vbYesNoCancel + vbDefaultButton3, "Unsent Items")
                Case vbCancel
                    Exit Sub

                Case vbNo
                    ' ok, start again
                    colItems = New Collection
                    ' The selection is read again rather than filtering colItems. If none of the
                    ' mail was sent, the collection ends up empty and no form opens.
                    For i = 1 To olSelected.Count
                        oMI = Nothing
                        Try
                            oMI = CType(olSelected(i), Outlook.MailItem)

                        Catch ex As Exception
                        End Try

                        If Not oMI Is Nothing Then
                            If oMI.Sent Then
                                colItems.Add(oMI)
                            End If
                        End If
                    Next i

            End Select

        End If

        ' The form receives this object, the items and the sent-folder flag. An empty collection,
        ' for example from a selection with no mail, shows nothing.
        If colItems.Count > 0 Then
            oFrm = New fSaveNew
            oFrm.oDO = Me
            oFrm.colItems = colItems
            oFrm.bSentItemsFolder = bSentFolder
            oFrm.ShowDialog()
        End If

    End Sub

End Class
