' Connects an Outlook session to helpers that turn mail into saved files and HTML. The constructor
' captures the application, the Sent Items collection, the major Outlook version and a branding
' value cached in the registry, and it may start LordaLia. GetSMTPAddress and RemoveEmailBrackets
' reduce display strings and Exchange names to bare SMTP addresses. The attachment routines save
' each attachment under a three-digit numbered prefix and write extracted text beside it.
' SetHTMLBody builds HTML from an RTF body, SetHTMLImages points inline image references at the
' saved attachment files, and SetFieldInfo wraps the result with a header table and an attachment
' list.
Imports Microsoft.Office.Interop

Imports VB6 = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.IO
Imports System.Text

Partial Public Class LordaliaOutlook

  ' + + + + + + + + + + + + + + + + + + + + + + + + +
  ' + for Outlook                                   +
  ' + + + + + + + + + + + + + + + + + + + + + + + + +

  Public Sub New(ByVal sAddinVersion As String, ByVal oA As Outlook.Application)
    ' Both address collections start empty for each new instance.
    colAddresses = New Collection
    colUnresolvableAddresses = New Collection

    moA = oA

    Dim regKey As Microsoft.Win32.RegistryKey

    Dim oFolder As Outlook.MAPIFolder

    ' The MAPI namespace is the entry point to the default folders, so Sent Items is reached
    ' through it.
    Dim oNS As Outlook.NameSpace = oA.GetNamespace("MAPI")

    oFolder = oNS.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail)

    moSentItems = oFolder.Items

    gsOutlookAddinVersion = sAddinVersion
    ' The major version is the text before the first dot: for "16.0.0.1234", ix is 2, Substring
    ' gives "16" and Val gives 16. A version string without a dot makes IndexOf return -1, and
    ' Substring(0, -1) then throws out of the constructor.
    Dim ix As Integer = oA.Version.IndexOf(".")
    gnOutlookVersion = VB6.Val(oA.Version.Substring(0, ix))

    ' Per-message state starts empty: Nothing for the objects, DateTime.MinValue for "no creation
    ' time", and "" for the subject.
    moDTSling = Nothing
    moDTTrawl = Nothing
    moAtt = Nothing
    mdCreationDateTime = DateTime.MinValue
    msSubject = ""

    regKey = GetLordaliaWDRegistryKey()

    ' Branding is read from DTSling only once and then cached in the registry; if that fails it
    ' stays "" and is retried on the next start. Without the registry key nothing is cached.
    gsBranding = If(regKey Is Nothing, "", regKey.GetValue("Branding", ""))
    If gsBranding = "" Then
      Try
        Dim o As New WL.DTSling
        gsBranding = o.Branding
        If regKey IsNot Nothing Then regKey.SetValue("Branding", gsBranding)
        o = Nothing
      Catch
      End Try
    End If

    ' A missing key, or a missing or zero AutoStart value, leaves LordaLia unlaunched.
    If regKey Is Nothing OrElse regKey.GetValue("AutoStart", 0) = 0 Then
      Exit Sub
    End If
    ' Reached only when the registry key exists and AutoStart is non-zero.
    LaunchLordaLia(False)

  End Sub

  ''' <summary>
  ''' Resolution order: a non-empty strAddress wins; otherwise strExchangeName is resolved through
  ''' the session; any address found is passed through RemoveEmailBrackets; and if nothing comes
  ''' out, strExchangeName itself is returned. Null inputs are treated as "".
  ''' </summary>
  Private Function GetSMTPAddress(ByVal strExchangeName As String, ByVal strAddress As String) As String
    GetSMTPAddress = ""

    If String.IsNullOrEmpty(strExchangeName) Then
      strExchangeName = ""
    End If
    If String.IsNullOrEmpty(strAddress) Then
      strAddress = ""
    End If

    ' RemoveEmailBrackets returns any non-empty input unchanged when it has no "@", so any
    ' non-empty strAddress ends the function here, and the Exchange lookup runs only when no
    ' address was given.
    GetSMTPAddress = RemoveEmailBrackets(strAddress)
    If GetSMTPAddress <> "" Then
      Exit Function
    End If

    Dim oRecipient As Object = Nothing
    Dim bResolved As Boolean
    Try
      ' Late binding through Object keeps the Outlook calls untyped. Any failure is swallowed and
      ' leaves bResolved False, so the lookup is skipped.
      oRecipient = moA.Session.CreateRecipient(strExchangeName)
      bResolved = oRecipient.Resolve
    Catch ex As Exception
    End Try

    If (Not oRecipient Is Nothing) AndAlso bResolved Then
      Dim oMembers As Object = Nothing
      Try
        ' Members is Nothing for an entry with no members, which selects the single-user branch
        ' below; a failed call is treated the same way.
        oMembers = oRecipient.AddressEntry.Members
      Catch ex As Exception
      End Try
      If oMembers Is Nothing Then
        GetSMTPAddress = ""
        Try
          GetSMTPAddress = oRecipient.AddressEntry.GetExchangeUser.PrimarySMTPAddress
        Catch ex As Exception
        End Try
      Else
        Dim oMember As Object
        ' Each pass clears the result before reading, so the value left after the loop is that of
        ' the last member.
        For Each oMember In oMembers
          GetSMTPAddress = ""
          Try
            GetSMTPAddress = oMember.GetExchangeUser.PrimarySMTPAddress
          Catch ex As Exception
          End Try
        Next
      End If
    End If

    ' The Exchange result is moved into strAddress so it goes through the same bracket stripping
    ' as a caller-supplied address.
    If GetSMTPAddress <> "" Then
      strAddress = GetSMTPAddress
      GetSMTPAddress = ""
    End If

    GetSMTPAddress = RemoveEmailBrackets(strAddress)
    If GetSMTPAddress <> "" Then
      Exit Function
    End If

    ' Fallback when nothing resolved: the caller gets back the name it passed in, or "" if that
    ' was empty too.
    GetSMTPAddress = strExchangeName
  End Function

  Private Function RemoveEmailBrackets(ByVal strWork As String) As String
    If String.IsNullOrEmpty(strWork) Then
      Return ""
    End If
    Dim ixAtSign As Integer = strWork.IndexOf("@")
    If ixAtSign < 0 Then
      Return strWork
    End If

    Dim ixStart As Integer
    Dim ixEnd As Integer

    ' ixAtSign is measured on the original string. After an earlier pair is cut, it can lie past
    ' the end of the shorter string; LastIndexOf then throws, the Catch leaves -1, and that pair
    ' is skipped.
    ixStart = -1
    Try
      ixStart = strWork.LastIndexOf("<", ixAtSign)
    Catch ex As Exception
    End Try
    ixEnd = -1
    Try
      ixEnd = strWork.IndexOf(">", ixAtSign)
    Catch ex As Exception
    End Try
    ' The opening bracket is searched backward from the @ and the closing one forward from it, so
    ' ixStart <= ixAtSign <= ixEnd whenever both are found.
    If ixStart >= 0 AndAlso ixEnd > 0 Then
      strWork = strWork.Substring(ixStart + 1, ixEnd - ixStart - 1)
    End If

    ixStart = -1
    Try
      ixStart = strWork.LastIndexOf("(", ixAtSign)
    Catch ex As Exception
    End Try
    ixEnd = -1
    Try
      ixEnd = strWork.IndexOf(")", ixAtSign)
    Catch ex As Exception
    End Try
    If ixStart >= 0 AndAlso ixEnd > 0 Then
      strWork = strWork.Substring(ixStart + 1, ixEnd - ixStart - 1)
    End If

    ixStart = -1
    Try
      ixStart = strWork.LastIndexOf("[", ixAtSign)
    Catch ex As Exception
    End Try
    ixEnd = -1
    Try
      ixEnd = strWork.IndexOf("]", ixAtSign)
    Catch ex As Exception
    End Try
    If ixStart >= 0 AndAlso ixEnd > 0 Then
      strWork = strWork.Substring(ixStart + 1, ixEnd - ixStart - 1)
    End If

    ixStart = -1
    Try
      ixStart = strWork.LastIndexOf("{", ixAtSign)
    Catch ex As Exception
    End Try
    ixEnd = -1
    Try
      ixEnd = strWork.IndexOf("}", ixAtSign)
    Catch ex As Exception
    End Try
    If ixStart >= 0 AndAlso ixEnd > 0 Then
      strWork = strWork.Substring(ixStart + 1, ixEnd - ixStart - 1)
    End If

    RemoveEmailBrackets = strWork
  End Function

  ''' <summary>
  ''' Keeps only the text before the first NUL character: "Hi" &amp; Chr(0) &amp; "xx" gives "Hi".
  ''' Null, empty or failing input gives "".
  ''' </summary>
  Private Function RemoveChr0(ByVal strOriginal As String)
    Dim nPos As Int32

    Try
      If String.IsNullOrEmpty(strOriginal) Then
        Return ""
      End If
      nPos = strOriginal.IndexOf(Chr(0))
      If nPos >= 0 Then
        Return strOriginal.Substring(0, nPos)
      End If
      Return strOriginal
    Catch ex As Exception
      RemoveChr0 = ""
    End Try
  End Function

  Private Function AttachmentFileName(ByVal sName As String) As String
    If String.IsNullOrEmpty(sName) Then
      Return ""
    End If
    ' LastIndexOfAny returns -1 when there is no separator, and +1 turns that into 0, so a bare
    ' name is kept whole. "C:\t\a.pdf" gives "a.pdf".
    Return sName.Substring(sName.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
  End Function

  ''' <summary>
  ''' Writes each attachment of a parsed message to disk under its numbered name. Nothing here
  ''' catches exceptions, so an error on one attachment stops the remaining ones from being saved.
  ''' </summary>
  Private Sub ProcessAttachments(ByVal oMsg As iwantedue.OutlookStorage.Message, ByVal strSaveTo As String)
    Dim i As Long = 0
    Dim oAtt As iwantedue.OutlookStorage.Attachment
    For i = 0 To CLng(oMsg.Attachments.Count - 1)
      oAtt = oMsg.Attachments.Item(CInt(i))
      Dim oStream As FileStream

      ' The save name is strSaveTo, a three-digit prefix and the bare file name, e.g. the third
      ' attachment "a.pdf" (i = 2) gives strSaveTo & "003a.pdf". ProcessItemAttachments and
      ' SetHTMLImages must build the same prefix, or image links and saved files no longer match.
      Dim sTemp As String = (1001 + i).ToString
      Dim sAppend As String = VB6.Right(sTemp, 3)
      Dim strSaveAs As String = strSaveTo & sAppend & AttachmentFileName(oAtt.Filename)
      ' Anything from a NUL onward is cut from the path before the file is opened.
      If strSaveAs.IndexOf(Chr(0)) >= 0 Then
        strSaveAs = strSaveAs.Substring(0, strSaveAs.IndexOf(Chr(0)))
      End If

      ' FileMode.Create overwrites an existing file of the same name. The Finally closes the
      ' stream even if Write throws.
      oStream = File.Open(strSaveAs, FileMode.Create, FileAccess.Write)
      Try
        oStream.Write(oAtt.Data, 0, oAtt.Data.Length)
      Finally
        oStream.Close()
      End Try
      oStream.Dispose()
      oStream = Nothing
    Next i
  End Sub

  ''' <summary>
  ''' Saves each attachment of a live Outlook item and writes its extracted text to a ".txt" file
  ''' beside it. The Outlook collection is 1-based, so 1000 + i gives "001" for the first item,
  ''' matching the prefix that ProcessAttachments builds from 1001 + 0.
  ''' </summary>
  Private Sub ProcessItemAttachments(ByVal oItem As Outlook.MailItem, ByVal strSaveTo As String)
    Dim i As Long = 0
    Dim oAtt As Outlook.Attachment
    For i = 1 To oItem.Attachments.Count
      oAtt = oItem.Attachments.Item(i)

      Dim sAppend As String = VB6.Right(CStr(1000 + i), 3)
      Dim strSaveAs As String

      Try
        strSaveAs = strSaveTo & sAppend & AttachmentFileName(oAtt.FileName)
      Catch ex As Exception
        ' If reading FileName throws, the attachment is saved as "UnNamedAtt" after its prefix.
        strSaveAs = strSaveTo & sAppend & "UnNamedAtt"
      End Try
      If strSaveAs.IndexOf(Chr(0)) >= 0 Then
        strSaveAs = strSaveAs.Substring(0, strSaveAs.IndexOf(Chr(0)))
      End If

      Try
        oAtt.SaveAsFile(strSaveAs)
      Catch ex As Exception
        ' A failed save shows the error to the user and skips text extraction for that attachment
        ' only.
        MsgBox(ex.Message.ToString)
        Continue For
      End Try

      Dim sText As String = ""
      ' The extension is the text after the last dot, lowercased, so "x.MSG" counts as "msg". A
      ' path with no dot is compared whole.
      If strSaveAs.Substring(strSaveAs.LastIndexOf(".") + 1).ToLower <> "msg" Then
        Dim oExtractor As KHDTSearch.TextExtractor
        Try
          oExtractor = New KHDTSearch.TextExtractor
          oExtractor.InputFile = strSaveAs
          oExtractor.Execute()
          ' The .txt file is written only when the extractor reports no errors and returns
          ' non-empty text. Any exception skips the .txt without a message.
          If oExtractor.ErrorCount = 0 Then
            sText = oExtractor.OutputString
          End If
          If sText <> "" Then
            File.WriteAllText(strSaveAs & ".txt", sText, System.Text.Encoding.UTF8)
          End If
        Catch ex As Exception
        End Try
      Else
        Dim oMsg As iwantedue.OutlookStorage.Message
        ' The Using closes the file stream as soon as the Message has been constructed; the text
        ' is then taken from the Message object.
        Using oMemory As System.IO.Stream = File.OpenRead(strSaveAs)
          oMsg = New iwantedue.OutlookStorage.Message(oMemory)
        End Using
        sText = GetMessageText(Nothing, oMsg, "")
        oMsg.Dispose()
        oMsg = Nothing
        If sText <> "" Then
          File.WriteAllText(strSaveAs & ".txt", sText, System.Text.Encoding.UTF8)
        End If
      End If
    Next i
  End Sub

  ''' <summary>
  ''' Rewrites the inline image references in strHTMLBody to the saved file paths, using the same
  ''' prefix scheme as ProcessAttachments. An exact "cid:" &amp; ContentId match is replaced
  ''' case-sensitively. A "cid:&lt;filename&gt;@..." reference is matched case-insensitively and
  ''' replaced up to its closing double quote.
  ''' </summary>
  Private Sub SetHTMLImages(ByVal oMsg As iwantedue.OutlookStorage.Message,
                            ByRef strHTMLBody As String,
                            ByVal strSaveTo As String)
    Dim i As Long = 0
    Dim nPosB As Long
    Dim nPosA As Long
    Dim oAtt As iwantedue.OutlookStorage.Attachment
    For i = 0 To CLng(oMsg.Attachments.Count - 1)
      oAtt = oMsg.Attachments.Item(CInt(i))
      Dim sTemp As String = (1001 + i).ToString
      Dim sAppend As String = VB6.Right(sTemp, 3)
      Dim strSaveAs As String = strSaveTo & sAppend & AttachmentFileName(oAtt.Filename)

      If Not oAtt.ContentId Is Nothing Then
        If VB6.Trim(oAtt.ContentId) <> "" Then
          strHTMLBody = VB6.Replace(strHTMLBody, "cid:" & oAtt.ContentId, strSaveAs)
        End If
      End If
      ' Example: with strSaveTo "C:\t\", first attachment "img.png" and src="cid:img.png@01D2",
      ' everything from "cid:" up to the closing quote becomes C:\t\001img.png.
      nPosA = VB6.InStr(strHTMLBody, "cid:" & oAtt.Filename & "@", CompareMethod.Text)
      Do While nPosA > 0
        nPosB = VB6.InStr(CInt(nPosA), strHTMLBody, """", CompareMethod.Text)
        If nPosB > 0 Then
          ' Left keeps the text before "cid:", including the opening quote, and Right keeps the
          ' text from the closing quote onward.
          strHTMLBody = VB6.Left(strHTMLBody, nPosA - 1) & strSaveAs & VB6.Right(strHTMLBody, VB6.Len(strHTMLBody) - nPosB + 1)
          ' The search restarts at nPosA, which now points at the inserted path, so the reference
          ' just replaced is not matched again.
          nPosA = VB6.InStr(CInt(nPosA), strHTMLBody, "cid:" & oAtt.Filename & "@", CompareMethod.Text)
        Else
          ' Without a closing quote, the reference is left as it is and the loop ends.
          nPosA = 0
        End If
      Loop

    Next i
  End Sub

  ''' <summary>
  ''' Acts only when no HTML body was supplied. It converts BodyRTF to HTML with the KHDTSearch
  ''' converter, then removes the table that holds the "&lt;!-- field: Filename --&gt;" marker,
  ''' merges nested HTML documents into the first one, and drops everything after the first
  ''' "&lt;/html&gt;".
  ''' </summary>
  Private Sub SetHTMLBody(ByVal oMsg As iwantedue.OutlookStorage.Message,
                          ByRef sMSGHTMLBody As String)
    If String.IsNullOrEmpty(sMSGHTMLBody) Then
      sMSGHTMLBody = ""
    End If
    If sMSGHTMLBody <> "" Then
      Exit Sub
    End If

    Dim sBodyRTF As String = oMsg.BodyRTF
    If String.IsNullOrEmpty(sBodyRTF) Then
      Exit Sub
    End If
    If sBodyRTF = "" Then
      Exit Sub
    End If

    Dim oRTF As KHDTSearch.Converter = New KHDTSearch.Converter
    Dim strTempFile As String = ""
    Dim strTempBase As String = ""
    If sBodyRTF <> "" Then
      ' The converter reads from a file, so the RTF is written to a temp .rtf and deleted after
      ' conversion, with the empty file GetTempFileName made for its name; a failed delete is
      ' ignored.
      strTempBase = Path.GetTempFileName
      strTempFile = strTempBase & ".rtf"
      Dim fsFinal As System.IO.StreamWriter = New StreamWriter(strTempFile)
      fsFinal.Write(sBodyRTF)
      fsFinal.Dispose()

      oRTF.InputFile = strTempFile
    End If
    ' HTML output goes to OutputString rather than to a file, and the temp files are deleted
    ' afterwards.
    oRTF.OutputFormat = dtSearch.Engine.OutputFormats.itHTML
    oRTF.OutputToString = True
    oRTF.Execute()
    sMSGHTMLBody = oRTF.OutputString
    oRTF = Nothing
    Try
      File.Delete(strTempFile)
      File.Delete(strTempBase)
    Catch ex As Exception
    End Try

    Dim nPos As Integer
    Dim nHtml As Integer

    ' The marker is found, then the nearest "<table " before it and the next "</table>" after
    ' that. "</table>" is 8 characters, so Right keeps what follows position nHtml + 7. With
    ' "<table " at 11 and "</table>" at 51, characters 1–10 and 59 onward remain.
    nPos = VB6.InStr(sMSGHTMLBody, "<!-- field: Filename -->", CompareMethod.Text)
    If nPos > 0 Then
      nPos = VB6.InStrRev(sMSGHTMLBody, "<table ", nPos, CompareMethod.Text)
      If nPos > 0 Then
        nHtml = VB6.InStr(nPos, sMSGHTMLBody, "</table>", CompareMethod.Text)
        If nHtml > 0 Then
          sMSGHTMLBody = VB6.Left(sMSGHTMLBody, nPos - 1) & VB6.Right(sMSGHTMLBody, VB6.Len(sMSGHTMLBody) - nHtml - 7)
        End If
      End If
    End If

    Dim nPosA As Integer
    Dim nPosB As Integer
    nPos = sMSGHTMLBody.IndexOf("<html", StringComparison.CurrentCultureIgnoreCase)
    If nPos >= 0 Then
      nPosB = sMSGHTMLBody.IndexOf("<html", nPos + 1, StringComparison.CurrentCultureIgnoreCase)
      ' Every later "<html", through the end of the next "<body...>" tag, is cut out, so embedded
      ' documents become part of the first body. nPosB is searched again after each cut, and a -1
      ' ends the loop because it is not greater than nPos.
      While nPosB > nPos
        nPosA = sMSGHTMLBody.IndexOf("<body", nPosB + 1, StringComparison.CurrentCultureIgnoreCase)
        If nPosA < 0 Then
          Exit While
        End If
        nPosA = sMSGHTMLBody.IndexOf(">", nPosA + 1, StringComparison.CurrentCultureIgnoreCase)
        If nPosA < 0 Then
          Exit While
        End If
        sMSGHTMLBody = sMSGHTMLBody.Substring(0, nPosB) & sMSGHTMLBody.Substring(nPosA + 1)
        nPosB = sMSGHTMLBody.IndexOf("<html", nPos + 1, StringComparison.CurrentCultureIgnoreCase)
      End While
    End If

    nPos = sMSGHTMLBody.IndexOf("</html>", StringComparison.CurrentCultureIgnoreCase)
    If nPos >= 0 Then
      ' This ">" closes the first "</html>" tag itself, so everything after it is dropped,
      ' including the closing tags left over from merged documents.
      nPos = sMSGHTMLBody.IndexOf(">", nPos + 1, StringComparison.CurrentCultureIgnoreCase)
      If nPos >= 0 Then
        sMSGHTMLBody = sMSGHTMLBody.Substring(0, nPos + 1)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Puts an "EMAIL MESSAGE" table with FROM, TO, SENT and SUBJECT rows at the start of the body,
  ''' and an ATTACHMENTS table with one row per attachment file name at its end. It returns the
  ''' combined HTML.
  ''' </summary>
  Private Function SetFieldInfo(ByVal oMsg As iwantedue.OutlookStorage.Message,
                                ByVal strSender As String,
                                ByVal sMSGHTMLBody As String,
                                ByVal strRecipients As String)

    Dim nPos As Integer
    Dim sSubject As String = ""
    Try
      ' The subject is cut at any NUL. A failure or an empty result gives "No Subject".
      sSubject = RemoveChr0(oMsg.Subject)
    Catch ex As Exception
    End Try
    If String.IsNullOrEmpty(sSubject) Then
      sSubject = "No Subject"
    End If
    If String.IsNullOrEmpty(strRecipients) Then
      strRecipients = ""
    End If

    Dim sSent As String
    Try
      ' Two-digit day, month name abbreviated in the current culture, four-digit year and 24-hour
      ' time. If reading the time fails, SENT is left blank.
      sSent = oMsg.ReceivedOrSentTime.ToString("dd MMM yyyy HH:mm:ss")
    Catch ex As Exception
      sSent = ""
    End Try

    Dim sBodyHead As String
    Dim sBodyTail As String
    Dim sHeader As String = "<table>"
    sHeader = sHeader & vbCrLf & "  <tr>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">EMAIL MESSAGE</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">&nbsp;</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "  </tr>"
    sHeader = sHeader & vbCrLf & "  <tr>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">&nbsp;</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">&nbsp;</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "  </tr>"
    sHeader = sHeader & vbCrLf & "  <tr>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">FROM:</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">" & HTMLEncode(strSender) & "</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "  </tr>"
    sHeader = sHeader & vbCrLf & "  <tr>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">TO:</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">" & HTMLEncode(strRecipients) & "</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "  </tr>"
    sHeader = sHeader & vbCrLf & "  <tr>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">SENT:</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">" & HTMLEncode(sSent) & "</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "  </tr>"
    sHeader = sHeader & vbCrLf & "  <tr>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">&nbsp;</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">&nbsp;</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "  </tr>"
    sHeader = sHeader & vbCrLf & "  <tr>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">SUBJECT:</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">" & HTMLEncode(sSubject) & "</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "  </tr>"
    sHeader = sHeader & vbCrLf & "</table>"
    sHeader = sHeader & vbCrLf & "<p><span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">================================================================================</span></p>"

    ' "<BODY" is matched case-insensitively and the header goes right after the tag's ">". If no
    ' ">" follows, nPos becomes 0 and the header lands at the very start, the same as when there
    ' is no body tag.
    nPos = VB6.InStr(1, sMSGHTMLBody, "<BODY", CompareMethod.Text)
    If nPos > 0 Then
      nPos = VB6.InStr(nPos, sMSGHTMLBody, ">", CompareMethod.Binary)
      sBodyHead = VB6.Left(sMSGHTMLBody, nPos)
      sBodyTail = VB6.Right(sMSGHTMLBody, VB6.Len(sMSGHTMLBody) - nPos)
      sMSGHTMLBody = sBodyHead & sHeader & sBodyTail
    Else
      sMSGHTMLBody = sHeader & sMSGHTMLBody
    End If

    sHeader = "<p><span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">================================================================================</span></p>"
    sHeader = sHeader & vbCrLf & "<table>"
    sHeader = sHeader & vbCrLf & "  <tr>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">ATTACHMENTS</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "  </tr>"
    sHeader = sHeader & vbCrLf & "  <tr>"
    sHeader = sHeader & vbCrLf & "    <td>"
    sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">&nbsp;</span>"
    sHeader = sHeader & vbCrLf & "    </td>"
    sHeader = sHeader & vbCrLf & "  </tr>"

    Dim oAtt As iwantedue.OutlookStorage.Attachment
    Dim i As Integer
    ' The storage collection is zero-based, so the 1-based counter is shifted by one. With no
    ' attachments, the table has only the heading rows.
    For i = 1 To oMsg.Attachments.Count
      oAtt = oMsg.Attachments.Item(i - 1)
      sHeader = sHeader & vbCrLf & "  <tr>"
      sHeader = sHeader & vbCrLf & "    <td>"
      sHeader = sHeader & vbCrLf & "      <span style=""font-size: 10pt; font-family: Tahoma, Verdana, Helvetica; font-weight: normal; white-space: nowrap;"">" & HTMLEncode(oAtt.Filename) & "</span>"
      sHeader = sHeader & vbCrLf & "    </td>"
      sHeader = sHeader & vbCrLf & "  </tr>"
    Next
    sHeader = sHeader & vbCrLf & "</table>"
    ' The attachment table goes before the first "</body>", or at the end if there is none.
    ' sHeader is reused to hold the full result that is returned.
    nPos = sMSGHTMLBody.IndexOf("</body>", StringComparison.CurrentCultureIgnoreCase)
    If nPos >= 0 Then
      sHeader = sMSGHTMLBody.Substring(0, nPos) & sHeader & sMSGHTMLBody.Substring(nPos)
    Else
      sHeader = sMSGHTMLBody & sHeader
    End If

    Return sHeader
  End Function

End Class
