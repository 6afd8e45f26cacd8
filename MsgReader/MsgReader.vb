''' <summary>
''' Loads an Outlook message file through the OutlookStorage library and copies its subject, bodies,
''' sender, sent time, recipients and attachments into fields, which the properties and index
''' functions then read. LoadFile controls the flow: it opens the file, or a temporary copy if that
''' fails, and reads the header fields. ProcessAttachments then writes each attachment to the temp
''' folder, and SetHTMLBody builds an HTML body when the message has no usable one, pointing its
''' images at those attachment files. TempGuid and the option setters must be called before
''' LoadFile, because the file writing and HTML building read them. Every file written is recorded
''' so ClearTempFiles can delete it later.
''' </summary>
Public Class MsgReader

#Region " Class Declarations "
    Private mstrSubject As String
    Private mstrBody As String
    Private mstrRTFBody As String
    Private mstrHTMLBody As String
    ''' <summary>
    ''' The three recipient arrays run in parallel: index i in each describes the same recipient,
    ''' and all three are resized together in LoadFile.
    ''' </summary>
    Private mstrRecipientTypes(-1) As String
    Private mstrRecipientNames(-1) As String
    Private mstrRecipientEmails(-1) As String
    Private mblnAllowWordHTML As Boolean
    Private mstrFileName As String
    ''' <summary>
    ''' Name of a subfolder under the system temp path; when it is non-empty, attachments and
    ''' generated body files are written there instead of directly in the temp path.
    ''' </summary>
    Private mstrTempGuid As String
    ''' <summary>
    ''' Holds only the bare file name of each written attachment, at the same index as the message's
    ''' attachment; SetHTMLImages puts mstrHTMLTempLocation in front of it.
    ''' </summary>
    Private mstrAttachments(-1) As String
    Private mstrAttachmentContentIDs(-1) As String
    ''' <summary>
    ''' Temp path with a trailing backslash, plus the TempGuid subfolder and another backslash when
    ''' a guid is set; only the TempGuid setter assigns it.
    ''' </summary>
    Private mstrTempLocation As String
    ''' <summary>
    ''' mstrTempLocation as a file URL, used to point HTML image references at attachment files; it
    ''' is stripped out again before the HTML file is written.
    ''' </summary>
    Private mstrHTMLTempLocation As String
    Private mstrFrom As String
    Private mstrFromAddress As String
    ''' <summary>
    ''' Kept as a string so SentOn can return it as is; after a failed load it holds the load time
    ''' instead.
    ''' </summary>
    Private msSent As String
    Private mblnIncludeMSGHeader As Boolean
    ''' <summary>
    ''' When set, sender and recipient addresses are read through the library's NOLDAP members
    ''' instead of the regular ones.
    ''' </summary>
    Private mblnNoLDAP As Boolean

    ''' <summary>   Collection of Temp Files created, so they can be Deleted. </summary>
    Private mcolTempFiles As New Collection

#End Region

#Region " Load File "
    Public Sub LoadFile(ByVal sFileName As String)

        Dim bLoadFailed As Boolean
        Dim l As Long
        Dim f As Long
        Dim lRecipient As Long
        Dim strTempEmail As String

        Dim iostream As IO.Stream = Nothing
        Dim msg As iwantedue.OutlookStorage.Message = Nothing

        'Reinitialise Variables
        mstrSubject = ""
        ' mstrFromAddress is not cleared here, so a value already set (for example through
        ' OverrideFromAddress) is kept and the address lookup below is skipped.
        mstrBody = ""
        mstrRTFBody = ""
        mstrHTMLBody = ""
        mstrFileName = ""
        mstrFrom = ""
        msSent = ""

        'works out the filename (just in case it is really a semi-long path)
        f = InStrRev(sFileName, "\")
        ' Keeps only the part after the last backslash, so "C:\mail\note.msg" gives "note.msg";
        ' this name is later used in the generated .rtf, .txt and .html file names.
        If f > 0 Then
            mstrFileName = Right(sFileName, Len(sFileName) - f)
        Else
            mstrFileName = sFileName
        End If

        ' Resetting to empty arrays means a failed load reports zero recipients and attachments.
        ReDim mstrRecipientTypes(-1)
        ReDim mstrRecipientNames(-1)
        ReDim mstrRecipientEmails(-1)
        ReDim mstrAttachments(-1)
        ReDim mstrAttachmentContentIDs(-1)

        bLoadFailed = False
        Try

            ' If opening or parsing the file throws, the catch below disposes whatever was created
            ' and marks the load as failed, so a retry is made on a copy of the file.
            iostream = IO.File.OpenRead(sFileName)

            'Create the Outlook Storage object
            msg = New iwantedue.OutlookStorage.Message(iostream)

            'the following is optional, but needed when you want to write to the file. Otherwise it won't be deleted
            iostream.Dispose()


        Catch ex As Exception

            If iostream IsNot Nothing Then Try : iostream.Dispose() : Catch : End Try : iostream = Nothing

            'This file formt caused an error
            If msg IsNot Nothing Then Try : msg.Dispose() : Catch : End Try : msg = Nothing
            bLoadFailed = True
        End Try

        ' Runs only when the first open or parse threw. After this block, bLoadFailed is True
        ' only if the copy failed as well.
        If bLoadFailed = True Then
            'Retry with a temporary copy of the file
            '   How to handle Unauthorized Exceptions thrown by File I/O Methods
            '       $  https://msdn.microsoft.com/en-us/library/c6cfw35a.aspx

            bLoadFailed = False
            ' GetTempFileName creates an empty file, so the copy must overwrite it; the copy is
            ' deleted once parsing is done.
            Dim tempMSGpath As String = ""
            Try
                tempMSGpath = System.IO.Path.GetTempFileName
                System.IO.File.Copy(sFileName, tempMSGpath, True)
                iostream = IO.File.OpenRead(tempMSGpath)
                'Create the Outlook Storage object
                msg = New iwantedue.OutlookStorage.Message(iostream)
                'the following is optional, but needed when you want to write to the file. Otherwise it won't be deleted
                iostream.Dispose()
                System.IO.File.Delete(tempMSGpath)

            Catch ex As Exception

                If iostream IsNot Nothing Then Try : iostream.Dispose() : Catch : End Try : iostream = Nothing

                'This file formt caused an error
                If msg IsNot Nothing Then Try : msg.Dispose() : Catch : End Try : msg = Nothing
                ' On failure the copy is removed too, but only if GetTempFileName had already
                ' returned a path.
                If tempMSGpath <> "" Then Try : System.IO.File.Delete(tempMSGpath) : Catch : End Try
                bLoadFailed = True
            End Try
        End If

        ' From here on msg is a parsed message; every string read from it passes through
        ' RemoveChr0, so embedded null characters cannot end up in fields or file names.
        If bLoadFailed = False Then

            'proccess header info
            mstrSubject = RemoveChr0(msg.Subject)
            mstrBody = RemoveChr0(msg.BodyText)

            mstrRTFBody = ""
            Try
                ' If the library cannot provide an RTF body, the plain text body is converted to
                ' RTF with the FileConverter; if that also fails, the RTF body stays empty.
                mstrRTFBody = RemoveChr0(msg.BodyRTF)
            Catch ex As Exception
                'The RTF Conversion Failed

                Dim oConverter As dtSearch.Engine.FileConverter = Nothing
                Try
                    oConverter = New dtSearch.Engine.FileConverter()
                    oConverter.InputText = mstrBody
                    oConverter.OutputFormat = dtSearch.Engine.OutputFormats.itRTF
                    oConverter.OutputToString = True
                    oConverter.Execute()
                    mstrRTFBody = oConverter.OutputString
                Catch
                    'RTF Conversion Also Failed, So No RTFBody
                    mstrRTFBody = ""
                End Try
                ' The converter is disposed whether or not conversion succeeded, and errors from
                ' Dispose are ignored.
                If oConverter IsNot Nothing Then Try : oConverter.Dispose() : Catch : End Try : oConverter = Nothing
            End Try

            mstrHTMLBody = RemoveChr0(msg.BodyHTML)
            mstrFrom = RemoveChr0(msg.From)

            If String.IsNullOrEmpty(mstrFromAddress) Then mstrFromAddress = ""

            ' In NoLDAP mode the NOLDAP address always replaces any existing value; otherwise the
            ' lookup runs only when no address is set yet.
            If mblnNoLDAP Then
                mstrFromAddress = RemoveChr0(msg.FromAddressNOLDAP)
            Else
                If mstrFromAddress = "" Then
                    ' Runs at most twice: when a read returns no "@" it waits 200 ms and processes
                    ' pending window messages before reading again. The last value read is kept
                    ' even if it still has no "@".
                    For l = 2 To 1 Step -1
                        mstrFromAddress = RemoveChr0(msg.FromAddress)
                        If InStr(mstrFromAddress, "@") <> 0 Then Exit For
                        System.Threading.Thread.Sleep(200)
                        System.Windows.Forms.Application.DoEvents()
                    Next
                End If
            End If

            msSent = msg.ReceivedOrSentTime.ToString

            ' The HTML body is kept only if it contains "<html " (case-insensitive, with the
            ' trailing space); otherwise it is cleared, and SetHTMLBody later generates one from
            ' the RTF or plain text.
            If String.IsNullOrEmpty(mstrHTMLBody) Then mstrHTMLBody = ""
            If InStr(mstrHTMLBody, "<html ", vbTextCompare) = 0 Then
                mstrHTMLBody = ""
            End If
            If Not mblnAllowWordHTML Then
                ' HTML that carries the Word office namespace is discarded unless AllowWordHTML is
                ' set, which also leads SetHTMLBody to regenerate it.
                If InStr(mstrHTMLBody, "urn:schemas-microsoft-com:office:word", vbTextCompare) > 0 Then
                    'the html body is a word html doc and isn't wanted
                    mstrHTMLBody = ""
                End If
            End If

            'get the Recipients
            ReDim mstrRecipientTypes(msg.Recipients.Count - 1)
            ' The arrays are sized from the message counts before ProcessAttachments runs, because
            ' that method fills mstrAttachments and mstrAttachmentContentIDs by index; a count of
            ' 0 gives ReDim (-1), an empty array.
            ReDim mstrRecipientNames(msg.Recipients.Count - 1)
            ReDim mstrRecipientEmails(msg.Recipients.Count - 1)
            ReDim mstrAttachments(msg.Attachments.Count - 1)
            ReDim mstrAttachmentContentIDs(msg.Attachments.Count - 1)

            'process the attachement info
            ProcessAttachments(msg)

            Dim objRecipient As iwantedue.OutlookStorage.Recipient
            For lRecipient = 0 To msg.Recipients.Count - 1
                objRecipient = msg.Recipients(CInt(lRecipient))
                ' Any type other than To or CC is recorded as "BCC".
                Select Case objRecipient.Type
                    Case iwantedue.OutlookStorage.RecipientType.To
                        mstrRecipientTypes(lRecipient) = "To"
                    Case iwantedue.OutlookStorage.RecipientType.CC
                        mstrRecipientTypes(lRecipient) = "CC"
                    Case Else
                        mstrRecipientTypes(lRecipient) = "BCC"
                End Select

                mstrRecipientNames(lRecipient) = RemoveChr0(objRecipient.DisplayName)
                If mblnNoLDAP Then
                    strTempEmail = ""
                    Try
                        strTempEmail = RemoveChr0(objRecipient.EmailNOLDAP)
                    Catch ex As Exception
                        ' A failure reading the NOLDAP address shows a message box and leaves the
                        ' address empty, and the loop continues with the next recipient.
                        MsgBox(ex.ToString & ": " & ex.Message)
                    End Try
                Else
                    strTempEmail = RemoveChr0(objRecipient.Email)
                End If

                If String.IsNullOrEmpty(strTempEmail) Then
                    mstrRecipientEmails(lRecipient) = ""
                Else
                    mstrRecipientEmails(lRecipient) = strTempEmail
                End If
            Next
            ' Runs after attachments and recipients are filled, because SetHTMLImages needs the
            ' written attachment names and SetHTMLHeader lists the recipient names.
            SetHTMLBody(msg)


            'close edit session
            msg.Dispose()
        Else

            ' Clears the fields for a failed load; msSent gets the current time, so SentOn still
            ' returns a date.
            mstrSubject = ""
            mstrBody = ""
            mstrRTFBody = ""
            mstrHTMLBody = ""
            mstrFrom = ""
            mstrFromAddress = ""
            msSent = DateTime.Now.ToString

        End If

    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' The setter creates the temp subfolder if needed and derives mstrTempLocation and
    ''' mstrHTMLTempLocation; set it before LoadFile, because those paths are used while files are
    ''' written.
    ''' </summary>
    Public Property TempGuid() As String
        Get
            Return mstrTempGuid
        End Get
        Set(ByVal Value As String)
            Dim strMethodStep As String = ""
            Try
                strMethodStep = "Set mstrTempGuid"
                mstrTempGuid = Value

                strMethodStep = "Check Temp Path"
                If System.IO.Directory.Exists(IO.Path.GetTempPath & "\" & mstrTempGuid) = False Then
                    strMethodStep = "Create Temp Path"
                    System.IO.Directory.CreateDirectory(IO.Path.GetTempPath & "\" & mstrTempGuid)
                End If

                strMethodStep = "set location"
                mstrTempLocation = IO.Path.GetTempPath()

                ' Adds a trailing backslash if GetTempPath returned a path without one, so the
                ' guid folder can be appended directly.
                If String.IsNullOrEmpty(mstrTempLocation) = False AndAlso mstrTempLocation.Substring(mstrTempLocation.Length - 1) <> "\" Then
                    mstrTempLocation = mstrTempLocation & "\"
                End If

                If mstrTempGuid <> "" Then
                    mstrTempLocation = mstrTempLocation & mstrTempGuid & "\"
                End If

                strMethodStep = "check location"
                If Mid(mstrTempLocation, 2, 1) = ":" Then
                    'This is a local location - e.g. C:\ (outlook does not like UNC)
                    strMethodStep = "local location"
                    mstrHTMLTempLocation = "file://" & Replace(mstrTempLocation, "\", "/")
                Else
                    'This is probably UNC
                    strMethodStep = "UNC Path"
                    mstrHTMLTempLocation = "file:///" & Replace(mstrTempLocation, "\", "/")
                End If

            Catch ex As Exception
                ' Any error is shown in a message box naming the step reached, and is not
                ' rethrown.
                MsgBox(strMethodStep & " - " & ex.ToString & ": " & ex.Message)
            End Try
        End Set

    End Property

#End Region

#Region " Properies "
    Public ReadOnly Property SentOn() As String
        Get
            'Return the Date in String Format, so it is compatible with MSG Reader for ASP
            If String.IsNullOrEmpty(msSent) Then Return ""
            Return msSent
        End Get
    End Property

    ''' <summary>
    ''' Read in LoadFile to decide whether a Word-generated HTML body is kept.
    ''' </summary>
    Public Property AllowWordHTML() As Boolean
        Get
            Return mblnAllowWordHTML
        End Get
        Set(ByVal Value As Boolean)
            mblnAllowWordHTML = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, SetHTMLBody inserts a table of sender, subject, recipients and sent date into a
    ''' generated HTML body.
    ''' </summary>
    Public Property IncludeHeader() As Boolean
        Get
            Return mblnIncludeMSGHeader
        End Get
        Set(ByVal Value As Boolean)
            mblnIncludeMSGHeader = Value
        End Set
    End Property

    Public ReadOnly Property Subject() As String
        Get
            If String.IsNullOrEmpty(mstrSubject) Then Return ""
            Return mstrSubject
        End Get
    End Property

    Public ReadOnly Property Body() As String
        Get
            If String.IsNullOrEmpty(mstrBody) Then Return ""
            Return mstrBody
        End Get
    End Property

    Public ReadOnly Property RTFBody() As String
        Get
            If String.IsNullOrEmpty(mstrRTFBody) Then Return ""
            Return mstrRTFBody
        End Get
    End Property

    Public ReadOnly Property HTMLBody() As String
        Get
            If String.IsNullOrEmpty(mstrHTMLBody) Then Return ""
            Return mstrHTMLBody
        End Get
    End Property
    Public ReadOnly Property AttachmentCount() As Long
        Get
            ' Equals the message's attachment count from the last successful load, including
            ' attachments that could not be written.
            Return mstrAttachments.Length
        End Get
    End Property
    ''' <summary>
    ''' Returns "" for a negative or out-of-range index and for an empty slot, so callers can loop
    ''' from 0 to AttachmentCount - 1 without checks.
    ''' </summary>
    Public Function AttachmentFile(ByVal lItem As Long) As String
        If lItem < 0 Then Return ""
        If lItem < mstrAttachments.Length Then
            If String.IsNullOrEmpty(mstrAttachments(lItem)) Then Return ""
            Return mstrAttachments(lItem)
        End If

        Return ""
    End Function

    Public ReadOnly Property RecipientCount() As Long
        Get
            Return mstrRecipientEmails.Length
        End Get
    End Property

    ''' <summary>
    ''' Values are "To", "CC" or "BCC", as set in LoadFile.
    ''' </summary>
    Public Function RecipientType(ByVal lItem As Long) As String
        If lItem < 0 Then Return ""
        If lItem < mstrRecipientTypes.Length Then
            If String.IsNullOrEmpty(mstrRecipientTypes(lItem)) Then Return ""
            Return mstrRecipientTypes(lItem)
        End If
        Return ""
    End Function

    Public Function RecipientName(ByVal lItem As Long) As String
        If lItem < 0 Then Return ""
        If lItem < mstrRecipientNames.Length Then
            If String.IsNullOrEmpty(mstrRecipientNames(lItem)) Then Return ""
            Return mstrRecipientNames(lItem)
        End If
        Return ""
    End Function

    Public Function RecipientEmail(ByVal lItem As Long) As String
        If lItem < 0 Then Return ""
        If lItem < mstrRecipientEmails.Length Then
            If String.IsNullOrEmpty(mstrRecipientEmails(lItem)) Then Return ""
            Return mstrRecipientEmails(lItem)
        End If
        Return ""
    End Function

    Public Function Sender() As String
        Return mstrFrom
    End Function

    Public Function SenderAddress() As String
        Return mstrFromAddress
    End Function

#End Region

#Region " Functional Code "
    ''' <summary>
    ''' For each attachment, builds a numbered file name in the temp folder (or its TempGuid
    ''' subfolder), writes the attachment bytes there, and records the bare name and content ID at
    ''' the attachment's index.
    ''' </summary>
    Private Sub ProcessAttachments(ByVal oMsg As iwantedue.OutlookStorage.Message)

        Dim l As Integer
        Dim iFile As System.IO.FileStream

        Dim objAttachment As iwantedue.OutlookStorage.Attachment = Nothing

        Dim strAttachTempFile As String = ""
        Dim strTempGuid As String

        l = 0
        For l = 0 To oMsg.Attachments.Count - 1
            Try
                objAttachment = oMsg.Attachments(l)

                Dim strFilename As String = ""
                Dim strFileExt As String = ""

                ' A Filename that cannot be read leaves the name empty, so the extension is empty
                ' as well.
                Try : strFilename = objAttachment.Filename : Catch : End Try

                If strFilename.LastIndexOf(".") > -1 Then
                    strFileExt = strFilename.Substring(strFilename.LastIndexOf(".") + 1)
                Else
                    strFileExt = ""
                End If

                ' Extensions longer than five characters are dropped; the extension is used only
                ' for the fallback name when the full path is too long.
                If strFileExt.Length > 5 Then strFileExt = ""

                If mstrTempGuid = "" Then

                    ' The prefix comes from the number of files already in the folder: with 42
                    ' files, 42 + 1000001 = 1000043, and the last six digits give "000043". Each
                    ' attachment written adds a file, so successive attachments get successive
                    ' prefixes.
                    strTempGuid = Right((IO.Directory.GetFiles(IO.Path.GetTempPath & "\").Length + 1000001).ToString(), 6)

                    strAttachTempFile = IO.Path.GetTempPath()

                    If Right(strAttachTempFile, 1) <> "\" Then
                        strAttachTempFile = strAttachTempFile & "\"
                    End If
                    ' MakeFilePathSafe replaces characters that are invalid in file names, so a
                    ' name such as "a:b.png" becomes "000043_a_b.png".
                    strFilename = strAttachTempFile & strTempGuid & "_" & MakeFilePathSafe(objAttachment.Filename)

                    ' A full path of 248 characters or more is replaced by "<prefix>_longfilename"
                    ' plus the short extension, if there is one.
                    If strFilename.Length < 248 Then
                        strAttachTempFile = strFilename
                    Else
                        strAttachTempFile = strAttachTempFile & strTempGuid & "_longfilename"
                        If strFileExt <> "" Then
                            strAttachTempFile = strAttachTempFile & "." & strFileExt
                        End If
                    End If
                Else
                    ' Same naming as above, but the prefix counts files in the TempGuid subfolder
                    ' and the file goes there.
                    strTempGuid = Right((IO.Directory.GetFiles(IO.Path.GetTempPath & "\" & mstrTempGuid & "\").Length + 1000001).ToString(), 6)
                    strAttachTempFile = IO.Path.GetTempPath()
                    If Right(strAttachTempFile, 1) <> "\" Then
                        strAttachTempFile = strAttachTempFile & "\"
                    End If
                    strAttachTempFile = strAttachTempFile & mstrTempGuid & "\"
                    strFilename = strAttachTempFile & strTempGuid & "_" & MakeFilePathSafe(objAttachment.Filename)
                    If strFilename.Length < 248 Then
                        strAttachTempFile = strFilename
                    Else
                        strAttachTempFile = strAttachTempFile & strTempGuid & "_longfilename"
                        If strFileExt <> "" Then
                            strAttachTempFile = strAttachTempFile & "." & strFileExt
                        End If
                    End If
                End If

                ' Anything from the first null character onward is cut off, because such a
                ' character cannot appear in a path.
                If (strAttachTempFile.IndexOf(ControlChars.NullChar)) >= 0 Then
                    strAttachTempFile = strAttachTempFile.Substring(0, strAttachTempFile.IndexOf(ControlChars.NullChar))
                End If
                iFile = System.IO.File.Open(strAttachTempFile, IO.FileMode.Create, IO.FileAccess.Write)
                ' An attachment without data still produces an empty file, so its slot always
                ' names a file.
                If Not objAttachment.Data Is Nothing Then
                    iFile.Write(objAttachment.Data, 0, objAttachment.Data.Length)
                Else
                    'no Data
                End If

                iFile.Close()
                iFile.Dispose()

                ' Only the name of the file written, relative to the temp folder, is stored.
                ' SetHTMLImages prepends mstrHTMLTempLocation to it.
                mstrAttachments(l) = Mid(strAttachTempFile, InStrRev(strAttachTempFile, "\") + 1)
                mstrAttachmentContentIDs(l) = objAttachment.ContentId
                ' Recorded so ClearTempFiles can delete it.
                mcolTempFiles.Add(strAttachTempFile)

            Catch ex As Exception
                ' If any step fails, a placeholder text file is written at the path built so far
                ' plus ".txt", and the full path is stored in the slot.
                strAttachTempFile = strAttachTempFile & ".txt"
                mstrAttachments(l) = strAttachTempFile
                mstrAttachmentContentIDs(l) = objAttachment.ContentId
                System.IO.File.WriteAllText(strAttachTempFile, "Attachment could not be processed")
            End Try
        Next

    End Sub
    ''' <summary>
    ''' Rewrites image references in mstrHTMLBody so they point to the attachment files written by
    ''' ProcessAttachments, matching attachments by index.
    ''' </summary>
    Private Sub SetHTMLImages(ByVal oMsg As iwantedue.OutlookStorage.Message)

        Dim l As Long
        Dim lAttachment As Long
        Dim l2 As Long
        Dim objAttachment As iwantedue.OutlookStorage.Attachment

        For lAttachment = 0 To oMsg.Attachments.Count - 1
            objAttachment = oMsg.Attachments(CInt(lAttachment))

            If Not objAttachment.ContentId Is Nothing Then
                If Trim(objAttachment.ContentId) <> "" Then
                    mstrHTMLBody = Replace(mstrHTMLBody, "cid:" & objAttachment.ContentId, mstrHTMLTempLocation & mstrAttachments(lAttachment))
                End If
            End If

            ' A second, case-insensitive pass handles references of the form "cid:<Filename>@..."
            ' and replaces everything from "cid:" up to the next double quote.
            l = InStr(mstrHTMLBody, "cid:" & objAttachment.Filename & "@", vbTextCompare)
            While l > 0
                l2 = InStr(CInt(l), mstrHTMLBody, """", vbTextCompare)
                ' With "cid:a.png@x" at position l and the closing quote at l2, the text before l
                ' is kept, the file URL is inserted, and the text from the quote onward is kept,
                ' so the attribute stays closed. When no quote follows, the search ends.
                If l2 > 0 Then
                    'replace
                    mstrHTMLBody = Left(mstrHTMLBody, CInt(l - 1)) & mstrHTMLTempLocation & mstrAttachments(lAttachment) & Right(mstrHTMLBody, CInt(Len(mstrHTMLBody) - l2 + 1))
                    ' The search starts again at l, which now falls inside the inserted URL; the
                    ' URL no longer contains "cid:", so only later references are found.
                    l = InStr(CInt(l), mstrHTMLBody, "cid:" & objAttachment.Filename & "@", vbTextCompare)
                Else
                    l = 0
                End If
            End While

        Next

    End Sub
    ''' <summary>
    ''' Generates an HTML body when the message has none that was kept. It writes the RTF body (or,
    ''' if that is empty, the plain text) to a temp file and converts that file to HTML. It then
    ''' repoints images, removes a table the converter produced, optionally adds the header table,
    ''' and writes the result to an .html file.
    ''' </summary>
    Private Sub SetHTMLBody(ByVal oMsg As iwantedue.OutlookStorage.Message)

        Dim nTableEnd As Integer
        Dim nTableStart As Integer

        ' A kept HTML body from LoadFile is left unchanged.
        If mstrHTMLBody <> "" Then Exit Sub

        Dim FileConverter As New dtSearch.Engine.FileConverter()
        Dim strTempName As String
        Dim strFileName As String
        Dim swOutFile As System.IO.StreamWriter
        Dim sb As System.Text.StringBuilder

        ' The RTF body is preferred; the plain text body is used only when the RTF body is empty.
        If mstrRTFBody <> "" Then
            'write out the RTF Info into a file
            sb = New System.Text.StringBuilder(mstrRTFBody)

            If String.IsNullOrEmpty(mstrTempGuid) Then
                ' Same six-digit counter as in ProcessAttachments, so the temp file is named for
                ' example "000044_note.msg.rtf".
                strTempName = Right((IO.Directory.GetFiles(IO.Path.GetTempPath & "\").Length + 1000001).ToString(), 6)
                strFileName = IO.Path.GetTempPath
                Try
                    If strFileName.Substring(strFileName.Length - 1) <> "\" Then
                        strFileName = strFileName & "\"
                    End If
                Catch ex As Exception
                    'Just Incase, but Basically not possible because strFilename will be populated

                End Try

                strFileName = strFileName & strTempName & "_" & mstrFileName & ".rtf"
            Else
                strTempName = Right((IO.Directory.GetFiles(IO.Path.GetTempPath & "\" & mstrTempGuid & "\").Length + 1000001).ToString(), 6)
                strFileName = IO.Path.GetTempPath
                Try
                    If strFileName.Substring(strFileName.Length - 1) <> "\" Then
                        strFileName = strFileName & "\"
                    End If
                Catch ex As Exception

                    'Just Incase, but Basically not possible because strFilename will be populated
                End Try

                strFileName = strFileName & mstrTempGuid & "\" & strTempName & "_" & mstrFileName & ".rtf"
            End If

            ' The converter reads from this file, so it must be fully written and closed before
            ' Execute.
            swOutFile = New System.IO.StreamWriter(strFileName)
            swOutFile.Write(sb.ToString)
            swOutFile.Dispose()
            sb = Nothing

            mcolTempFiles.Add(strFileName)

            FileConverter.InputFile = strFileName
        Else
            If mstrBody <> "" Then
                'write out the Body Info into a file
                sb = New System.Text.StringBuilder(mstrBody)

                If String.IsNullOrEmpty(mstrTempGuid) Then
                    strTempName = Right((IO.Directory.GetFiles(IO.Path.GetTempPath & "\").Length + 1000001).ToString(), 6)
                    strFileName = IO.Path.GetTempPath
                    Try
                        If strFileName.Substring(strFileName.Length - 1) <> "\" Then
                            strFileName = strFileName & "\"
                        End If
                    Catch ex As Exception
                        'Just Incase, but Basically not possible because strFilename will be populated
                    End Try

                    strFileName = strFileName & strTempName & "_" & mstrFileName & ".txt"
                Else
                    strTempName = Right((IO.Directory.GetFiles(IO.Path.GetTempPath & "\" & mstrTempGuid & "\").Length + 1000001).ToString(), 6)
                    strFileName = IO.Path.GetTempPath
                    Try
                        If strFileName.Substring(strFileName.Length - 1) <> "\" Then
                            strFileName = strFileName & "\"
                        End If
                    Catch ex As Exception
                        'Just Incase, but Basically not possible because strFilename will be populated
                    End Try
                    strFileName = strFileName & mstrTempGuid & "\" & strTempName & "_" & mstrFileName & ".txt"
                End If

                swOutFile = New System.IO.StreamWriter(strFileName)
                swOutFile.Write(sb.ToString)
                swOutFile.Dispose()
                sb = Nothing

                mcolTempFiles.Add(strFileName)

                FileConverter.InputFile = strFileName
            End If
        End If

        ' The converted HTML is returned as a string rather than written by the converter.
        FileConverter.OutputFormat = dtSearch.Engine.OutputFormats.itHTML
        FileConverter.OutputToString = True
        FileConverter.Execute()
        mstrHTMLBody = FileConverter.OutputString
        FileConverter.Dispose()
        FileConverter = Nothing

        'change urls
        If mstrTempGuid = "" Then
            ' The .html file name is chosen before any further file is written, so it takes the
            ' next counter value in the folder.
            strTempName = Right((IO.Directory.GetFiles(IO.Path.GetTempPath & "\").Length + 1000001).ToString(), 6)
            strFileName = IO.Path.GetTempPath & "\" & strTempName & "_" & mstrFileName & ".html"
        Else
            strTempName = Right((IO.Directory.GetFiles(IO.Path.GetTempPath & "\" & mstrTempGuid & "\").Length + 1000001).ToString(), 6)
            strFileName = IO.Path.GetTempPath & "\" & mstrTempGuid & "\" & strTempName & "_" & mstrFileName & ".html"

        End If

        ' Images are repointed before the converter's table is removed and the header is inserted;
        ' those steps add no cid references.
        SetHTMLImages(oMsg)

        ' Finds the converter's field table through its "Filename" marker comment, then searches
        ' back from the marker for the opening "<table " and forward for "</table>". The whole
        ' table is removed only when all three are found.
        nTableStart = InStr(mstrHTMLBody, "<!-- field: Filename -->", vbTextCompare)
        If nTableStart > 0 Then
            nTableStart = InStrRev(mstrHTMLBody, "<table ", nTableStart, vbTextCompare)
            If nTableStart > 0 Then
                nTableEnd = InStr(nTableStart, mstrHTMLBody, "</table>", vbTextCompare)
                If nTableEnd > 0 Then
                    ' Len - nTableEnd - 7 keeps everything after the eight-character "</table>".
                    ' With nTableEnd = 100 and a length of 150, the last 43 characters start at
                    ' 108, just past the tag at 100 to 107.
                    mstrHTMLBody = Left(mstrHTMLBody, nTableStart - 1) & Right(mstrHTMLBody, Len(mstrHTMLBody) - nTableEnd - 7)
                End If
            End If
        End If

        ' SetHTMLHeader runs after the table removal, so the header table it inserts is not
        ' removed.
        If mblnIncludeMSGHeader Then
            SetHTMLHeader(oMsg)
        End If

        ' Removing the file URL prefix leaves bare attachment names in the saved file. Those names
        ' resolve because the .html file is saved in the same folder as the attachments, while
        ' mstrHTMLBody in memory keeps the full URLs.
        sb = New System.Text.StringBuilder(Replace(mstrHTMLBody, mstrHTMLTempLocation, ""))
        swOutFile = New System.IO.StreamWriter(strFileName)
        swOutFile.Write(sb.ToString)
        swOutFile.Dispose()
        sb = Nothing

        mcolTempFiles.Add(strFileName)

    End Sub

    ''' <summary>
    ''' Builds a table of sender, subject, recipients, sent date and type, with each value encoded
    ''' by ConvertPlaintextToHTML, and inserts it at the start of the body content.
    ''' </summary>
    Private Sub SetHTMLHeader(ByVal oMsg As iwantedue.OutlookStorage.Message)
        ' Nothing is inserted into an empty body.
        If mstrHTMLBody = "" Then Exit Sub

        Dim strFields As String = ""
        Dim lRecipient As Integer

        strFields = "<!-- [[ Fields-->"
        strFields = strFields & vbNewLine
        strFields = strFields & vbNewLine & "<TABLE border=1 cellspacing=0 cellpadding=2 bgcolor=""#ffffcc"" bordercolor=""#eeeecc"" style=""{margin-top: 2.53mm; margin-bottom: 2.53mm; }"">"
        strFields = strFields & vbNewLine & "    <TR>"
        strFields = strFields & vbNewLine & "        <TD align=""right"" valign=""top"" width=""20%""><span style=""font-size: 8pt; font-family: Tahoma; font-weight: bold; "">Sender: </span></TD>"
        strFields = strFields & vbNewLine & "        <TD><!-- field: Sender --><span style=""font-size: 8pt; font-family: Tahoma; "">" & ConvertPlaintextToHTML(mstrFrom) & "<!-- field: --></span></TD>"
        strFields = strFields & vbNewLine & "    </TR>"
        strFields = strFields & vbNewLine & ""
        strFields = strFields & vbNewLine & "    <TR>"
        strFields = strFields & vbNewLine & "        <TD align=""right"" valign=""top"" width=""20%""><span style=""font-size: 8pt; font-family: Tahoma; font-weight: bold; "">Subject: </span></TD>"
        strFields = strFields & vbNewLine & "        <TD><!-- field: Subject --><span style=""font-size: 8pt; font-family: Tahoma; "">" & ConvertPlaintextToHTML(mstrSubject) & "<!-- field: --></span></TD>"
        strFields = strFields & vbNewLine & "    </TR>"
        strFields = strFields & vbNewLine & ""
        strFields = strFields & vbNewLine & "    <TR>"
        strFields = strFields & vbNewLine & "        <TD align=""right"" valign=""top"" width=""20%""><span style=""font-size: 8pt; font-family: Tahoma; font-weight: bold; "">Recipient: </span></TD>"
        strFields = strFields & vbNewLine & "        <TD><!-- field: Recipient --><span style=""font-size: 8pt; font-family: Tahoma; "">"

        ' Recipient names are joined with "<br>", with none after the last name; with no
        ' recipients the cell is left empty.
        For lRecipient = 0 To mstrRecipientNames.Length - 1
            strFields = strFields & ConvertPlaintextToHTML(mstrRecipientNames(lRecipient))
            If lRecipient < mstrRecipientNames.Length - 1 Then strFields = strFields & "<br>"
        Next

        strFields = strFields & vbNewLine & "        </TD>"
        strFields = strFields & vbNewLine & "    </TR>"
        strFields = strFields & vbNewLine & ""
        strFields = strFields & vbNewLine & "    <TR>"
        strFields = strFields & vbNewLine & "        <TD align=""right"" valign=""top"" width=""20%""><span style=""font-size: 8pt; font-family: Tahoma; font-weight: bold; "">Sent Date: </span></TD>"
        strFields = strFields & vbNewLine & "        <TD><!-- field: Sent Date --><span style=""font-size: 8pt; font-family: Tahoma; "">" & ConvertPlaintextToHTML(msSent) & "<!-- field: --></span></TD>"
        strFields = strFields & vbNewLine & "    </TR>"
        strFields = strFields & vbNewLine & ""
        strFields = strFields & vbNewLine & "    <TR>"
        strFields = strFields & vbNewLine & "        <TD align=""right"" valign=""top"" width=""20%""><span style=""font-size: 8pt; font-family: Tahoma; font-weight: bold; "">Type: </span></TD>"
        strFields = strFields & vbNewLine & "        <TD><!-- field: Type --><span style=""font-size: 8pt; font-family: Tahoma; "">" & ConvertPlaintextToHTML("IPM.Note") & "<!-- field: --></span></TD>"
        strFields = strFields & vbNewLine & "    </TR>"
        strFields = strFields & vbNewLine & ""
        strFields = strFields & vbNewLine & "</TABLE>"
        strFields = strFields & vbNewLine & ""
        strFields = strFields & vbNewLine & "<!-- ]] Fields-->"

        Dim lBodyStart As Integer = InStr(1, mstrHTMLBody, "<BODY", CompareMethod.Text)
        ' The search is case-insensitive, so "<body" matches too; this result replaces the InStr
        ' value above.
        lBodyStart = mstrHTMLBody.IndexOf("<BODY", StringComparison.CurrentCultureIgnoreCase)
        Dim lTableStart As Integer = -1
        ' The table goes right after the ">" that closes the first body tag, so it appears above
        ' the message text. Without a body tag the HTML is left unchanged.
        If lBodyStart >= 0 Then lTableStart = mstrHTMLBody.IndexOf(">", lBodyStart)
        If lTableStart >= 0 Then mstrHTMLBody = mstrHTMLBody.Insert(lTableStart + 1, strFields)


    End Sub

    ''' <summary>
    ''' Every character except space, CR, LF, ASCII letters and digits becomes a numeric reference,
    ''' so "&amp;" gives "&amp;#38;". The number is the character's Unicode value.
    ''' </summary>
    Private Function ConvertPlaintextToHTML(ByVal strOrg As String) As String

        Dim lCount As Long
        Dim lLen As Long
        Dim strChar As String
        Dim strtemp As String

        ' Len returns 0 for Nothing, so a null input gives "".
        lLen = Len(strOrg)

        strtemp = ""
        For lCount = 1 To lLen
            strChar = Mid(strOrg, CInt(lCount), 1)
            If strChar = " " Then
                strtemp = strtemp & strChar
            ElseIf strChar = vbLf Then
                strtemp = strtemp & strChar
            ElseIf strChar = vbCr Then
                strtemp = strtemp & strChar
            ElseIf strChar >= "a" And strChar <= "z" Then
                strtemp = strtemp & strChar
            ElseIf strChar >= "A" And strChar <= "Z" Then
                strtemp = strtemp & strChar
            ElseIf strChar >= "0" And strChar <= "9" Then
                strtemp = strtemp & strChar
            Else
                ' AscW gives the UTF-16 code unit, so "é" becomes "&#233;"; a character outside
                ' the BMP becomes two references, one for each surrogate.
                strtemp = strtemp & "&#" & AscW(strChar) & ";"
            End If
        Next

        ' CRLF pairs are replaced first so each becomes a single "<br>"; otherwise "a" CR LF "b"
        ' would give "a<br><br>b".
        strtemp = Replace(strtemp, vbCrLf, "<br>")
        strtemp = Replace(strtemp, vbCr, "<br>")
        strtemp = Replace(strtemp, vbLf, "<br>")

        Return strtemp

    End Function
    ''' <summary>
    ''' Cuts a string at its first null character: "abc" followed by a null and "def" gives "abc".
    ''' Null, empty input and any exception give "".
    ''' </summary>
    Private Function RemoveChr0(ByVal strOriginal As String)
        Try
            If String.IsNullOrEmpty(strOriginal) Then Return ""
            Dim lPos As Integer

            lPos = strOriginal.IndexOf(ControlChars.NullChar)
            If lPos >= 0 Then
                Return strOriginal.Substring(0, lPos)
            Else
                Return strOriginal
            End If
        Catch ex As Exception

            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Sets the sender address directly, after RemoveEmailBrackets takes the address out of any
    ''' surrounding display text; LoadFile then keeps this value unless NoLDAP mode is on.
    ''' </summary>
    Public Sub OverrideFromAddress(ByVal sNew As String)

        mstrFromAddress = RemoveEmailBrackets(sNew)

    End Sub
    ''' <summary>
    ''' Must be called before LoadFile to take effect, because LoadFile reads mblnNoLDAP while it
    ''' loads.
    ''' </summary>
    Public Sub NoLDAP(ByVal bNo As Boolean)
        mblnNoLDAP = bNo
    End Sub
    ''' <summary>
    ''' Cuts the string down to the address: for each bracket pair in turn (&lt;&gt;, (), [], {}),
    ''' it takes the text inside the nearest opening bracket before the "@" and the first closing
    ''' bracket after it.
    ''' </summary>
    Private Function RemoveEmailBrackets(ByVal strWork As String) As String
        If String.IsNullOrEmpty(strWork) Then Return ""
        Dim lAt As Integer
        Dim lStart As Integer
        Dim lEnd As Integer

        ' Input without "@" is returned unchanged.
        lAt = strWork.IndexOf("@")
        If lAt < 0 Then Return strWork

        lStart = -1
        Try
            ' Searches backward from the "@", so only an opening bracket to its left is found.
            lStart = strWork.LastIndexOf("<", lAt)
        Catch ex As Exception
        End Try

        lEnd = -1
        Try
            lEnd = strWork.IndexOf(">", lAt)
        Catch ex As Exception
        End Try

        ' For "Name <local@host>" the "<" is at 5 and ">" at 16, so Substring(6, 10) gives
        ' "local@host".
        If lStart >= 0 AndAlso lEnd > 0 Then
            strWork = strWork.Substring(lStart + 1, lEnd - lStart - 1)
        End If

        ' lAt still holds the "@" position in the original string. If it is past the end of the
        ' shortened string, the search throws, lStart stays -1, and this bracket pair is skipped.
        lStart = -1
        Try
            lStart = strWork.LastIndexOf("(", lAt)
        Catch ex As Exception
        End Try

        lEnd = -1
        Try
            lEnd = strWork.IndexOf(")", lAt)
        Catch ex As Exception
        End Try

        If lStart >= 0 AndAlso lEnd > 0 Then
            strWork = strWork.Substring(lStart + 1, lEnd - lStart - 1)
        End If

        lStart = -1
        Try
            lStart = strWork.LastIndexOf("[", lAt)
        Catch ex As Exception
        End Try

        lEnd = -1
        Try
            lEnd = strWork.IndexOf("]", lAt)
        Catch ex As Exception
        End Try

        If lStart >= 0 AndAlso lEnd > 0 Then
            strWork = strWork.Substring(lStart + 1, lEnd - lStart - 1)
        End If

        lStart = -1
        Try
            lStart = strWork.LastIndexOf("{", lAt)
        Catch ex As Exception
        End Try

        lEnd = -1
        Try
            lEnd = strWork.IndexOf("}", lAt)
        Catch ex As Exception
        End Try

        If lStart >= 0 AndAlso lEnd > 0 Then
            strWork = strWork.Substring(lStart + 1, lEnd - lStart - 1)
        End If
        ' Returns the original text when no bracket pair surrounds the "@".
        Return strWork

    End Function
    ''' <summary>
    ''' Each character is checked on its own, so "a:b?.txt" becomes "a_b_.txt" and the length never
    ''' changes.
    ''' </summary>
    Private Function MakeFilePathSafe(ByVal sOrg As String) As String
        'replaces '/', '\', ':', '*', '?', '"', '<', '>', '|' with the '_' character
        'valid characters > ascii 31
        '<32 invalid
        Dim lLen As Integer
        Dim l As Integer
        Dim strChar As String
        Dim strTemp As String

        lLen = sOrg.Length
        strTemp = ""

        For l = 1 To lLen
            strChar = sOrg.Substring(l - 1, 1)

            Select Case strChar
                Case "\", "/", "?", ":", "*", """", "<", ">", "|"
                    strTemp = strTemp & "_"
                Case Else
                    If Asc(strChar) < 32 Then
                        strTemp = strTemp & "_"
                    Else
                        strTemp = strTemp & strChar
                    End If
            End Select

        Next
        Return strTemp
    End Function
    ''' <summary>
    ''' Deletes every file recorded during loading and ignores any that cannot be deleted. The list
    ''' is not emptied, so a later call tries all of them again.
    ''' </summary>
    Public Sub ClearTempFiles()

        Dim oTFile As Object

        For Each oTFile In mcolTempFiles
            Try
                System.IO.File.Delete(oTFile)
            Catch
                'just leave it there
            End Try
        Next

    End Sub

#End Region

End Class
