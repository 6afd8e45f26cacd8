' One short example for each library call made from outside this repository:
'   excel [WORKBOOK] [--about]       files a workbook (or a new one) through LordaLiaExcel
'   msg FILE [--header] [--noldap]   reads a .msg file with MsgReader
'   copies DOCID                     shows the files a stored document stands in (WL.cListCopyDocs)
Imports Excel = Microsoft.Office.Interop.Excel

Module Examples

    <STAThread>
    Sub Main(ByVal args() As String)
        Dim sCmd As String = If(args.Length > 0, args(0), "")
        ' aRest keeps only the positional arguments after the command and drops every "--" flag,
        ' so "msg --header a.msg" gives aRest = {"a.msg"}; the flags themselves are tested on the
        ' whole args array with Contains, which compares entire elements.
        Dim aRest() As String = args.Skip(1).Where(Function(a) Not a.StartsWith("--")).ToArray()
        Select Case sCmd
            Case "excel"
                Dim oApp As New Excel.Application
                ' The workbook is opened, or a new one is added when none is named, before
                ' LordaLiaExcel is built on oApp.
                If aRest.Length > 0 Then oApp.Open(aRest(0)) Else oApp.Add()
                Dim oExcel As New BranoLix.LordaLiaExcel("1.0", oApp)
                If args.Contains("--about") Then oExcel.About() Else oExcel.SaveToLordaLia()
                oExcel.CloseAddin()
            Case "msg"
                Dim oReader As New MsgReader.MsgReader
                ' The same TempGuid is read back below to find the folder of extracted files,
                ' which is the system temp path combined with this GUID.
                oReader.TempGuid = Guid.NewGuid.ToString
                oReader.IncludeHeader = args.Contains("--header")
                oReader.NoLDAP(args.Contains("--noldap"))
                ' With no file named, aRest is empty and aRest(0) throws IndexOutOfRangeException.
                oReader.LoadFile(aRest(0))
                Console.WriteLine("Subject: " & oReader.Subject)
                Console.WriteLine("Sender: " & oReader.Sender & " <" & oReader.SenderAddress & ">")
                Console.WriteLine("Sent: " & oReader.SentOn)
                ' A count of 0 gives the range 0 To -1, so the loop runs no times.
                For i As Integer = 0 To CInt(oReader.RecipientCount) - 1
                    Console.WriteLine(oReader.RecipientType(i) & ": " & oReader.RecipientName(i) & " <" & oReader.RecipientEmail(i) & ">")
                Next
                For i As Integer = 0 To CInt(oReader.AttachmentCount) - 1
                    Console.WriteLine("Attachment: " & oReader.AttachmentFile(i))
                Next
                Dim sTemp As String = IO.Path.Combine(IO.Path.GetTempPath, oReader.TempGuid)
                ' Only .html files directly in that folder are listed, not those in subfolders.
                For Each sFile As String In IO.Directory.GetFiles(sTemp, "*.html")
                    Console.WriteLine("HTML body: " & sFile)
                Next
                Console.WriteLine("HTML body has " & oReader.HTMLBody.Length & " characters")
                ' ClearTempFiles comes last, after every line that reads the temp folder or the
                ' HTML body.
                oReader.ClearTempFiles()
            Case "copies"
                Dim oCopies As New WL.cListCopyDocs
                ' CInt fails with InvalidCastException when DOCID is not numeric text.
                oCopies.SetDocID(CInt(aRest(0)))
                oCopies.ShowCopyDocs()
            Case Else
                Console.WriteLine("usage: LibraryExamples.exe excel [WORKBOOK] [--about] | msg FILE [--header] [--noldap] | copies DOCID")
        End Select
    End Sub
End Module
