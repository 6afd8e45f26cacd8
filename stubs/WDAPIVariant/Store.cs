// Stand-in for the LordaLia component library (DTSling.WDL) behind the WinDev runtime stand-in: a
// document store in a folder. LORDALIA_STORE names the folder, else ~/.local/share/LordaLia (the
// local application data folder). It holds settings.txt (CoName, Branding, CurrentFile,
// FocusOnLordalia, CheckSender as name=value lines), files.txt (id TAB name), documents.txt (id TAB
// file ids TAB key TAB subject TAB sender TAB stored file name) with each document's stored copies in docs/<id>/, and
// log.txt when filing is logged. A new store gets one file, "General", and the machine's name as
// company name.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace WDAPIVariant.DTSlingWDL
{
    public class StoredDocument
    {
        public int Id;
        public List<int> FileIds = new List<int>();
        public string Key = "";
        public string Subject = "";
        public string Sender = "";
        public string FileName = "";
        public int FileId => FileIds.Count > 0 ? FileIds[0] : 0;
        public string Folder => Path.Combine(Store.Root, "docs", Id.ToString());

        // The stored copy of the file that was filed (a mail's .msg, a document itself).
        public string MainFile => FileName == "" ? null : Path.Combine(Folder, FileName);
    }

    public static class Store
    {
        public static string Root
        {
            get
            {
                string sRoot = Environment.GetEnvironmentVariable("LORDALIA_STORE");
                if (string.IsNullOrEmpty(sRoot)) sRoot = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LordaLia");
                if (!File.Exists(Path.Combine(sRoot, "settings.txt")))
                {
                    Directory.CreateDirectory(sRoot);
                    File.WriteAllLines(Path.Combine(sRoot, "settings.txt"), new[] { "CoName=" + Environment.MachineName, "Branding=LordaLia", "CurrentFile=1", "FocusOnLordalia=1" });
                    if (!File.Exists(Path.Combine(sRoot, "files.txt"))) File.WriteAllLines(Path.Combine(sRoot, "files.txt"), new[] { "1\tGeneral" });
                }
                return sRoot;
            }
        }

        private static string PathOf(string sName) => Path.Combine(Root, sName);

        private static IEnumerable<string[]> Rows(string sName) =>
            File.Exists(PathOf(sName)) ? File.ReadAllLines(PathOf(sName)).Where(l => l.Trim() != "").Select(l => l.Split('\t')) : new string[0][];

        public static string Setting(string sName, string sDefault = "")
        {
            string[] a = File.ReadAllLines(PathOf("settings.txt")).Select(l => l.Split(new[] { '=' }, 2)).FirstOrDefault(x => x.Length == 2 && x[0].Trim() == sName);
            return a == null ? sDefault : a[1].Trim();
        }

        public static void SetSetting(string sName, string sValue)
        {
            var oLines = File.ReadAllLines(PathOf("settings.txt")).Where(l => l.Split('=')[0].Trim() != sName).ToList();
            oLines.Add(sName + "=" + sValue);
            File.WriteAllLines(PathOf("settings.txt"), oLines);
        }

        public static Dictionary<int, string> Files() => Rows("files.txt").ToDictionary(a => int.Parse(a[0]), a => a.Length > 1 ? a[1] : "");

        public static string FileName(int nFileId) => Files().TryGetValue(nFileId, out string s) ? s : "";

        public static List<StoredDocument> Documents() =>
            Rows("documents.txt").Select(a => new StoredDocument
            {
                Id = int.Parse(a[0]),
                FileIds = a[1].Split(',').Where(s => s != "").Select(int.Parse).ToList(),
                Key = a.Length > 2 ? a[2] : "",
                Subject = a.Length > 3 ? a[3] : "",
                Sender = a.Length > 4 ? a[4] : "",
                FileName = a.Length > 5 ? a[5] : ""
            }).ToList();

        public static StoredDocument Document(int nId) => Documents().FirstOrDefault(d => d.Id == nId);

        public static void Save(List<StoredDocument> colDocs) =>
            File.WriteAllLines(PathOf("documents.txt"), colDocs.Select(d => string.Join("\t", d.Id.ToString(), string.Join(",", d.FileIds), Clean(d.Key), Clean(d.Subject), Clean(d.Sender), d.FileName)));

        public static void Log(string sLine) => File.AppendAllText(PathOf("log.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "\t" + sLine + Environment.NewLine);

        private static string Clean(string s) => (s ?? "").Replace('\t', ' ').Replace('\r', ' ').Replace('\n', ' ');
    }
}
