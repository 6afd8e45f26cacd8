Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>The library calls made from outside: LordaLiaExcel and MsgReader.</summary>
Public Class LibraryTests

    Public Sub New()
        ResetStore()
        QuietSettings()
        StartClient()
    End Sub

    <Fact>
    Public Sub ExcelFilesASavedWorkbookButNotAnUnsavedOneAnsweredNo()
        Dim oApp As New Excel.Application
        Dim oExcel As New BranoLix.LordaLiaExcel("1.0", oApp)
        oApp.Add()
        Dim oDialogs As New Dialogs(Dialogs.Reply(MsgBoxResult.No), Dialogs.Reply(MsgBoxResult.Ok))
        oExcel.SaveToLordaLia()
        oDialogs.Dispose()
        Assert.EndsWith("|Cannot save to LordaLia", oDialogs.Seen(1))
        Dim sFile As String = Path.Combine(Root, Guid.NewGuid.ToString("N") & ".xlsx")
        File.WriteAllText(sFile, "cells")
        oApp.Open(sFile)
        oExcel.SaveToLordaLia()
        Assert.Equal(Path.GetFileName(sFile), Documents().Single()(2))
    End Sub

    <Fact>
    Public Sub LoadFileReadsTheMailAndBuildsHtmlFromRtfWithTheHeader()
        Dim oReader As New MsgReader.MsgReader With {.TempGuid = Guid.NewGuid.ToString("N"), .IncludeHeader = True}
        ' The reader takes Windows paths (it cuts the file name at the last "\"); MONO_IOMAP maps them.
        oReader.LoadFile(MakeMsg("Rtf mail", "alice@example.com", "Alice", "Plain", "{\rtf1\ansi Hello {\b bold} world\par}", Nothing, {"a:b?.txt"}).Replace("/", "\"))
        Assert.Equal({"Rtf mail", "Alice", "alice@example.com"}, {oReader.Subject, oReader.Sender, oReader.SenderAddress})
        Assert.Equal({"To", "To Person", "to@example.com", "CC", "cc@example.com"},
                     {oReader.RecipientType(0), oReader.RecipientName(0), oReader.RecipientEmail(0), oReader.RecipientType(1), oReader.RecipientEmail(1)})
        Assert.EndsWith("_a_b_.txt", oReader.AttachmentFile(0))
        Assert.Contains("bold", oReader.HTMLBody)
        Assert.Contains("<!-- field: Sender -->", oReader.HTMLBody)
        oReader.ClearTempFiles()
    End Sub

    <Fact>
    Public Sub WordHtmlBodyIsDroppedUnlessAllowed()
        Dim sHtml As String = "<html xmlns:w=""urn:schemas-microsoft-com:office:word""><body>word html</body></html>"
        Dim sFile As String = MakeMsg("Word mail", "alice@example.com", "Alice", "plain words", Nothing, sHtml).Replace("/", "\")
        Dim oReader As New MsgReader.MsgReader With {.TempGuid = Guid.NewGuid.ToString("N")}
        oReader.LoadFile(sFile)
        Assert.DoesNotContain("word html", oReader.HTMLBody)
        Assert.Contains("plain words", oReader.HTMLBody)
        oReader.AllowWordHTML = True
        oReader.LoadFile(sFile)
        Assert.Contains("word html", oReader.HTMLBody)
    End Sub

    <Fact>
    Public Sub AFileThatIsNotAMailGivesAnEmptySubjectAndBody()
        Dim sFile As String = Path.Combine(Root, "not-a-mail.msg")
        File.WriteAllText(sFile, "just text")
        Dim oReader As New MsgReader.MsgReader
        oReader.LoadFile(sFile)
        Assert.Equal({"", ""}, {oReader.Subject, oReader.Body})
    End Sub
End Class
