' Provides the Outlook and Word add-in classes that hand documents to LordaLia through WL helper
' objects. The Outlook part converts the LordaLiaDocID and LordaLiaWDID properties on mail items
' and folders to text properties. It also gathers a message's text, including embedded messages
' and attachment text, and releases its helpers in CloseAddin. The Word part copies the active
' document into a temporary folder and passes it to a DTSling. It then finds the LordaLia window
' in the current session and posts it the filed document ID. Registry settings and the shared
' globals gsBranding, gsWordAddinVersion and gnWordVersion carry state between the Word
' constructor, SaveToLordaLia and Branding.
Imports System.IO
Imports Microsoft.Office.Interop

Partial Public Class LordaliaOutlook

    Private moDTSling As WL.DTSling
    Private moDTTrawl As WL.DTTrawl
    Private moAtt As WL.cAddAttachments

    Public Delegate Sub CurDocEventHandler(ByVal nValue As Integer)

    Public Delegate Sub SavingNowEventHandler()

    ''' <summary>
    ''' Walks every folder in oFldrs depth-first and converts each mail item's LordaLiaDocID and
    ''' LordaLiaWDID to text properties in two passes, using the temporary names LordaLiaDocID2 and
    ''' LordaLiaWDID2. Each step sits in its own Try, so a failure on one folder, item or property
    ''' leaves the rest running. Returns at once while GlobalProcedures.DTDocsRunning is set.
    ''' </summary>
    Private Sub CheckFolderFolders(ByVal oFldrs As Outlook.Folders)

        If GlobalProcedures.DTDocsRunning Then Exit Sub

        Dim lngCount As Integer

        Dim bChanged As Boolean
        Dim oFolder As Outlook.MAPIFolder
        Dim oObject As Outlook.UserDefinedProperty
        Dim oMailItem As Outlook.MailItem
        Dim oUserProperty As Outlook.UserProperty
        Dim oNewProperty As Outlook.UserProperty

        For Each oFolder In oFldrs

            Try
                ' Recursion comes first, so the deepest folders are converted before their
                ' parents; an error anywhere inside a subtree is swallowed here.
                CheckFolderFolders(oFolder.Folders)
            Catch ex As Exception
            End Try

            Try
                ' Any folder-level definition under a temporary name is removed first, so those
                ' names are free before the first pass adds item properties with them.
                oObject = oFolder.UserDefinedProperties("LordaLiaDocID2")
                If oObject IsNot Nothing Then oObject.Delete()
            Catch ex As Exception
            End Try

            Try
                oObject = oFolder.UserDefinedProperties("LordaLiaWDID2")
                If oObject IsNot Nothing Then oObject.Delete()
            Catch ex As Exception
            End Try

            ' Outlook item collections are 1-based, so the loop runs from 1 to Count. An item that
            ' is not a mail item fails the assignment, stays Nothing and is skipped.
            For lngCount = 1 To oFolder.Items.Count
                oMailItem = Nothing
                Try
                    oMailItem = oFolder.Items(lngCount)
                Catch ex As Exception
                End Try

                If oMailItem IsNot Nothing Then

                    bChanged = False

                    oUserProperty = Nothing
                    Try
                        ' A property that does not exist leaves oUserProperty Nothing, whether the
                        ' lookup returns Nothing or throws.
                        oUserProperty = oMailItem.UserProperties("LordaLiaDocID")
                    Catch ex As Exception
                    End Try

                    If oUserProperty IsNot Nothing Then
                        ' Only a property whose type is not already olText is moved; a text
                        ' property is left as it is and does not set bChanged.
                        If oUserProperty.Type <> Outlook.OlUserPropertyType.olText Then
                            Try
                                ' A non-text LordaLiaDocID is moved to a temporary text property
                                ' LordaLiaDocID2. The second pass below copies it back under the
                                ' original name, so the end state is LordaLiaDocID as text.
                                oNewProperty = oMailItem.UserProperties.Add("LordaLiaDocID2", Outlook.OlUserPropertyType.olText)
                                oNewProperty.Value = oUserProperty.Value.ToString
                                oUserProperty.Delete()
                                bChanged = True
                            Catch ex As Exception
                            End Try
                        End If
                    End If

                    oUserProperty = Nothing
                    Try
                        oUserProperty = oMailItem.UserProperties("LordaLiaWDID")
                    Catch ex As Exception
                    End Try

                    ' LordaLiaWDID follows the same rule as LordaLiaDocID, with the type check
                    ' inside the Try.
                    If oUserProperty IsNot Nothing Then
                        Try
                            If oUserProperty.Type <> Outlook.OlUserPropertyType.olText Then
                                oNewProperty = oMailItem.UserProperties.Add("LordaLiaWDID2", Outlook.OlUserPropertyType.olText)
                                oNewProperty.Value = oUserProperty.Value.ToString
                                oUserProperty.Delete()
                                bChanged = True
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    ' Save runs only when a property was moved, but Close with olSave follows for
                    ' every mail item, changed or not.
                    If bChanged Then
                        oMailItem.Save()
                    End If
                    oMailItem.Close(Outlook.OlInspectorClose.olSave)

                End If

            Next

            Try
                oObject = Nothing
                oObject = oFolder.UserDefinedProperties("LordaLiaDocID2")
                If oObject IsNot Nothing Then
                    ' The folder's old definition of the original name is removed only once the
                    ' temporary text definition exists, so the second pass can re-create
                    ' LordaLiaDocID as text.
                    oObject = oFolder.UserDefinedProperties("LordaLiaDocID")
                    If oObject IsNot Nothing Then oObject.Delete()
                End If
            Catch ex As Exception
            End Try

            Try
                oObject = Nothing
                ' Same rule for LordaLiaWDID: its old folder definition goes only when the
                ' temporary one is present.
                oObject = oFolder.UserDefinedProperties("LordaLiaWDID2")
                If oObject IsNot Nothing Then
                    oObject = oFolder.UserDefinedProperties("LordaLiaWDID")
                    If oObject IsNot Nothing Then oObject.Delete()
                End If
            Catch ex As Exception
            End Try

            ' Second pass: each temporary property found on an item is copied back under the
            ' original name as text and then deleted. Example: a numeric LordaLiaDocID of 42
            ' became LordaLiaDocID2 = "42" in the first pass and ends here as LordaLiaDocID =
            ' "42".
            For lngCount = 1 To oFolder.Items.Count
                oMailItem = Nothing
                bChanged = False

                Try
                    oMailItem = oFolder.Items(lngCount)
                Catch ex As Exception
                End Try

                If oMailItem IsNot Nothing Then

                    oUserProperty = Nothing
                    Try
                        oUserProperty = oMailItem.UserProperties("LordaLiaDocID2")
                    Catch ex As Exception
                    End Try

                    If oUserProperty IsNot Nothing Then
                        Try
                            oNewProperty = oMailItem.UserProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText)
                            oNewProperty.Value = oUserProperty.Value
                            oUserProperty.Delete()
                            bChanged = True
                        Catch ex As Exception
                        End Try
                    End If

                    oUserProperty = Nothing
                    Try
                        oUserProperty = oMailItem.UserProperties("LordaLiaWDID2")
                    Catch ex As Exception
                    End Try

                    If oUserProperty IsNot Nothing Then
                        Try
                            oNewProperty = oMailItem.UserProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
                            oNewProperty.Value = oUserProperty.Value
                            oUserProperty.Delete()
                            bChanged = True
                        Catch ex As Exception
                        End Try
                    End If

                    If bChanged Then
                        oMailItem.Save()
                    End If
                    oMailItem.Close(Outlook.OlInspectorClose.olSave)

                End If

            Next

            ' With every item converted, the temporary folder definitions are removed, and the
            ' original names are defined at folder level as text where missing.
            Try
                oObject = oFolder.UserDefinedProperties("LordaLiaDocID2")
                If oObject IsNot Nothing Then oObject.Delete()
            Catch ex As Exception
            End Try

            Try
                oObject = oFolder.UserDefinedProperties("LordaLiaWDID2")
                If oObject IsNot Nothing Then oObject.Delete()
            Catch ex As Exception
            End Try

            ' An existing folder definition of either original name is kept whatever its type;
            ' only a missing one is added.
            Try
                oObject = oFolder.UserDefinedProperties("LordaLiaDocID")
                If oObject Is Nothing Then
                    oObject = oFolder.UserDefinedProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText)
                End If
            Catch ex As Exception
            End Try

            Try
                oObject = oFolder.UserDefinedProperties("LordaLiaWDID")
                If oObject Is Nothing Then
                    oObject = oFolder.UserDefinedProperties.Add("LordaLiaWDID", Outlook.OlUserPropertyType.olText)
                End If
            Catch ex As Exception
            End Try

        Next

    End Sub

    'get message text from string or item
    Private Function GetMessageText(ByVal oItem As Outlook.MailItem, ByVal oMsg As iwantedue.OutlookStorage.Message, ByVal strSaveTo As String)

        ' Starts from the body text and appends, each after a line break, the text of every
        ' embedded message, found by recursing with no Outlook item and no save path.
        Dim strText As String = oMsg.BodyText

        Dim strPathToSaveTo As String
        Dim objAttach As iwantedue.OutlookStorage.Attachment
        Dim objOLAttach As Outlook.Attachment
        Dim oExtractor As KHDTSearch.TextExtractor
        Dim msgAttachStream As FileStream
        Dim msgAttach As iwantedue.OutlookStorage.Message
        Dim imsg As Long
        Dim strTarget As String

        For Each msgAttach In oMsg.Messages
            strText = strText + vbCrLf + GetMessageText(Nothing, msgAttach, "")
        Next

        ' With no Outlook item, attachment text is extracted here. Each attachment of the parsed
        ' message is written into a new GUID-named folder under the temp path and run through
        ' KHDTSearch.TextExtractor. Embedded messages always take this branch.
        If oItem Is Nothing Then
            Dim strFileTargetDir As String = System.IO.Path.GetTempPath & "\" & System.Guid.NewGuid.ToString
            System.IO.Directory.CreateDirectory(strFileTargetDir)
            For imsg = 0 To oMsg.Attachments.Count - 1
                Try
                    objAttach = oMsg.Attachments(imsg)
                    ' The three-digit prefix keeps attachments with the same file name apart:
                    ' index 0 gives 1000 + 0 + 1 = 1001, so "001", and index 11 gives "012".
                    strTarget = Microsoft.VisualBasic.Right((1000 + imsg + 1).ToString, 3)
                    Dim strAttachName As String = objAttach.Filename
                    If strAttachName Is Nothing Then strAttachName = ""
                    ' A stored file name can carry a NUL character, and everything from the first
                    ' NUL on is dropped. GetFileName then keeps only the name part, so the file
                    ' lands directly in strFileTargetDir.
                    If strAttachName.IndexOf(vbNullChar) >= 0 Then
                        strAttachName = strAttachName.Substring(0, strAttachName.IndexOf(vbNullChar))
                    End If
                    strAttachName = System.IO.Path.GetFileName(strAttachName)
                    strPathToSaveTo = strFileTargetDir & "\" & strTarget & strAttachName
                    If strPathToSaveTo.IndexOf(vbNullChar) >= 0 Then
                        strPathToSaveTo = strPathToSaveTo.Substring(0, strPathToSaveTo.IndexOf(vbNullChar))
                    End If
                    ' Make a stream for the document. 
                    msgAttachStream = File.Open(strPathToSaveTo, FileMode.Create, FileAccess.Write)
                    msgAttachStream.Write(objAttach.Data, 0, objAttach.Data.Length)
                    msgAttachStream.Close()
                    msgAttachStream.Dispose()
                Catch ex As Exception
                    ' A failed write clears strPathToSaveTo, so neither extraction nor delete is
                    ' tried for that attachment.
                    If msgAttachStream IsNot Nothing Then msgAttachStream.Dispose()
                    strPathToSaveTo = ""
                End Try
                If strPathToSaveTo <> "" Then
                    Try
                        oExtractor = New KHDTSearch.TextExtractor
                        oExtractor.InputFile = strPathToSaveTo
                        oExtractor.Execute()
                        ' Output is appended directly after the text so far, with no separator,
                        ' and only when the extractor reports no errors.
                        If oExtractor.ErrorCount = 0 Then
                            strText += oExtractor.OutputString
                        End If
                    Catch ex As Exception
                    End Try
                End If
                If strPathToSaveTo <> "" Then
                    Try
                        ' Each file is deleted right after extraction. Directory.Delete without
                        ' recursion succeeds only on an empty folder; if a file delete failed, the
                        ' folder stays and the error is swallowed.
                        System.IO.File.Delete(strPathToSaveTo)
                    Catch ex As Exception
                    End Try
                End If
            Next
            Try
                System.IO.Directory.Delete(strFileTargetDir)
            Catch ex As Exception
            End Try
        Else
            ' With an Outlook item nothing is extracted here. Each attachment's text is read from
            ' a file named strSaveTo, then the three-digit prefix, the attachment's file name and
            ' ".txt", when such a file exists. Example: with strSaveTo "C:\T\" and a first
            ' attachment a.pdf, the file read is C:\T\001a.pdf.txt.
            For imsg = 1 To oItem.Attachments.Count
                Try
                    objOLAttach = oItem.Attachments(imsg)
                    ' Outlook attachment indexes start at 1, so 1000 + imsg gives "001" for the
                    ' first attachment, the same numbering as the other branch. Only three digits
                    ' are kept, so index 1000 gives 2000 and "000".
                    strTarget = Microsoft.VisualBasic.Right((1000 + imsg).ToString, 3)
                    strPathToSaveTo = strSaveTo & strTarget & objOLAttach.FileName
                    If strPathToSaveTo.IndexOf(vbNullChar) >= 0 Then
                        strPathToSaveTo = strPathToSaveTo.Substring(0, strPathToSaveTo.IndexOf(vbNullChar))
                    End If
                    If IO.File.Exists(strPathToSaveTo & ".txt") Then
                        strText = strText & vbCrLf & IO.File.ReadAllText(strPathToSaveTo & ".txt")
                    End If
                Catch ex As Exception
                End Try
            Next
        End If

        Return strText

    End Function

    ''' <summary>
    ''' Disconnects and releases the sling, attachment and trawl helpers in that order. Fields
    ''' already Nothing are skipped, so a second call does nothing.
    ''' </summary>
    Public Sub CloseAddin()

        If moDTSling IsNot Nothing Then
            moDTSling.DisConnect()
            moDTSling = Nothing
        End If
        If moAtt IsNot Nothing Then
            moAtt.DisConnect()
            moAtt = Nothing
        End If
        If moDTTrawl IsNot Nothing Then
            moDTTrawl.DisConnect()
            moDTTrawl = Nothing
        End If

    End Sub

