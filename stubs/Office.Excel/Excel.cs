// Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): workbooks kept as files.
// Excel is a host program these machines lack; the library example plays it.
using System;
using System.Collections.Generic;
using System.IO;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlFileFormat
    {
        xlCSV = 6,
        xlOpenXMLWorkbook = 51
    }

    public class Application
    {
        private readonly List<Workbook> moWorkbooks = new List<Workbook>();

        /// <summary>
        /// Here Version is a fixed "16.0" that callers may set; in Excel it is read-only and
        /// reports the running version.
        /// </summary>
        public string Version { get; set; } = "16.0";

        public Workbook ActiveWorkbook => moWorkbooks.Count == 0 ? null : moWorkbooks[moWorkbooks.Count - 1];

        // Host acts: open a file, or start a new unsaved workbook.
        public Workbook Open(string sFileName)
        {
            var oWb = new Workbook(Path.GetFullPath(sFileName));
            moWorkbooks.Add(oWb);
            return oWb;
        }

        public Workbook Add()
        {
            var oWb = new Workbook(null) { NewName = "Book" + (moWorkbooks.Count + 1) };
            moWorkbooks.Add(oWb);
            return oWb;
        }
    }

    public class Workbook
    {
        private string msFullName;
        private string msContent;
        internal string NewName;

        internal Workbook(string sFullName)
        {
            msFullName = sFullName;
            msContent = sFullName != null && File.Exists(sFullName) ? File.ReadAllText(sFullName) : "";
            Saved = sFullName != null;
        }

        public string Path => msFullName == null ? "" : System.IO.Path.GetDirectoryName(msFullName);
        public string Name => msFullName == null ? NewName : System.IO.Path.GetFileName(msFullName);
        public string FullName => msFullName ?? NewName;
        public bool Saved { get; set; }

        // Host act: typing into a cell leaves the workbook with unsaved changes.
        public void Edit(string sText)
        {
            msContent += sText;
            Saved = false;
        }

        public void Save()
        {
            if (msFullName == null) throw new InvalidOperationException("The workbook has never been saved; use SaveAs.");
            File.WriteAllText(msFullName, msContent);
            Saved = true;
        }

        public void SaveAs(object Filename, object FileFormat = null)
        {
            string sName = Convert.ToString(Filename);
            // With no extension, only xlCSV gives .csv; any other or absent FileFormat gives
            // .xlsx, where Excel picks the extension that matches the format.
            if (System.IO.Path.GetExtension(sName) == "")
                sName += FileFormat != null && Convert.ToInt32(FileFormat) == (int)XlFileFormat.xlCSV ? ".csv" : ".xlsx";
            msFullName = System.IO.Path.GetFullPath(sName);
            Save();
        }
    }
}
