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
    Private ReadOnly msClientLog As String = Path.Combine(Root, "client.log")
    Private mbClient As Boolean

    Sub New()
        Directory.CreateDirectory(Root)
        Environment.SetEnvironmentVariable("LORDALIA_STORE", StorePath)
    End Sub

    ''' <summary>An empty store with two files; CoName stays the same, the add-ins cache it.</summary>
    Public Sub ResetStore(Optional ByVal sBranding As String = "LordaLia", Optional ByVal sFocus As String = "0")
        If Directory.Exists(StorePath) Then Directory.Delete(StorePath, True)
        Directory.CreateDirectory(StorePath)
        File.WriteAllLines(Path.Combine(StorePath, "settings.txt"), {"CoName=Test Co", "Branding=" & sBranding, "CurrentFile=1", "FocusOnLordalia=" & sFocus})
        File.WriteAllLines(Path.Combine(StorePath, "files.txt"), {"1" & vbTab & "General", "2" & vbTab & "Archive"})
    End Sub

    ''' <summary>The stored documents, one array a line: id, file ids, key, subject, sender, file.</summary>
    Public Function Documents() As String()()
        Dim sFile As String = Path.Combine(StorePath, "documents.txt")
        If Not File.Exists(sFile) Then Return New String()() {}
        Return File.ReadAllLines(sFile).Select(Function(l) l.Split(CChar(vbTab))).ToArray()
    End Function

    Public Sub MoveDocument(ByVal sDocId As String, ByVal sFileId As String)
        Dim sFile As String = Path.Combine(StorePath, "documents.txt")
        File.WriteAllLines(sFile, Documents().Select(Function(d) String.Join(vbTab, If(d(0) = sDocId, {d(0), sFileId}.Concat(d.Skip(2)), d))))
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

    ''' <summary>Starts the client stand-in once, through its start script, and waits for its window.</summary>
    Public Sub StartClient()
        If mbClient AndAlso Process.GetProcessesByName("lordalia").Length > 0 Then Return
        StopClient()
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(sDir, "stubs", "LordaLiaClient", "lordalia.sh"))
            sDir = Path.GetDirectoryName(sDir.TrimEnd("/"c))
        Loop
        Dim sScript As String = Path.Combine(sDir, "stubs", "LordaLiaClient", "bin", "Debug", "lordalia.sh")
        Process.Start(New ProcessStartInfo("/bin/sh", "-c '""" & sScript & """ > """ & msClientLog & """ 2>&1'") With {.UseShellExecute = False}).WaitForExit()
        Dim dtUntil As Date = Now.AddSeconds(20)
        Do Until File.Exists(msClientLog) AndAlso File.ReadAllText(msClientLog).Contains("is running") OrElse Now > dtUntil
            Threading.Thread.Sleep(100)
        Loop
        mbClient = True
    End Sub

    Public Sub StopClient()
        ' The add-in may have started one too; every client stand-in goes, and none is left after.
        Process.Start(New ProcessStartInfo("pkill", "-f lordalia.exe") With {.UseShellExecute = False}).WaitForExit()
        Dim dtUntil As Date = Now.AddSeconds(10)
        Do While Process.GetProcessesByName("lordalia").Length > 0 AndAlso Now < dtUntil
            Threading.Thread.Sleep(100)
        Loop
        mbClient = False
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
            oMail.SentOn = New Date(2024, 3, 4, 5, 6, 7)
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
''' dialog nobody expected is cancelled and recorded, so a test never waits on one.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Private ReadOnly moAnswers As New Queue(Of Action(Of Form))
    Private WithEvents moTimer As New System.Windows.Forms.Timer With {.Interval = 200}
    Private ReadOnly moDone As New HashSet(Of Form)
    Public ReadOnly Seen As New List(Of String)

    Public Sub New(ParamArray aAnswers() As Action(Of Form))
        For Each oAnswer As Action(Of Form) In aAnswers
            moAnswers.Enqueue(oAnswer)
        Next
        moTimer.Start()
    End Sub

    Public ReadOnly Property Unanswered As Integer
        Get
            Return moAnswers.Count
        End Get
    End Property

    Private Sub moTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles moTimer.Tick
        Dim oForm As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Visible AndAlso f.Modal AndAlso Not moDone.Contains(f) AndAlso f.Name <> "fSaveNew")
        If oForm Is Nothing Then Return
        moDone.Add(oForm)
        Dim oText = oForm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Seen.Add(oForm.Text & "|" & If(oText Is Nothing, oForm.Name, CStr(oText.GetValue(oForm))))
        If moAnswers.Count = 0 Then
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

    Public Sub Dispose() Implements IDisposable.Dispose
        moTimer.Stop()
        moTimer.Dispose()
    End Sub
End Class
