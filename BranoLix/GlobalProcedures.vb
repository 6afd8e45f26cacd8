' Shared state and helpers for finding, starting and signalling the LordaLia program from the
' Office add-ins. LaunchLordaLia looks for a lordalia or wdtst process in the current Windows
' session. If neither is found, it gets the executable path from GetLordaliaLocation, which reads
' the App Paths registry entry and falls back to fixed install folders, and then starts it.
' GetLordaliaWDRegistryKey gives the dialogs a writable per-user settings key. TryToPostMessage
' retries a window message for about five seconds. The user messages insert gsBranding wherever
' the product name appears.
Imports System.IO
Imports Microsoft.Win32

Module GlobalProcedures
    Public gsOutlookAddinVersion As String
    ''' <summary>
    ''' Product name shown to the user; message boxes and dialog captions use it in place of
    ''' LordaLia.
    ''' </summary>
    Public gsBranding As String
    Public gsWordAddinVersion As String
    Public gsExcelAddinVersion As String

    Public gnOutlookVersion As Integer
    Public gnWordVersion As Integer
    Public gnExcelVersion As Integer

    Friend colAddresses As Collection
    Friend colUnresolvableAddresses As Collection

    Private Declare Function PostMessage Lib "user32.dll" _
                                Alias "PostMessageA" (ByVal hwnd As Integer, _
                                ByVal wMsg As Integer, _
                                ByVal wParam As Integer, _
                                ByVal lParam As Integer) As Integer


    ''' <summary>
    ''' PostMessage returns nonzero once the message is queued. The loop retries every 200 ms until
    ''' roughly five seconds have passed, about 25 attempts, and exits at the first success.
    ''' DoEvents keeps this process's windows responsive between attempts.
    ''' </summary>
    Public Sub TryToPostMessage(ByVal nHandle As Integer, ByVal nMessage As Integer, ByVal nParm As Integer)
        'this sub will wait 5 seconds and keep trying to post a message
        Dim dtNow As Date
        Dim nReturn As Integer


        dtNow = Now()
        Do While DateDiff(DateInterval.Second, dtNow, Now()) < 5
            ' Reset on each pass so that an attempt which throws counts as a failure instead of
            ' keeping an earlier value.
            nReturn = 0
            Try
                nReturn = PostMessage(nHandle, nMessage, nParm, 0)
            Catch ex As Exception

            End Try
            If nReturn <> 0 Then
                Exit Do
            End If
            System.Threading.Thread.Sleep(200)
            Application.DoEvents()
        Loop

        ' nReturn is still zero here only when every attempt in the window failed.
        If nReturn = 0 Then
            MsgBox("Unable to communicate with " & gsBranding & ". This is not an Error, but you may need to navigate manually to the desired File or Document.")
        End If

    End Sub

    ''' <summary>
    ''' Returns True when lordalia is running in the same Windows session as this process, so
    ''' another user's instance on a shared machine is not counted. With bVerbose, the user is asked
    ''' before the launch and the result is False straight after starting, so the current action
    ''' stops and a later call finds the running process. Without bVerbose, the process list is
    ''' checked once, immediately after Process.Start.
    ''' </summary>
    Public Function LaunchLordaLia(bVerbose As Boolean) As Boolean
        Dim bReturn As Boolean
        Dim bError As Boolean
        Dim nID As Integer
        Dim oProc As System.Diagnostics.Process = Nothing
        Dim oProcs() As System.Diagnostics.Process
        Dim sDT As String
        Dim ex As Exception

        bReturn = False

        ' If the session ID cannot be read, control jumps to the quit label, where bError, now
        ' True, is returned.
        Try
            oProc = System.Diagnostics.Process.GetCurrentProcess
            nID = oProc.SessionId
        Catch ex
            bError = True
            GoTo LaunchLordaLia_quit
        End Try


        oProcs = System.Diagnostics.Process.GetProcessesByName("lordalia")
        For Each oProc In oProcs
            If oProc.SessionId = nID Then bReturn = True
        Next

        If Not bReturn Then
            ' A running wdtst counts only before the launch attempt. After the launch, only
            ' lordalia is checked.
            oProcs = System.Diagnostics.Process.GetProcessesByName("wdtst")
            For Each oProc In oProcs
                If oProc.SessionId = nID Then bReturn = True
            Next
        End If

        If Not bReturn Then
            'try to start LordaLia
            sDT = GetLordaliaLocation()

            ' An empty path means neither the registry nor any fixed folder gave a location.
            If sDT = "" Then
                If bVerbose Then
                    MsgBox("You don't appear to have " & gsBranding & " installed. Please install " & gsBranding & " first.", MsgBoxStyle.Exclamation, gsBranding)
                End If
                Return False
            End If

            If bVerbose Then
                If MsgBox("You need to be logged in to " & gsBranding & " to run this functionality. Do you wish to Login now?", MsgBoxStyle.YesNo, gsBranding) = MsgBoxResult.No Then
                    Return False
                End If
            End If
            Process.Start(sDT)
            If bVerbose Then
                Return False
            End If

            bReturn = False

            ' Re-reads the session and lists lordalia again. Only lordalia counts here; wdtst is
            ' not rechecked.
            oProc = System.Diagnostics.Process.GetCurrentProcess
            nID = oProc.SessionId

            oProcs = System.Diagnostics.Process.GetProcessesByName("lordalia")
            For Each oProc In oProcs
                If oProc.SessionId = nID Then bReturn = True
            Next

            If Not bReturn Then Return False
        End If

        Return True     'we have LordaLia Running

