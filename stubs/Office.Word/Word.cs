// Stand-in for Word's object model (Microsoft.Office.Interop.Word): documents kept as files.
// Word is a host program these machines lack; the Word host example plays it.
using System;
using System.Collections.Generic;
using System.IO;

namespace Microsoft.Office.Interop.Word
{
    public enum WdSaveFormat
    {
        wdFormatDocument = 0,
        wdFormatText = 2,
        wdFormatDocumentDefault = 16
    }

    public class Application
    {
        private readonly List<Document> moDocuments = new List<Document>();

        public string Version { get; set; } = "16.0";

        // Word throws when no document is open, and so does this.
        public Document ActiveDocument
        {
            get
            {
                if (moDocuments.Count == 0) throw new InvalidOperationException("This command is not available because no document is open.");
                return moDocuments[moDocuments.Count - 1];
            }
        }

        // Host acts: open a file, or start a new unsaved document.
        public Document Open(string sFileName)
        {
            var oDoc = new Document(Path.GetFullPath(sFileName));
            moDocuments.Add(oDoc);
            return oDoc;
        }

        public Document Add()
        {
            var oDoc = new Document(null) { NewName = "Document" + (moDocuments.Count + 1) };
            moDocuments.Add(oDoc);
            return oDoc;
        }
    }

    public class Document
    {
        private string msFullName;
        private string msText;
        internal string NewName;

        internal Document(string sFullName)
        {
            msFullName = sFullName;
            msText = sFullName != null && File.Exists(sFullName) ? File.ReadAllText(sFullName) : "";
            Saved = sFullName != null;
        }

        public string Path => msFullName == null ? "" : System.IO.Path.GetDirectoryName(msFullName);
        public string Name => msFullName == null ? NewName : System.IO.Path.GetFileName(msFullName);
        public string FullName => msFullName ?? NewName;
        public bool Saved { get; set; }
        public string Text => msText;

        // Host act: typing into the document leaves it with unsaved changes.
        public void Edit(string sText)
        {
            msText += sText;
            Saved = false;
        }

        public void Save()
        {
            if (msFullName == null) throw new InvalidOperationException("The document has never been saved; use SaveAs.");
            File.WriteAllText(msFullName, msText);
            Saved = true;
        }

        public void SaveAs(object FileName, object FileFormat = null)
        {
            string sName = Convert.ToString(FileName);
            if (System.IO.Path.GetExtension(sName) == "")
                sName += FileFormat != null && Convert.ToInt32(FileFormat) == (int)WdSaveFormat.wdFormatText ? ".txt" : ".docx";
            msFullName = System.IO.Path.GetFullPath(sName);
            Save();
        }
    }
}
