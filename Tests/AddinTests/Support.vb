Imports System.Diagnostics
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a LordaLia store and a user32 window folder of their own, the LordaLia
''' client stand-in (started as a user starts it), the add-ins' registry settings, and mails made
''' with MsgKit.
''' </summary>
Module TestEnv
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "AddinTests" & Guid.NewGuid.ToString("N"))
    Public ReadOnly StorePath As String = Path.Combine(Root, "store")
    Private ReadOnly msWindows As String = Path.Combine(Root, "user32")
    Private ReadOnly msClientLog As String = Path.Combine(Root, "client.log")
    Private mnClient As Integer

    Sub New()
        Directory.CreateDirectory(Root)
        Environment.SetEnvironmentVariable("LORDALIA_STORE", StorePath)
        Environment.SetEnvironmentVariable("USER32_STUB_DIR", msWindows)
    End Sub

    ''' <summary>
    ''' An empty store with two files; CoName stays the same, the add-ins cache it. The client may
    ''' still be reading the store for the last test's messages, so the files it reads are replaced
    ''' whole, never deleted: a store it finds missing it makes anew with other settings, and a file
    ''' gone between its look and its read stops it.
    ''' </summary>
    Public Sub ResetStore(Optional ByVal sBranding As String = "LordaLia", Optional ByVal sFocus As String = "0")
        Directory.CreateDirectory(StorePath)
        For Each sDir As String In Directory.GetDirectories(StorePath)
            Directory.Delete(sDir, True)
        Next
        File.Delete(Path.Combine(StorePath, "log.txt"))
        WriteOver("settings.txt", {"CoName=Test Co", "Branding=" & sBranding, "CurrentFile=1", "FocusOnLordalia=" & sFocus})
        WriteOver("files.txt", {"1" & vbTab & "General", "2" & vbTab & "Archive"})
        WriteOver("documents.txt", {})
    End Sub

    Public Sub WriteOver(ByVal sName As String, ByVal colLines As IEnumerable(Of String))
        Dim sFile As String = Path.Combine(StorePath, sName)
        File.WriteAllLines(sFile & ".new", colLines)
        If File.Exists(sFile) Then File.Replace(sFile & ".new", sFile, Nothing) Else File.Move(sFile & ".new", sFile)
    End Sub

    ''' <summary>The stored documents, one array a line: id, file ids, key, subject, sender, file.</summary>
    Public Function Documents() As String()()
        Dim sFile As String = Path.Combine(StorePath, "documents.txt")
        If Not File.Exists(sFile) Then Return New String()() {}
        Return File.ReadAllLines(sFile).Select(Function(l) l.Split(CChar(vbTab))).ToArray()
    End Function

    Public Sub MoveDocument(ByVal sDocId As String, ByVal sFileId As String)
        WriteOver("documents.txt", Documents().Select(Function(d) String.Join(vbTab, If(d(0) = sDocId, {d(0), sFileId}.Concat(d.Skip(2)), d))))
    End Sub

    Public Sub Settings(ParamArray aPairs() As Object)
        Dim oKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Evlavel\LordaLiaWD")
        For i As Integer = 0 To aPairs.Length - 1 Step 2
            oKey.SetValue(CStr(aPairs(i)), aPairs(i + 1))
        Next
    End Sub

    ''' <summary>Settings under which a job asks nothing: no question, no trawl options, no auto filing.</summary>
    Public Sub QuietSettings()
        Settings("DoNotAsk", 1, "DeleteDefault", 0, "DoNotAskTrawl", 1, "TrawlInputTolerance", 1, "TrawlAlwaysFullMailbox", 0,
                 "AutoSaveSent", 0, "FocusLordaLiaAfterFiling", 0, "AutoStart", 0, "LogSaveTo", 0)
    End Sub

    Public Function Setting(ByVal sName As String) As Object
        Return Registry.CurrentUser.CreateSubKey("Software\Evlavel\LordaLiaWD").GetValue(sName)
    End Function

    ''' <summary>
    ''' Starts the client stand-in through its start script, as a user starts it, unless the one it
    ''' started still runs, and waits until its window is registered in this run's user32 folder.
    ''' </summary>
    Public Sub StartClient()
        If mnClient <> 0 AndAlso ClientWindow() = mnClient Then Return
        StopClient()
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(sDir, "stubs", "LordaLiaClient", "lordalia.sh"))
            sDir = Path.GetDirectoryName(sDir.TrimEnd("/"c))
        Loop
        Dim sScript As String = Path.Combine(sDir, "stubs", "LordaLiaClient", "bin", "Debug", "lordalia.sh")
        Process.Start(New ProcessStartInfo("/bin/sh", "-c '""" & sScript & """ > """ & msClientLog & """ 2>&1'") With {.UseShellExecute = False}).WaitForExit()
        mnClient = WaitForClient()
    End Sub

    ''' <summary>The process id of the running owner of a client window in this run's user32 folder; 0 for none.</summary>
    Private Function ClientWindow() As Integer
        If Not Directory.Exists(msWindows) Then Return 0
        For Each sWindow As String In Directory.GetFiles(msWindows, "*.win")
            Dim nPid As Integer = CInt(Path.GetFileNameWithoutExtension(sWindow))
            If Directory.Exists("/proc/" & nPid) AndAlso File.ReadAllText(sWindow).Contains("LordaLia Office Control - Test Co") Then Return nPid
        Next
        Return 0
    End Function

    ''' <summary>Waits until a client has registered its window in this run's user32 folder; fails the test if none does.</summary>
    Public Function WaitForClient() As Integer
        Dim dtUntil As Date = Now.AddSeconds(60)
        Do While ClientWindow() = 0
            If Now > dtUntil Then Assert.Fail("No LordaLia client registered its window in " & msWindows & " within 60 s. " & msClientLog & ": " & File.ReadAllText(msClientLog))
            Threading.Thread.Sleep(100)
        Loop
        Return ClientWindow()
    End Function

    ''' <summary>
    ''' Stops, by process id, this run's clients alone: those whose environment holds this run's
    ''' store (the one StartClient started, and any the add-in started). Their windows go with them.
    ''' </summary>
    Public Sub StopClient()
        For Each sProc As String In Directory.GetDirectories("/proc")
            Try
                If Not File.ReadAllText(sProc & "/cmdline").Contains("lordalia.exe") OrElse
                   Not File.ReadAllText(sProc & "/environ").Split(ChrW(0)).Contains("LORDALIA_STORE=" & StorePath) Then Continue For
                Process.GetProcessById(CInt(Path.GetFileName(sProc))).Kill()
            Catch ex As Exception
                ' Not a process, ended meanwhile, or another user's, which cannot be read.
                Continue For
            End Try
            ' Until it is reaped it is still listed by name, and the add-in would take it as running.
            Dim dtUntil As Date = Now.AddSeconds(60)
            Do While Directory.Exists(sProc)
                If Now > dtUntil Then Assert.Fail("The client stopped as " & sProc & " is still listed after 60 s.")
                Threading.Thread.Sleep(100)
            Loop
            File.Delete(Path.Combine(msWindows, Path.GetFileName(sProc) & ".win"))
        Next
        mnClient = 0
    End Sub

    ''' <summary>Waits for the client to print a line holding sText after the lines it had printed before.</summary>
    Public Function ClientSaid(ByVal nAfter As Integer, ByVal sText As String) As Boolean
        Dim dtUntil As Date = Now.AddSeconds(10)
        Do
            If ClientLines().Skip(nAfter).Any(Function(l) l.Contains(sText)) Then Return True
            Threading.Thread.Sleep(100)
        Loop Until Now > dtUntil
        Return False
    End Function

    Public Function ClientLines() As String()
        Using oReader As New StreamReader(New FileStream(msClientLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return oReader.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    ''' <summary>Writes a received mail as a .msg file with MsgKit.</summary>
    Public Function MakeMsg(ByVal sSubject As String, ByVal sSenderAddress As String, ByVal sSenderName As String,
                            Optional ByVal sBodyText As String = "Body text", Optional ByVal sBodyRtf As String = Nothing,
                            Optional ByVal sBodyHtml As String = Nothing, Optional ByVal aAttachments() As String = Nothing) As String
        Dim sFile As String = Path.Combine(Root, Guid.NewGuid.ToString("N") & ".msg")
        Using oMail As New MsgKit.Email(New MsgKit.Sender(sSenderAddress, sSenderName), sSubject)
            oMail.Recipients.AddTo("to@example.com", "To Person")
            oMail.Recipients.AddCc("cc@example.com", "Cc Person")
            oMail.BodyText = sBodyText
            If sBodyRtf IsNot Nothing Then oMail.BodyRtf = sBodyRtf
            If sBodyHtml IsNot Nothing Then oMail.BodyHtml = sBodyHtml
            oMail.SentOn = New Date(2024, 3, 4, 17, 6, 7)
            For Each sAtt As String In If(aAttachments, New String() {})
                oMail.Attachments.Add(New MemoryStream(Text.Encoding.UTF8.GetBytes("text of " & sAtt)), sAtt)
            Next
            oMail.Save(sFile)
        End Using
        Return sFile
    End Function
End Module

''' <summary>
''' Answers the dialogs a job opens, in order, from a timer that ticks inside their modal loops. A
''' dialog nobody expected is cancelled, so a test never waits on one, and Done fails the test with it.
''' </summary>
Public Class Dialogs
    Private ReadOnly moAnswers As New Queue(Of Action(Of Form))
    Private WithEvents moTimer As New System.Windows.Forms.Timer With {.Interval = 200}
    Private ReadOnly moDone As New HashSet(Of Form)
    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly moUnexpected As New List(Of String)

    Public Sub New(ParamArray aAnswers() As Action(Of Form))
        For Each oAnswer As Action(Of Form) In aAnswers
            moAnswers.Enqueue(oAnswer)
        Next
        moTimer.Start()
    End Sub

    Private Sub moTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles moTimer.Tick
        Dim oForm As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Visible AndAlso f.Modal AndAlso Not moDone.Contains(f) AndAlso f.Name <> "fSaveNew")
        If oForm Is Nothing Then Return
        moDone.Add(oForm)
        Dim oText = oForm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Seen.Add(oForm.Text & "|" & If(oText Is Nothing, oForm.Name, CStr(oText.GetValue(oForm))))
        If moAnswers.Count = 0 Then
            moUnexpected.Add(Seen.Last())
            oForm.DialogResult = DialogResult.Cancel
        Else
            moAnswers.Dequeue()(oForm)
        End If
    End Sub

    ''' <summary>Answers a message box.</summary>
    Public Shared Function Reply(ByVal nAnswer As MsgBoxResult) As Action(Of Form)
        Return Sub(f) f.DialogResult = CType(nAnswer, DialogResult)
    End Function

    ''' <summary>Fills in a dialog of the project's own (check boxes and text boxes by name), then clicks a button.</summary>
    Public Shared Function Click(ByVal sButton As String, ParamArray aValues() As Object) As Action(Of Form)
        Return Sub(f)
                   For i As Integer = 0 To aValues.Length - 1 Step 2
                       Dim oControl As Control = f.Controls.Find(CStr(aValues(i)), True)(0)
                       If TypeOf oControl Is CheckBox Then CType(oControl, CheckBox).Checked = CBool(aValues(i + 1)) Else oControl.Text = CStr(aValues(i + 1))
                   Next
                   CType(f.Controls.Find(sButton, True)(0), Button).PerformClick()
               End Sub
    End Function

    ''' <summary>Stops answering; fails the test if a dialog nobody expected came or an expected one did not.</summary>
    Public Sub Done()
        moTimer.Stop()
        moTimer.Dispose()
        Assert.True(moUnexpected.Count = 0, "A dialog nobody expected came: " & String.Join(" / ", moUnexpected))
        Assert.True(moAnswers.Count = 0, moAnswers.Count & " expected dialog(s) did not come; seen: " & String.Join(" / ", Seen))
    End Sub
End Class

''' <summary>Puts every test class in one collection, so the client this run started stops once the last test has run.</summary>
<CollectionDefinition("Client")>
Public Class ClientCollection
    Implements ICollectionFixture(Of ClientCollection.Stopper)

    Public Class Stopper
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
            StopClient()
        End Sub
    End Class
End Class
