// The classes of the LordaLia component library stand-in, called by name through CClasseWDL: filing
// (DTSling), checking what is filed (DTTrawl), picking stored documents to attach (cAddAttachments)
// and listing the files a document stands in (cListCopyDocs). All of it works on the store.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace WDAPIVariant.DTSlingWDL
{
    public class DTSling
    {
        private class Queued
        {
            public List<string> Files = new List<string>();
            public string Key = "", Subject = "", Sender = "", Recipients = "", Body = "";
            public List<KeyValuePair<string, string>> Attachments = new List<KeyValuePair<string, string>>();
        }

        private readonly List<Queued> moQueue = new List<Queued>();
        private readonly List<int> moDocIds = new List<int>();
        private bool? mbFocus;
        private bool mbLog;
        private int mnFileId;
        private string msApplication = "Outlook";

        public string CoName() => Store.Setting("CoName");
        public string Branding() => Store.Setting("Branding", "LordaLia");
        public int Window { get; private set; }
        public void SetDTWindow(int nWindow) => Window = nWindow;
        public void LogSaveTo(bool bLog) => mbLog = bLog;
        public void UseDTDocs(bool bUse) { }
        public void FromApplication(string sApplication) => msApplication = sApplication;
        public void SetCheckSender(bool bCheck) => Store.SetSetting("CheckSender", bCheck ? "1" : "0");
        public void SetFocusOnLordalia(bool bFocus) => mbFocus = bFocus;
        public bool GetFocusOnLordalia() => mbFocus ?? Store.Setting("FocusOnLordalia", "1") == "1";
        public bool Cancelled() => false;
        public void DisConnect() { }

        public void ClearMessages()
        {
            moQueue.Clear();
            moDocIds.Clear();
        }

        public bool AddDocFile(string sPath)
        {
            if (!File.Exists(sPath)) return false;
            moQueue.Add(new Queued { Files = { sPath }, Key = Path.GetFileName(sPath), Subject = Path.GetFileName(sPath) });
            return true;
        }

        public bool AddMsgFile(string sMsg, string sHtml, string sSender, string sRecipients, string sKey, string sSubject, string sBody)
        {
            if (!File.Exists(sMsg)) return false;
            var oItem = new Queued { Key = sKey, Subject = sSubject, Sender = sSender, Recipients = sRecipients, Body = sBody };
            oItem.Files.Add(sMsg);
            if (File.Exists(sHtml)) oItem.Files.Add(sHtml);
            moQueue.Add(oItem);
            return true;
        }

        public bool AddAttachment(string sName, string sText)
        {
            if (moQueue.Count == 0) return false;
            moQueue[moQueue.Count - 1].Attachments.Add(new KeyValuePair<string, string>(sName, sText));
            return true;
        }

        // Files the queue into the current file, or into the file of document nPreselected, and
        // gives each item a new document id.
        public bool DoDTSling(bool bSentItems, int nPreselected)
        {
            moDocIds.Clear();
            if (moQueue.Count == 0) return false;
            StoredDocument oLinked = nPreselected != 0 ? Store.Document(nPreselected) : null;
            mnFileId = oLinked?.FileId ?? int.Parse(Store.Setting("CurrentFile", "0"));
            if (!Store.Files().ContainsKey(mnFileId)) return false;
            List<StoredDocument> colDocs = Store.Documents();
            foreach (Queued oItem in moQueue)
            {
                var oDoc = new StoredDocument { Id = colDocs.Count == 0 ? 1 : colDocs.Max(d => d.Id) + 1, FileIds = { mnFileId }, Key = oItem.Key, Subject = oItem.Subject, Sender = oItem.Sender, FileName = Path.GetFileName(oItem.Files[0]) };
                Directory.CreateDirectory(oDoc.Folder);
                foreach (string sFile in oItem.Files) File.Copy(sFile, Path.Combine(oDoc.Folder, Path.GetFileName(sFile)), true);
                if (oItem.Body != "" || oItem.Recipients != "") File.WriteAllText(Path.Combine(oDoc.Folder, "body.txt"), oItem.Recipients + Environment.NewLine + oItem.Body);
                foreach (var oAtt in oItem.Attachments) File.WriteAllText(Path.Combine(oDoc.Folder, oAtt.Key + ".txt"), oAtt.Value);
                colDocs.Add(oDoc);
                moDocIds.Add(oDoc.Id);
                if (mbLog) Store.Log(msApplication + "\t" + oDoc.Id + "\t" + Store.FileName(mnFileId) + "\t" + oDoc.Subject);
            }
            Store.Save(colDocs);
            return true;
        }

        public int GetFDOCID(int nItem) => nItem >= 1 && nItem <= moDocIds.Count ? moDocIds[nItem - 1] : 0;
        public int GetFid() => moDocIds.Count > 0 ? mnFileId : 0;
        public string GetFil() => moDocIds.Count > 0 ? Store.FileName(mnFileId) : "";
    }

    public class DTTrawl
    {
        private readonly List<string[]> moMessages = new List<string[]>();
        private readonly Dictionary<int, int> moSteps = new Dictionary<int, int>();
        private int mnFoundInFile;

        public bool DTTrawlInit() => Directory.Exists(Store.Root);
        public void ClearMessages() => moMessages.Clear();
        public void SetStep(int nStep, int nCount, bool bSilent, bool bNoInput) => moSteps[nStep] = nCount;
        public void SetStepValue(int nStep, int nValue) { }
        public void AddMsg(string sEntryId, string sDescription, string sKey) => moMessages.Add(new[] { sEntryId, sDescription, sKey });
        public int MSGCount() => moMessages.Count;
        public string GetMSG(int nItem) => moMessages[nItem - 1][0];

        private StoredDocument Found(int nItem) =>
            nItem < 1 || nItem > moMessages.Count ? null : Store.Documents().FirstOrDefault(d => d.Key == moMessages[nItem - 1][2]);

        public int GetFDOCID(int nItem) => Found(nItem)?.Id ?? 0;
        public int GetFID(int nItem) => Found(nItem)?.FileId ?? 0;
        public string GetFIL(int nItem) => Store.FileName(Found(nItem)?.FileId ?? 0);

        // Whether the document stands in that file; where it stands is kept for GetFoundInFile.
        public bool DocInFile(int nDocId, int nFileId)
        {
            StoredDocument oDoc = Store.Document(nDocId);
            mnFoundInFile = oDoc?.FileId ?? 0;
            return oDoc != null && oDoc.FileIds.Contains(nFileId);
        }

        public int GetFoundInFile() => mnFoundInFile;
        public string GetFoundInFileName() => Store.FileName(mnFoundInFile);
        public void Done() => moSteps.Clear();
        public void DisConnect() { }
    }

    public class cAddAttachments
    {
        private readonly List<string[]> moPicked = new List<string[]>();

        // Lets the user tick stored documents; each one picked is copied out under its own name.
        public void SelectAttachments()
        {
            moPicked.Clear();
            List<StoredDocument> colDocs = Store.Documents().Where(d => d.MainFile != null).ToList();
            using (var oForm = new Form { Name = "fSelectAttachments", Text = Store.Setting("Branding", "LordaLia") + " - Add Attachments", Width = 480, Height = 360 })
            {
                var oList = new CheckedListBox { Name = "lstDocuments", Dock = DockStyle.Fill, CheckOnClick = true };
                foreach (StoredDocument oDoc in colDocs) oList.Items.Add(oDoc.Id + "  " + oDoc.Subject + "  (" + Store.FileName(oDoc.FileId) + ")");
                var oOk = new Button { Name = "btnOK", Text = "OK", Dock = DockStyle.Bottom, DialogResult = DialogResult.OK };
                oForm.Controls.Add(oList);
                oForm.Controls.Add(oOk);
                oForm.AcceptButton = oOk;
                if (oForm.ShowDialog() != DialogResult.OK) return;
                string sDir = Path.Combine(Path.GetTempPath(), "LordaLiaAttach" + Guid.NewGuid().ToString("N"));
                foreach (int i in oList.CheckedIndices)
                {
                    string sSource = colDocs[i].MainFile;
                    Directory.CreateDirectory(Path.Combine(sDir, colDocs[i].Id.ToString()));
                    string sCopy = Path.Combine(sDir, colDocs[i].Id.ToString(), Path.GetFileName(sSource));
                    File.Copy(sSource, sCopy);
                    moPicked.Add(new[] { sCopy, Path.GetFileName(sSource) });
                }
            }
        }

        public int AttachmentCount() => moPicked.Count;
        public string AttachmentFile(int nItem) => moPicked[nItem - 1][0];
        public string AttachmentName(int nItem) => moPicked[nItem - 1][1];
        public void DisConnect() => moPicked.Clear();
    }

    public class cListCopyDocs
    {
        private int mnDocId;

        public void SetDocID(int nValue) => mnDocId = nValue;

        public void ShowCopyDocs()
        {
            StoredDocument oDoc = Store.Document(mnDocId);
            string sText = oDoc == null ? "Document " + mnDocId + " is not in " + Store.Setting("Branding", "LordaLia") + "."
                : "Document " + mnDocId + " (" + oDoc.Subject + ") stands in:" + Environment.NewLine + string.Join(Environment.NewLine, oDoc.FileIds.Select(f => f + "  " + Store.FileName(f)));
            Console.WriteLine(sText);
            MessageBox.Show(sText, "Copies of document " + mnDocId);
        }
    }
}
