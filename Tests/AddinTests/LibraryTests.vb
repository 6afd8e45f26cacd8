Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>The library calls made from outside: LordaLiaExcel, WL.cListCopyDocs and MsgReader.</summary>
<Collection("Client")>
Public Class LibraryTests

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so this runs before every test and
    ''' each one starts from a reset store and quiet settings.
    ''' </summary>
    Public Sub New()
        ResetStore()
        QuietSettings()
        StartClient()
    End Sub

    <Fact>
    Public Sub ExcelFilesASavedWorkbookButNotAnUnsavedOneAnsweredNo()
        Dim oApp As New Excel.Application
        Dim oExcel As New BranoLix.LordaLiaExcel("1.0", oApp)
        ' With no workbook open there is nothing to file.
        oExcel.SaveToLordaLia()
        oApp.Add()
        ' Replies are used in order, No then Ok. The test expects the second dialog to end with
        ' the cannot-save text, and exactly one stored document whose third field is the saved
        ' workbook's file name.
        Dim oDialogs As New Dialogs(Dialogs.Reply(MsgBoxResult.No), Dialogs.Reply(MsgBoxResult.Ok))
        oExcel.SaveToLordaLia()
        Dim sFile As String = Path.Combine(Root, Guid.NewGuid.ToString("N") & ".xlsx")
        File.WriteAllText(sFile, "cells")
        oApp.Open(sFile)
        oExcel.SaveToLordaLia()
        oDialogs.Done()
        Assert.EndsWith("|Cannot save to LordaLia", oDialogs.Seen(1))
        Assert.Equal(Path.GetFileName(sFile), Documents().Single()(2))
    End Sub

    <Fact>
    Public Sub CopiesShowTheFilesOfAStoredDocumentOrSayItIsNotIn()
        ' One tab-separated row for document 5, titled Minutes. Its second field holds entries 1
        ' and 2, which the assertion below expects listed as "1  General" and "2  Archive".
        WriteOver("documents.txt", {String.Join(vbTab, "5", "1,2", "key", "Minutes", "", "")})
        Dim oCopies As New WL.cListCopyDocs
        Dim oDialogs As New Dialogs(Dialogs.Reply(MsgBoxResult.Ok), Dialogs.Reply(MsgBoxResult.Ok))
        oCopies.SetDocID(5)
        oCopies.ShowCopyDocs()
        ' Document 6 has no row, so the second dialog reports it as not in LordaLia.
        oCopies.SetDocID(6)
        oCopies.ShowCopyDocs()
        oDialogs.Done()
        Assert.Contains("Document 5 (Minutes) stands in:" & Environment.NewLine & "1  General" & Environment.NewLine & "2  Archive", oDialogs.Seen(0))
        Assert.EndsWith("|Document 6 is not in LordaLia.", oDialogs.Seen(1))
    End Sub

    <Fact>
    Public Sub LoadFileReadsTheMailAndBuildsHtmlFromRtfWithTheHeader()
        ' IncludeHeader = True is set for the "<!-- field: Sender -->" marker asserted below.
        Dim oReader As New MsgReader.MsgReader With {.TempGuid = Guid.NewGuid.ToString("N"), .IncludeHeader = True}
        ' The reader takes Windows paths (it cuts the file name at the last "\"); MONO_IOMAP maps them.
        oReader.LoadFile(MakeMsg("Rtf mail Ж", "alice@example.com", "Alice", "Plain", "{\rtf1\ansi Hello {\b bold} world\par}", Nothing, {"a:b?.txt"}).Replace("/", "\"))
        Assert.Equal({"Rtf mail Ж", "Alice", "alice@example.com"}, {oReader.Subject, oReader.Sender, oReader.SenderAddress})
        Assert.Equal({"To", "To Person", "to@example.com", "CC", "cc@example.com"},
                     {oReader.RecipientType(0), oReader.RecipientName(0), oReader.RecipientEmail(0), oReader.RecipientType(1), oReader.RecipientEmail(1)})
        ' The ":" and "?" in the attachment name each become "_", so the temporary file name is
        ' expected to end "_a_b_.txt".
        Assert.EndsWith("_a_b_.txt", oReader.AttachmentFile(0))
        Assert.Contains("bold", oReader.HTMLBody)
        Assert.Contains("<!-- field: Sender -->", oReader.HTMLBody)
        ' Ж is code point 1046, so the subject appears in HTMLBody as the numeric reference
        ' &#1046;.
        Assert.Contains("Rtf mail &#1046;", oReader.HTMLBody)
        oReader.ClearTempFiles()
    End Sub

    <Fact>
    Public Sub WordHtmlBodyIsDroppedUnlessAllowed()
        ' The xmlns:w Word namespace marks this HTML as Word's. Without AllowWordHTML, the body
        ' falls back to the plain text.
        Dim sHtml As String = "<html xmlns:w=""urn:schemas-microsoft-com:office:word""><body>word html</body></html>"
        Dim sFile As String = MakeMsg("Word mail", "alice@example.com", "Alice", "plain words", Nothing, sHtml).Replace("/", "\")
        Dim oReader As New MsgReader.MsgReader With {.TempGuid = Guid.NewGuid.ToString("N")}
        oReader.LoadFile(sFile)
        Assert.DoesNotContain("word html", oReader.HTMLBody)
        Assert.Contains("plain words", oReader.HTMLBody)
        oReader.AllowWordHTML = True
        ' The same file is loaded again after the flag is set, so AllowWordHTML is the only
        ' difference between the two reads.
        oReader.LoadFile(sFile)
        Assert.Contains("word html", oReader.HTMLBody)
    End Sub

    <Fact>
    Public Sub AFileThatIsNotAMailGivesAnEmptySubjectAndBody()
        Dim sFile As String = Path.Combine(Root, "not-a-mail.msg")
        File.WriteAllText(sFile, "just text")
        Dim oReader As New MsgReader.MsgReader
        ' Counts are 0 before any load. Loading a file that is not a mail leaves them at 0 and
        ' gives an empty Subject and Body without throwing.
        Assert.Equal({0L, 0L}, {oReader.AttachmentCount, oReader.RecipientCount})
        oReader.LoadFile(sFile)
        Assert.Equal({"", ""}, {oReader.Subject, oReader.Body})
        Assert.Equal({0L, 0L}, {oReader.AttachmentCount, oReader.RecipientCount})
    End Sub
End Class
