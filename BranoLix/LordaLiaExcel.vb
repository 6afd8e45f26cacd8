Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices

''' <summary>
''' Files the active Excel workbook into the document window found by GetLordaLiaWindow, and then
''' posts it a message to open or sign out the filed document.
''' </summary>
Public Class LordaLiaExcel

    Private moDTSling As WL.DTSling = Nothing
    Private msCoName As String

    ''' <summary>
    ''' Private window messages posted to the document window, with the document id as wParam; 4098
    ''' is &amp;H1002.
    ''' </summary>
    Const WM_FILE_OPEN As Integer = 4097 'decimal for &H1001
    Const WM_FILE_SIGNOUT As Integer = 4098

    Private moA As Microsoft.Office.Interop.Excel.Application
    Private Declare Function PostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageW" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Private Declare Function FindWindow Lib "user32.dll" Alias "FindWindowA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpClassName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpWindowName As String) As IntPtr
    Private Declare Auto Function FindWindowEx Lib "user32.dll" (ByVal lpParentWindow As IntPtr, ByVal lpNextChild As IntPtr, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpClassName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpWindowName As String) As IntPtr
    Private Declare Auto Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef hPid As IntPtr) As Integer


    Public Function Branding() As String
        Return gsBranding
    End Function

    Public Sub About()
        Dim fAboutDialog As fAbout = Nothing
        If String.IsNullOrEmpty(gsExcelAddinVersion) Then gsExcelAddinVersion = "unknown"
        Try
            fAboutDialog = New fAbout(gsExcelAddinVersion, "Excel")
        Catch ex As Exception
            MsgBox("error creating fAbout, " & ex.ToString & ": " & ex.Message)
        End Try
        If fAboutDialog IsNot Nothing Then fAboutDialog.ShowDialog()
    End Sub

    Public Sub SaveToLordaLia()
        ' The DTSling is made on the first save and kept until CloseAddin. msCoName is set here
        ' and is part of the window titles that GetLordaLiaWindow searches for.
        If moDTSling Is Nothing Then
            moDTSling = New WL.DTSling
            msCoName = moDTSling.CoName()
        End If

        Dim lhWnd As Integer
        Dim bFocus As Boolean = True
        Dim bLogSaveTo As Boolean
        ' The subfolder name is the date then the time, so it is 14 digits in the form
        ' yyyyMMddhhmmss.
        Dim d As DateTime = DateTime.Today
        Dim sDateSub As String = d.ToString("yyyyMMdd")
        d = DateTime.Now
        Dim sTimeSub As String = d.ToString("hhmmss")
        Dim sSaveToFolder As String
        Dim sWorkbookName As String
        Dim sPath As String
        Dim nDocID As Integer
        Dim bWorkbookSaved As Boolean
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook
        Dim lResponse As Integer
        Dim reg As Microsoft.Win32.RegistryKey

        ' Without the registry key, logging and focusing after filing both stay off.
        reg = GetLordaliaWDRegistryKey()
        If reg Is Nothing Then
            bLogSaveTo = False
            bFocus = False
        Else
            ' Keeps the registry value and gsBranding in step with the branding the DTSling
            ' reports.
            If moDTSling.Branding() <> gsBranding Then
                reg.SetValue("Branding", moDTSling.Branding())
                gsBranding = moDTSling.Branding()
            End If

            lResponse = reg.GetValue("FocusLordaLiaAfterFiling", 0)
            If lResponse = 1 Then
                bFocus = True
            Else
                bFocus = False
            End If

            lResponse = reg.GetValue("LogSaveTo", 0)
            If lResponse = 1 Then
                bLogSaveTo = True
            Else
                bLogSaveTo = False
            End If
            reg.Close()
        End If

        ' Nothing is filed unless a matching window exists in this session.
        lhWnd = GetLordaLiaWindow()
        If lhWnd = 0 Then
            Return
        End If

        moDTSling.SetDTWindow(lhWnd)
        moDTSling.LogSaveTo(bLogSaveTo)
        moDTSling.UseDTDocs(False)

        'Conditions to meet: 
        '1.  Must have a saved workbook.  There may be unsaved changes,
        '    and if so, a message will need to appear asking the filer
        '    if they want to save.

        sSaveToFolder = System.IO.Path.GetTempPath & "WDDTSave"
        ' If the temp folder can't be made, the save stops without a message.
        Try
            If Not System.IO.Directory.Exists(sSaveToFolder) Then
                System.IO.Directory.CreateDirectory(sSaveToFolder)
            End If
        Catch ex As Exception
            Return
        End Try

        Try
            oWb = moA.ActiveWorkbook
        Catch ex As Exception
            Return
        End Try
        ' With no workbook open there is nothing to file.
        If oWb Is Nothing Then Return
        sPath = oWb.Path
        ' A workbook that was never saved has an empty Path, so it counts as unsaved whatever
        ' Saved says.
        If String.IsNullOrEmpty(sPath) Then sPath = ""
        If sPath = "" Then
            bWorkbookSaved = False
        Else
            bWorkbookSaved = oWb.Saved
        End If
        If bWorkbookSaved = False Then
            lResponse = MsgBox("Save workbook before saving its latest changes in " & gsBranding & "?", MsgBoxStyle.YesNoCancel, "Document has not been saved")
            Select Case lResponse
                Case MsgBoxResult.Yes
                    If sPath = "" Then
                        ' With no file on disk yet, the workbook is saved into the temp folder
                        ' under a timestamp name so there is a file to copy.
                        oWb.SaveAs(sSaveToFolder & "\" & sDateSub & sTimeSub & "X", Excel.XlFileFormat.xlOpenXMLWorkbook)
                    Else
                        oWb.Save()
                    End If
                    ' Read again because SaveAs has just given the workbook a path.
                    sPath = oWb.Path

                ' With No, a workbook that already has a file is filed as last saved on disk,
                ' without the unsaved changes.
                Case MsgBoxResult.No
                    If sPath = "" Then
                        MsgBox("Cannot save to " & gsBranding)
                        Return
                    End If

                ' Cancel, or closing the box, stops the save.
                Case Else
                    'Do nothing.
                    Return
            End Select
        Else
            'if saved, there are no unsaved changes.
        End If
        'if saved, just let the selected workbook remain.
        'Check to see if we need to save a copy to the appropriate working directory.

        If Not System.IO.Directory.Exists(sSaveToFolder & "\" & sDateSub & sTimeSub) Then
            System.IO.Directory.CreateDirectory(sSaveToFolder & "\" & sDateSub & sTimeSub)
        End If
        '
        'Now copy the doc to that folder
        Try
            ' A copy left by an earlier save in the same second is overwritten. A failed copy is
            ' ignored, and the check below then files the workbook's own file instead.
            System.IO.File.Copy(oWb.FullName, sSaveToFolder & "\" & sDateSub & sTimeSub & "\" & oWb.Name, True)
        Catch ex As Exception

        End Try
        If Not System.IO.File.Exists(sSaveToFolder & "\" & sDateSub & sTimeSub & "\" & oWb.Name) Then
            sPath = oWb.FullName

        Else
            sPath = sSaveToFolder & "\" & sDateSub & sTimeSub & "\" & oWb.Name
        End If

        If String.IsNullOrEmpty(sPath) Then sPath = ""
        '
        'sPath is looking good.  So, adding the document is possible.  
        If System.IO.File.Exists(sPath) Then

            moDTSling.ClearMessages()
            moDTSling.AddDocFile(sPath)
            moDTSling.FromApplication("Excel")
            If moDTSling.DoDTSling(False, 0) Then
                ' The window is found again after DoDTSling, since the earlier handle may no
                ' longer be valid.
                lhWnd = GetLordaLiaWindow()
                If lhWnd = 0 Then
                    Return
                End If
                moDTSling.SetDTWindow(lhWnd)
                bFocus = moDTSling.GetFocusOnLordalia()
                ' Val gives 0 for a missing or non-numeric id, and then no message is posted.
                nDocID = Val(moDTSling.GetFDOCID(1))
                If nDocID <> 0 Then
                    If lhWnd <> 0 Then
                        ' The DTSling's focus setting picks between opening and signing out the
                        ' document.
                        If bFocus Then
                            TryToPostMessage(lhWnd, WM_FILE_OPEN, nDocID)
                        Else
                            TryToPostMessage(lhWnd, WM_FILE_SIGNOUT, nDocID)
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    Public Sub New(ByVal sAddinVersion As String, ByVal oA As Microsoft.Office.Interop.Excel.Application)
        Dim reg As Microsoft.Win32.RegistryKey

        moA = oA
        gsExcelAddinVersion = sAddinVersion
        ' The major version is the text before the first dot, so "16.0" gives 16.
        gnExcelVersion = Val(oA.Version.Substring(0, oA.Version.IndexOf(".")))

        reg = GetLordaliaWDRegistryKey()
        ' If no branding is stored, or there is no registry key, one is taken from a new DTSling
        ' and saved. Any failure leaves it empty.
        gsBranding = If(reg Is Nothing, "", reg.GetValue("Branding", ""))
        If gsBranding = "" Then
            Try
                Dim oDTSling As WL.DTSling
                oDTSling = New WL.DTSling
                gsBranding = oDTSling.Branding()
                If reg IsNot Nothing Then reg.SetValue("Branding", gsBranding)
                oDTSling = Nothing
            Catch ex As Exception
            End Try
        End If

        ' A missing key, or a missing or zero AutoStart value, means nothing is launched when the
        ' add-in starts.
        If reg Is Nothing OrElse reg.GetValue("AutoStart", 0) = 0 Then Return

        LaunchLordaLia(False)

    End Sub

    ''' <summary>
    ''' Returns the first window titled with either name plus msCoName that belongs to a process in
    ''' the same Windows session as Excel, or 0 if there is none.
    ''' </summary>
    Public Function GetLordaLiaWindow() As Integer
        Dim lhWnd As Integer
        Dim lhWndAfter As IntPtr
        Dim lProcessId As IntPtr
        Dim lRes As Integer
        Dim ex As System.Exception
        Dim oThisProcess As System.Diagnostics.Process
        Dim otProcess As System.Diagnostics.Process


        If LaunchLordaLia(True) = False Then Return 0

        Try
            oThisProcess = Process.GetCurrentProcess()
            lhWnd = FindWindowEx(IntPtr.Zero, IntPtr.Zero, Nothing, "LordaLia Office Control - " & msCoName)
            If lhWnd = 0 Then
                lhWnd = FindWindowEx(IntPtr.Zero, IntPtr.Zero, Nothing, "OmniBroker Docs - " & msCoName)
            End If
        Catch ex
            Return 0
        End Try

        While lhWnd <> 0
            lRes = 0
            Try
                lRes = GetWindowThreadProcessId(lhWnd, lProcessId)
            Catch ex
            End Try

            If lRes <> 0 Then
                ' get the process
                otProcess = Nothing
                Try
                    otProcess = Process.GetProcessById(lProcessId)
                Catch ex
                End Try
                If otProcess IsNot Nothing Then
                    If otProcess.SessionId = oThisProcess.SessionId Then
                        Exit While
                    End If
                End If
            End If

            Try
                lhWndAfter = lhWnd
                ' The search goes on after the last handle, trying the first title and then the
                ' second.
                lhWnd = FindWindowEx(IntPtr.Zero, lhWndAfter, Nothing, "LordaLia Office Control - " & msCoName)
                If lhWnd = 0 Then
                    lhWnd = FindWindowEx(IntPtr.Zero, lhWndAfter, Nothing, "OmniBroker Docs - " & msCoName)
                End If
            Catch ex
                lhWnd = 0
            End Try

        End While

        Return lhWnd

    End Function

    ''' <summary>
    ''' After this, the next save makes a new DTSling.
    ''' </summary>
    Public Sub CloseAddin()
        If moDTSling IsNot Nothing Then
            moDTSling.DisConnect()
            moDTSling = Nothing
        End If
    End Sub

End Class
