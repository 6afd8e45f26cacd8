Imports Microsoft.Office.Tools.Ribbon
Imports Word = Microsoft.Office.Interop.Word

''' <summary>The Word add-in's jobs, through ThisAddIn and the ribbon's buttons as Word runs them.</summary>
<Collection("Client")>
Public Class WordTests
    ''' <summary>
    ''' The field is not Shared, so each test gets its own Word application, and StartAddIn starts a
    ''' new add-in on it.
    ''' </summary>
    Private ReadOnly moApp As New Word.Application
    Private moRibbon As NWordAddIn2007.LordaLiaRibbon

    Public Sub New()
        ResetStore()
        QuietSettings()
        ' The registry brand is reset here because RibbonTakesTheBrandOnceItHasLoaded clears it.
        Settings("Branding", "LordaLia")
        StartClient()
    End Sub

    Private Sub StartAddIn()
        Dim oAddIn As New NWordAddIn2007.ThisAddIn(New Microsoft.Office.Tools.Word.Factory, moApp)
        ' The ribbon object is taken before Start, and PerformLoad runs only after Start, so the
        ' labels update when the ribbon loads.
        moRibbon = CType(oAddIn.GetRibbonObjects().Single(), NWordAddIn2007.LordaLiaRibbon)
        oAddIn.Start()
        moRibbon.PerformLoad()
    End Sub

    Private Function Press(ByVal oButton As RibbonButton, ParamArray aAnswers() As Action(Of Form)) As Dialogs
        Dim oDialogs As New Dialogs(aAnswers)
        oButton.PerformClick()
        oDialogs.Done()
        Return oDialogs
    End Function

    Private Function SavedDocument(ByVal sName As String) As Word.Document
        ' Each document lies in its own folder under Root, so equal names never clash, and it
        ' starts with the text "saved text".
        Dim sFile As String = Path.Combine(Root, Guid.NewGuid.ToString("N"), sName)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllText(sFile, "saved text")
        Return moApp.Open(sFile)
    End Function

    <Fact>
    Public Sub RibbonTakesTheBrandOnceItHasLoaded()
        ResetStore("CalveTra")
        ' With the registry brand empty, the labels must take CalveTra from the store.
        Settings("Branding", "")
        moApp.Add()
        StartAddIn()
        Assert.Equal({"Save to CalveTra", "About CalveTra", "CalveTra"}, {moRibbon.btnAddToLordalia.Label, moRibbon.btnAbout.Label, moRibbon.grpLordaLia.Label})
    End Sub

    <Fact>
    Public Sub SaveFilesTheDocumentAndPostsAsTheStoreSays()
        Dim nLines As Integer = ClientLines().Length
        SavedDocument("Report.docx")
        StartAddIn()
        Press(moRibbon.btnAddToLordalia)
        Assert.Equal({"1", "1", "Report.docx"}, Documents().Single().Take(3).ToArray())
        Assert.True(ClientSaid(nLines, "4098: document 1 filed - ""Report.docx"""))
        ' The store's own focus setting wins over the registry's.
        ResetStore(sFocus:="1")
        Settings("FocusLordaLiaAfterFiling", 0)
        Press(moRibbon.btnAddToLordalia)
        Assert.True(ClientSaid(nLines, "4097: open document 1"))
    End Sub

    <Fact>
    Public Sub UnsavedChangesAreSavedKeptOrCancelled()
        Dim oDoc As Word.Document = SavedDocument("Letter.docx")
        StartAddIn()
        ' The added text leaves unsaved changes: Cancel files nothing, No files the copy on disk,
        ' and Yes saves first and files "saved text more" as document 2.
        oDoc.Edit(" more")
        Press(moRibbon.btnAddToLordalia, Dialogs.Reply(MsgBoxResult.Cancel))
        Assert.Empty(Documents())
        Press(moRibbon.btnAddToLordalia, Dialogs.Reply(MsgBoxResult.No))
        Assert.Equal("saved text", File.ReadAllText(Path.Combine(StorePath, "docs", "1", "Letter.docx")))
        ' A copy left in the same second by the last press is replaced by the document as saved now.
        Press(moRibbon.btnAddToLordalia, Dialogs.Reply(MsgBoxResult.Yes))
        Assert.True(oDoc.Saved)
        Assert.Equal("saved text more", File.ReadAllText(Path.Combine(StorePath, "docs", "2", "Letter.docx")))
    End Sub

    <Fact>
    Public Sub NeverSavedDocumentAnsweredNoCannotBeSaved()
        moApp.Add()
        StartAddIn()
        ' On a document never saved, No leads to a "Cannot save" box, the second dialog seen,
        ' answered OK.
        Dim oDialogs As Dialogs = Press(moRibbon.btnAddToLordalia, Dialogs.Reply(MsgBoxResult.No), Dialogs.Reply(MsgBoxResult.Ok))
        Assert.EndsWith("|Cannot save", oDialogs.Seen(1))
        Assert.Empty(Documents())
        Press(moRibbon.btnAddToLordalia, Dialogs.Reply(MsgBoxResult.Yes))
        Assert.EndsWith("X.docx", Documents().Single()(2))
    End Sub

    <Fact>
    Public Sub AboutHidesTheOutlookOptions()
        moApp.Add()
        StartAddIn()
        ' It starts as True, so the assert fails if the answer never ran.
        Dim bOutlookShown As Boolean = True
        Press(moRibbon.btnAbout, Sub(f)
                                     bOutlookShown = f.Controls.Find("GroupOutlook", True)(0).Visible
                                     CType(f.Controls.Find("btnOk", True)(0), Button).PerformClick()
                                 End Sub)
        Assert.False(bOutlookShown)
    End Sub
End Class
