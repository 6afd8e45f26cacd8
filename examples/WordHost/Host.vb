' Host example: plays Word for the Word add-in. It opens the document named on the command line (or
' a new one) with the Word stand-in, starts the add-in and its ribbon as Office does and then reads
' commands, one a line (type "help").
Imports Microsoft.Office.Tools.Ribbon
Imports Word = Microsoft.Office.Interop.Word

Module Host

    <STAThread>
    Sub Main(ByVal args() As String)
        Dim oApp As New Word.Application
        If args.Length > 0 Then oApp.Open(args(0)) Else oApp.Add()
        Dim oAddIn As New NWordAddIn2007.ThisAddIn(New Microsoft.Office.Tools.Word.Factory, oApp)
        ' The ribbon objects are fetched before Start, and PerformLoad is called on each only
        ' after Start.
        Dim aRibbons() As RibbonBase = oAddIn.GetRibbonObjects()
        oAddIn.Start()
        For Each oRibbon As RibbonBase In aRibbons
            oRibbon.PerformLoad()
        Next
        Console.WriteLine("Document " & oApp.ActiveDocument.FullName & ". Type help.")

        Dim sLine As String = Console.ReadLine()
        While sLine IsNot Nothing AndAlso sLine.Trim <> "quit"
            ' sArg is everything after the first space of the trimmed line: "edit Hello world"
            ' gives "Hello world", and a line with no space gives "".
            Dim sArg As String = If(sLine.Trim.Contains(" "), sLine.Trim.Substring(sLine.Trim.IndexOf(" ") + 1), "")
            Try
                ' The command is the first space-separated word of the trimmed line.
                Select Case sLine.Trim.Split(" "c)(0)
                    Case "buttons"
                        For Each oButton As RibbonButton In Buttons(aRibbons)
                            Console.WriteLine(oButton.Name & ": """ & oButton.Label & """ - " & oButton.Description & " image " & oButton.Image.Width & "x" & oButton.Image.Height)
                        Next
                    Case "click"
                        ' First throws InvalidOperationException when no button has that name; the
                        ' Catch below prints it and the loop continues.
                        Buttons(aRibbons).First(Function(b) b.Name = sArg).PerformClick()
                    Case "edit"
                        oApp.ActiveDocument.Edit(sArg)
                    Case "open"
                        oApp.Open(sArg)
                    Case "new"
                        oApp.Add()
                    Case Else
                        Console.WriteLine("commands: buttons, click BUTTONNAME, edit TEXT, open FILE, new, quit")
                End Select
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
            sLine = Console.ReadLine()
        End While
        ' Stop runs only after the loop ends, on "quit" or at end of input.
        oAddIn.Stop()
    End Sub

    Private Function Buttons(ByVal aRibbons() As RibbonBase) As IEnumerable(Of RibbonButton)
        ' Ribbons are flattened to tabs, then groups, then the groups' direct items, and only
        ' RibbonButton items are kept, so a button held inside another kind of control is not
        ' listed or clickable.
        Return aRibbons.SelectMany(Function(r) r.Tabs).SelectMany(Function(t) t.Groups).SelectMany(Function(g) g.Items).OfType(Of RibbonButton)()
    End Function
End Module
