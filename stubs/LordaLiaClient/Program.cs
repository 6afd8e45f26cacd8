// Stand-in for the LordaLia client, a host program these machines lack. Built as lordalia.exe and
// started by lordalia.sh under a copy of Mono named "lordalia", so its process is "lordalia" as the
// add-ins expect. It opens the window "LordaLia Office Control -
// <CoName>" (company name from the LordaLia store) through the user32 stand-in, registers itself
// under HKLM App Paths\LordaLia.exe so the add-ins can start it, and prints every message posted
// to its window with the document's subject and file from the store. It runs until stopped.
using System;
using System.Runtime.InteropServices;
using System.Threading;
using Microsoft.Win32;
using WDAPIVariant.DTSlingWDL;

static class Program
{
    [DllImport("user32.dll", CharSet = CharSet.Ansi)] static extern IntPtr StubCreateWindow(string sTitle);
    [DllImport("user32.dll")] static extern int StubDestroyWindow(IntPtr hWnd);
    [DllImport("user32.dll")] static extern int StubPeekMessage(IntPtr hWnd, out uint nMsg, out IntPtr wParam, out IntPtr lParam);

    static void Main()
    {
        string sExe = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(typeof(Program).Assembly.Location), "lordalia.sh");
        try
        {
            using (RegistryKey oKey = Registry.LocalMachine.CreateSubKey(@"Software\Microsoft\Windows\CurrentVersion\App Paths\LordaLia.exe"))
                oKey.SetValue("", sExe);
        }
        catch (Exception ex)
        {
            Console.WriteLine("Could not register under App Paths: " + ex.Message);
        }

        string sTitle = "LordaLia Office Control - " + Store.Setting("CoName");
        IntPtr hWnd = StubCreateWindow(sTitle);
        Console.CancelKeyPress += (s, e) => StubDestroyWindow(hWnd);
        Console.WriteLine(sTitle + " is running (window " + hWnd + ", store " + Store.Root + ").");

        while (true)
        {
            while (StubPeekMessage(hWnd, out uint nMsg, out IntPtr wParam, out IntPtr lParam) != 0)
                Console.WriteLine(Describe(nMsg, (int)wParam));
            Thread.Sleep(100);
        }
    }

    static string Describe(uint nMsg, int nDocId)
    {
        string sWhat;
        switch (nMsg)
        {
            case 4097: sWhat = "open document " + nDocId; break;
            case 4098: sWhat = "document " + nDocId + " filed"; break;
            case 4101: sWhat = "previous email from document " + nDocId; break;
            case 4102: sWhat = "next email from document " + nDocId; break;
            default: sWhat = "message " + nMsg + " with " + nDocId; break;
        }
        StoredDocument oDoc = Store.Document(nDocId);
        return nMsg + ": " + sWhat + (oDoc == null ? "" : " - \"" + oDoc.Subject + "\" in file " + oDoc.FileId + " " + Store.FileName(oDoc.FileId));
    }
}