End Class
'for Word addin
Public Class LordaliaWord

    ''' <summary>
    ''' moDTSling is created on the first SaveToLordaLia and reused after that, and moA is the Word
    ''' application given to the constructor. msCoName holds the company name read from the sling;
    ''' until then it is Nothing, which concatenates as an empty string in the window titles.
    ''' </summary>
    Private moDTSling As WL.DTSling = Nothing
    Private moA As Microsoft.Office.Interop.Word.Application
    Private msCoName As String

    Private Declare Function PostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageW" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Auto Function FindWindowEx Lib "user32.dll" (ByVal lpParentWindow As IntPtr, ByVal lpNextChild As IntPtr, _
                                                           <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpClassName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpWindowName As String) As IntPtr
    Private Declare Function FindWindow Lib "user32.dll" Alias "FindWindowA" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpClassName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpWindowName As String) As IntPtr

    Private Declare Auto Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef hPid As IntPtr) As Int32

    ''' <summary>
    ''' Returns the shared gsBranding value, which the constructor loads and SaveToLordaLia updates
    ''' when the sling reports a different branding.
    ''' </summary>
    Public Function Branding() As String
        Branding = gsBranding
    End Function

    ''' <summary>
    ''' Shows the about form for the Word add-in, with "unknown" as the version when none was set.
    ''' If the form cannot be created, the error is shown and no dialog opens.
    ''' </summary>
    Public Sub About()
        Dim foForm As fAbout = Nothing
        If String.IsNullOrEmpty(gsWordAddinVersion) Then gsWordAddinVersion = "unknown"
        Try
            foForm = New fAbout(gsWordAddinVersion, "Word")
        Catch ex As Exception
            MsgBox("error creating fAbout, " & ex.ToString & ": " & ex.Message)
        End Try
        If Not foForm Is Nothing Then foForm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Files the active Word document: it ensures a sling, reads the registry settings, finds the
    ''' LordaLia window and makes sure the document exists on disk. It then copies the document into
    ''' a per-second temp folder and hands that copy to the sling. After a successful filing it
    ''' posts the new document ID to the LordaLia window. A step that cannot go on ends the method,
    ''' silently except where a message box is shown.
    ''' </summary>
    Public Sub SaveToLordaLia()
        Dim bFocusOnDT As Boolean
        Dim bLogSaveTo As Boolean
        Dim nSetting As Integer
        Dim oDTKey As Microsoft.Win32.RegistryKey
        Dim nDocWindow As Integer

        Try
            ' The sling is created once. msCoName is cached here because GetLordaLiaWindow builds
            ' the window titles from it.
            If moDTSling Is Nothing Then
                moDTSling = New WL.DTSling
                msCoName = moDTSling.CoName()
            End If
        Catch ex As Exception
            MsgBox(ex.ToString & ": " & ex.Message)
        End Try

        ' A failed sling creation was already reported above, so the method stops without filing.
        If moDTSling Is Nothing Then
            Exit Sub
        End If

        ' Without the registry key, focusing LordaLia and save logging both stay off.
        oDTKey = GetLordaliaWDRegistryKey()
        If oDTKey Is Nothing Then
            bFocusOnDT = False
            bLogSaveTo = False
        Else
            ' The sling's branding takes precedence: when it differs from gsBranding, both the
            ' registry value and the global are updated.
            If moDTSling.Branding <> gsBranding Then
                oDTKey.SetValue("Branding", moDTSling.Branding)
                gsBranding = moDTSling.Branding
            End If
            ' Only the value 1 switches a setting on; a missing value reads as 0, and any other
            ' number counts as off.
            nSetting = oDTKey.GetValue("FocusLordaLiaAfterFiling", 0)
            If nSetting = 1 Then bFocusOnDT = True Else bFocusOnDT = False
            nSetting = oDTKey.GetValue("LogSaveTo", 0)
            If nSetting = 1 Then bLogSaveTo = True Else bLogSaveTo = False
        End If

        ' 0 means LordaLia could not be launched or found, so nothing is filed.
        nDocWindow = GetLordaLiaWindow()
        If nDocWindow = 0 Then
            Exit Sub
        End If
        moDTSling.SetDTWindow(nDocWindow)

        ' Save logging follows the registry, and UseDTDocs is switched off for Word filing.
        moDTSling.LogSaveTo(bLogSaveTo)
        moDTSling.UseDTDocs(False)

        Dim dtToday As Date = Date.Today
        ' The time part uses "hh", a 12-hour clock, so a save at 14:05:09 gives yyyyMMdd followed
        ' by "020509".
        Dim sToday As String = dtToday.ToString("yyyyMMdd")
        Dim sDayAndTime As String = sToday & Date.Now.ToString("hhmmss")

        ' All saves share WDDTSave under the temp path, and each save gets its own subfolder named
        ' by sDayAndTime.
        Dim sDirBase As String = System.IO.Path.GetTempPath & "WDDTSave"

        Try
            If Not System.IO.Directory.Exists(sDirBase) Then System.IO.Directory.CreateDirectory(sDirBase)
        Catch ex As Exception
            Exit Sub
        End Try

        Dim oDoc As Microsoft.Office.Interop.Word.Document
        Try
            oDoc = moA.ActiveDocument
        Catch ex As Exception
            Exit Sub
        End Try

        ' A document that has never been saved has an empty Path. Such a document, or a saved one
        ' with pending changes (Saved is False), leads to the prompt below; a saved, unchanged
        ' document skips it.
        Dim sDocPath As String = oDoc.Path
        If String.IsNullOrEmpty(sDocPath) Then sDocPath = ""
        Dim bFullSave As Boolean
        If sDocPath = "" Then
            bFullSave = False
        Else
            bFullSave = oDoc.Saved ' any changes?
        End If

        If Not bFullSave Then
            ' Yes saves first: a new document goes into WDDTSave as sDayAndTime plus "X" in Word's
            ' default format, and an existing one is saved in place. No files the last saved file
            ' on disk; a never-saved document has none, so it stops. Cancel, or closing the box,
            ' also stops.
            Select Case MsgBox("Save document before saving its latest changes?", MsgBoxStyle.YesNoCancel, "Document has not been saved")
                Case MsgBoxResult.Yes
                    If sDocPath = "" Then
                        oDoc.SaveAs(sDirBase & "\" & sDayAndTime & "X", Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatDocumentDefault)
                    Else
                        oDoc.Save()
                    End If
                    sDocPath = oDoc.Path
                Case MsgBoxResult.No
                    If sDocPath = "" Then
                        MsgBox("Cannot save")
                        Exit Sub
                    End If
                Case Else
                    Exit Sub
            End Select
        End If

        If Not System.IO.Directory.Exists(sDirBase & "\" & sDayAndTime) Then System.IO.Directory.CreateDirectory(sDirBase & "\" & sDayAndTime)

        Try
            ' A copy left by an earlier save in the same second is overwritten. A locked source
            ' makes the copy fail, and the check below then falls back to the document's own file.
            System.IO.File.Copy(oDoc.FullName, sDirBase & "\" & sDayAndTime & "\" & oDoc.Name, True)
        Catch ex As Exception
        End Try
        If Not System.IO.File.Exists(sDirBase & "\" & sDayAndTime & "\" & oDoc.Name) Then
            sDocPath = oDoc.FullName
        Else
            sDocPath = sDirBase & "\" & sDayAndTime & "\" & oDoc.Name
        End If

        If String.IsNullOrEmpty(sDocPath) Then sDocPath = ""
        ' The file handed over must exist. Messages from a previous filing are cleared before the
        ' new file and the source application are set.
        If System.IO.File.Exists(sDocPath) Then
            moDTSling.ClearMessages()
            moDTSling.AddDocFile(sDocPath)
            moDTSling.FromApplication("Word")
            ' After a successful filing the window is looked up again and passed to the sling, and
            ' the sling's own focus setting replaces the one read from the registry.
            If moDTSling.DoDTSling(False, 0) Then
                nDocWindow = GetLordaLiaWindow()
                If nDocWindow <> 0 Then
                    moDTSling.SetDTWindow(nDocWindow)
                    bFocusOnDT = moDTSling.GetFocusOnLordalia
                    ' Val of the first filed document ID. A result of 0, which a non-numeric or
                    ' empty ID also gives, means nothing is posted.
                    Dim nDocID As Integer = Val(moDTSling.GetFDOCID(1))
                    If nDocID <> 0 Then
                        If nDocWindow <> 0 Then
                            If bFocusOnDT Then
                                ' 4097 is posted when LordaLia should take focus, 4098 otherwise;
                                ' both carry the filed document ID.
                                TryToPostMessage(nDocWindow, 4097, nDocID)
                            Else
                                TryToPostMessage(nDocWindow, 4098, nDocID)
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores the Word application and add-in version, derives the major Word version, loads the
    ''' branding and can launch LordaLia.
    ''' </summary>
    Public Sub New(ByVal sAddinVersion As String, ByVal oA As Microsoft.Office.Interop.Word.Application)

        moA = oA
        gsWordAddinVersion = sAddinVersion

        ' The major version is the text before the first dot: "16.0" gives IndexOf 2, Substring
        ' "16" and gnWordVersion 16.
        gnWordVersion = Val(oA.Version.Substring(0, oA.Version.IndexOf(".")))

        Dim oDTKey As Microsoft.Win32.RegistryKey
        oDTKey = GetLordaliaWDRegistryKey()

        ' Without the registry key the branding comes from a temporary sling and nothing is launched.
        gsBranding = If(oDTKey Is Nothing, "", oDTKey.GetValue("Branding", ""))
        ' An empty stored value also triggers the sling lookup. The result is written back only
        ' when the key exists, and a failing sling leaves gsBranding empty.
        If gsBranding = "" Then
            Try
                Dim oDTSling As New WL.DTSling
                gsBranding = oDTSling.Branding
                If oDTKey IsNot Nothing Then oDTKey.SetValue("Branding", gsBranding)
                oDTSling = Nothing
            Catch ex As Exception
            End Try
        End If

        ' LordaLia is launched at startup only when AutoStart is nonzero.
        If oDTKey Is Nothing OrElse oDTKey.GetValue("AutoStart", 0) = 0 Then Exit Sub

        'start DT in case we need it
        LaunchLordaLia(False)

    End Sub

    ''' <summary>
    ''' Returns the handle of a LordaLia top-level window whose owning process is in this process's
    ''' session, or 0. Windows are matched by exact title and checked one after another until one
    ''' qualifies or the search runs out.
    ''' </summary>
    Public Function GetLordaLiaWindow() As Integer

        ' LaunchLordaLia(True) returning False means no window search is attempted.
        If Not LaunchLordaLia(True) Then
            Return 0
        End If

        Dim nRet As Integer, nWnd As Integer, nAfter As Integer
        Dim hPid As IntPtr

        Dim oThisProcess As System.Diagnostics.Process
        oThisProcess = System.Diagnostics.Process.GetCurrentProcess
        Try
            ' Either of two titles is accepted, each ending with the company name from the sling.
            ' The first calls search the top-level windows from the beginning.
            nWnd = FindWindowEx(IntPtr.Zero, IntPtr.Zero, Nothing, "LordaLia Office Control - " & msCoName)
            If nWnd = 0 Then nWnd = FindWindowEx(IntPtr.Zero, IntPtr.Zero, Nothing, "CalveTra Docs - " & msCoName)
        Catch ex As Exception
            Return 0
        End Try

        Dim oP As System.Diagnostics.Process
        Do Until (nWnd = 0)
            nRet = 0
            Try
                ' A nonzero result means the window's owner was identified; hPid then holds its
                ' process ID, which is used to read the owning process's session.
                nRet = GetWindowThreadProcessId(nWnd, hPid)
            Catch ex As Exception
            End Try
            If nRet Then
                oP = Nothing
                Try
                    oP = System.Diagnostics.Process.GetProcessById(hPid)
                Catch ex As Exception
                End Try
                If Not oP Is Nothing Then
                    ' The first match in the same session wins, so LordaLia windows in other user
                    ' sessions on the same machine are passed over.
                    If oP.SessionId = oThisProcess.SessionId Then
                        Exit Do
                    End If
                End If
            End If
            Try
                ' Searching after nWnd, for either title, moves on to the next top-level window.
                nAfter = nWnd
                nWnd = FindWindowEx(IntPtr.Zero, nAfter, Nothing, "LordaLia Office Control - " & msCoName)
                If nWnd = 0 Then nWnd = FindWindowEx(IntPtr.Zero, nAfter, Nothing, "CalveTra Docs - " & msCoName)
            Catch ex As Exception
                ' A failing search ends the loop with nWnd 0, so the method returns 0.
                nWnd = 0
            End Try
        Loop

        Return nWnd

    End Function

    ''' <summary>
    ''' Disconnects the sling if one was created, ignoring any error from DisConnect. The field is
    ''' then cleared, so the next SaveToLordaLia creates a new sling.
    ''' </summary>
    Public Sub CloseAddin()

        If Not moDTSling Is Nothing Then
            Try
                moDTSling.DisConnect()
            Catch ex As Exception
            End Try
            moDTSling = Nothing
        End If

    End Sub

End Class