LaunchLordaLia_quit:
        Return bError   'unable to get session IDs

    End Function

    ''' <summary>
    ''' Opens HKCU\Software\Evlavel\LordaLiaWD with write access and creates any missing level. It
    ''' returns Nothing on any failure, so every caller must check for Nothing.
    ''' </summary>
    Public Function GetLordaliaWDRegistryKey() As Microsoft.Win32.RegistryKey
        Dim oSW As RegistryKey
        Dim oHKey As RegistryKey
        Dim oVKey As RegistryKey

        oSW = Nothing
        Try
            ' OpenSubKey returns Nothing for a missing key, so each level is tried first with Open
            ' and then with Create. Any exception during a create ends the call with Nothing.
            oSW = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If oSW Is Nothing Then
            Try
                oSW = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oSW Is Nothing Then Return Nothing

        oHKey = Nothing
        Try
            oHKey = oSW.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If oHKey Is Nothing Then
            Try
                oHKey = oSW.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oHKey Is Nothing Then Return Nothing

        oVKey = Nothing
        Try
            oVKey = oHKey.OpenSubKey("LordaLiaWD", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If oVKey Is Nothing Then
            Try
                oVKey = oHKey.CreateSubKey("LordaLiaWD", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oVKey Is Nothing Then Return Nothing

        ' The parent keys are closed; only the returned key stays open.
        oHKey.Close()
        oSW.Close()
        Return oVKey

    End Function

    ''' <summary>
    ''' Reads the default value of App Paths\LordaLia.exe under HKLM. Any missing key falls back to
    ''' the fixed install folders.
    ''' </summary>
    Public Function GetLordaliaLocation() As String
        ' oReg2 is replaced by each child key in turn: Microsoft, Windows, CurrentVersion, App
        ' Paths, LordaLia.exe. A Nothing result or an exception at any level returns the
        ' fixed-folder search instead.
        Dim oReg1 As RegistryKey = Nothing

        Try
            oReg1 = Registry.LocalMachine.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception

        End Try
        If oReg1 Is Nothing Then
            Return GetLordaliaFixedLocation()
        End If

        Dim oReg2 As RegistryKey

        oReg2 = Nothing
        Try
            oReg2 = oReg1.OpenSubKey("Microsoft", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception

        End Try
        If oReg2 Is Nothing Then
            Return GetLordaliaFixedLocation()
        End If
        Try
            oReg2 = oReg2.OpenSubKey("Windows", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            oReg2 = Nothing
        End Try
        If oReg2 Is Nothing Then
            Return GetLordaliaFixedLocation()
        End If
        Try
            oReg2 = oReg2.OpenSubKey("CurrentVersion", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            oReg2 = Nothing
        End Try
        If oReg2 Is Nothing Then
            Return GetLordaliaFixedLocation()
        End If
        Try
            oReg2 = oReg2.OpenSubKey("App Paths", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            oReg2 = Nothing
        End Try
        If oReg2 Is Nothing Then
            Return GetLordaliaFixedLocation()
        End If
        Try
            oReg2 = oReg2.OpenSubKey("LordaLia.exe", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            oReg2 = Nothing
        End Try
        If oReg2 Is Nothing Then
            Return GetLordaliaFixedLocation()
        End If

        Dim sLordalia As String

        Try
            ' GetValue("") reads the key's default value. If LordaLia.exe exists but has no
            ' default value, the result is Nothing rather than a fixed-folder fallback, and
            ' LaunchLordaLia's = "" test treats that the same as not installed.
            sLordalia = CStr(oReg2.GetValue(""))
        Catch ex As Exception
            Return GetLordaliaFixedLocation()
        End Try

        Return sLordalia


    End Function

    ''' <summary>
    ''' Checks the 64-bit folder, then the x86 folder, then the same two under LordaLia17. The first
    ''' file that exists wins; if none exists the result is "".
    ''' </summary>
    Private Function GetLordaliaFixedLocation() As String
        Dim sFile As String

        'this procedure checks possible locations for running Lordalia
        sFile = "C:\Program Files\LordaLia\LordaLia.exe"
        If File.Exists(sFile) Then Return (sFile)

        sFile = "C:\Program Files (x86)\LordaLia\LordaLia.exe"
        If File.Exists(sFile) Then Return (sFile)

        sFile = "C:\Program Files\LordaLia17\LordaLia.exe"
        If File.Exists(sFile) Then Return (sFile)

        sFile = "C:\Program Files (x86)\LordaLia17\LordaLia.exe"
        If File.Exists(sFile) Then Return (sFile)

        Return ""
    End Function

    ''' <summary>
    ''' Any dtdocs process counts, in any session, unlike the session filter in LaunchLordaLia. An
    ''' error while listing processes gives False.
    ''' </summary>
    Public Function DTDocsRunning() As Boolean
        Dim p() As System.Diagnostics.Process

        Try
            p = System.Diagnostics.Process.GetProcessesByName("dtdocs")
            If p.Length > 0 Then Return True
        Catch ex As Exception
            Return False
        End Try

        Return False
    End Function

End Module
