// Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook). Outlook is a host program
// these machines lack, so this is a mailbox kept in a folder: each subfolder is a mail folder
// (Inbox, Sent Items, Deleted Items, Drafts), each .msg file in it a mail item, read with the
// MsgReader package and written with MsgKit. What a .msg cannot hold (user properties, the
// conversation index, the creation time) is kept beside it in "<name>.msg.props". There is no
// Exchange here, so every address entry is an SMTP one. The host examples do the user's acts:
// select, open, write, reply and send.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Storage = MsgReader.Outlook.Storage;

namespace Microsoft.Office.Interop.Outlook
{
    public enum OlUserPropertyType { olOutlookInternal = 0, olText = 1, olNumber = 3, olDateTime = 5, olYesNo = 6, olInteger = 20 }
    public enum OlSaveAsType { olMSG = 3 }
    public enum OlInspectorClose { olSave = 0, olDiscard = 1, olPromptForSave = 2 }
    public enum OlDownloadState { olHeaderOnly = 0, olFullItem = 1 }
    public enum OlAddressEntryUserType { olExchangeUserAddressEntry = 0, olExchangeDistributionListAddressEntry = 1, olExchangeRemoteUserAddressEntry = 5, olSmtpAddressEntry = 30 }
    public enum OlDefaultFolders { olFolderDeletedItems = 3, olFolderSentMail = 5, olFolderInbox = 6, olFolderDrafts = 16 }
    public enum OlPane { olOutlookBar = 1, olFolderList = 2, olPreview = 3, olNavigationPane = 4 }
    public enum OlItemType { olMailItem = 0 }
    public enum OlMailRecipientType { olOriginator = 0, olTo = 1, olCC = 2, olBCC = 3 }

    public delegate void ApplicationEvents_11_ItemSendEventHandler(object Item, ref bool Cancel);
    public delegate void ItemsEvents_ItemAddEventHandler(object Item);
    public delegate void ExplorerEvents_10_SelectionChangeEventHandler();

    public class Application
    {
        private static readonly Dictionary<OlDefaultFolders, string> mcolDefaultNames = new Dictionary<OlDefaultFolders, string>
        {
            { OlDefaultFolders.olFolderInbox, "Inbox" }, { OlDefaultFolders.olFolderSentMail, "Sent Items" },
            { OlDefaultFolders.olFolderDeletedItems, "Deleted Items" }, { OlDefaultFolders.olFolderDrafts, "Drafts" }
        };
        private readonly Dictionary<string, MAPIFolder> moFolders = new Dictionary<string, MAPIFolder>(StringComparer.OrdinalIgnoreCase);
        internal readonly List<Inspector> moInspectors = new List<Inspector>();
        private readonly NameSpace moSession;
        private readonly Explorer moExplorer;

        public event ApplicationEvents_11_ItemSendEventHandler ItemSend;

        // sMailbox is the mailbox folder; account.txt in it ("Name <address>") names the user who
        // sends from it, else the login name is used.
        public Application(string sMailbox)
        {
            MailboxPath = Path.GetFullPath(sMailbox);
            foreach (string sName in mcolDefaultNames.Values) Directory.CreateDirectory(Path.Combine(MailboxPath, sName));
            string sAccount = Path.Combine(MailboxPath, "account.txt");
            string sUser = File.Exists(sAccount) ? File.ReadAllText(sAccount).Trim() : "";
            int nLt = sUser.IndexOf('<');
            UserName = nLt > 0 ? sUser.Substring(0, nLt).Trim() : Environment.UserName;
            UserAddress = nLt > 0 ? sUser.Substring(nLt + 1).TrimEnd('>').Trim() : Environment.UserName + "@" + Environment.MachineName;
            moSession = new NameSpace(this);
            moExplorer = new Explorer(GetFolder("Inbox"));
        }

        public string MailboxPath { get; }
        public string UserName { get; }
        public string UserAddress { get; }
        public string Version { get; set; } = "16.0.0.0";
        public NameSpace Session => moSession;
        public NameSpace GetNamespace(string Type) => moSession;
        public Explorer ActiveExplorer() => moExplorer;
        public Inspector ActiveInspector() => moInspectors.LastOrDefault();
        public IEnumerable<Inspector> Inspectors => moInspectors.ToList();

        // The window in front: the open mail, else the explorer (which has no CurrentItem).
        public object ActiveWindow() => (object)ActiveInspector() ?? moExplorer;

        public MAPIFolder GetFolder(string sName)
        {
            if (!moFolders.TryGetValue(sName, out MAPIFolder oFolder))
            {
                string sDir = Path.Combine(MailboxPath, sName);
                if (!Directory.Exists(sDir)) throw new System.Runtime.InteropServices.COMException("The folder \"" + sName + "\" does not exist.");
                oFolder = new MAPIFolder(this, sDir);
                moFolders[sName] = oFolder;
            }
            return oFolder;
        }

        internal MAPIFolder GetDefaultFolder(OlDefaultFolders nFolder) => GetFolder(mcolDefaultNames[nFolder]);

        internal IEnumerable<MAPIFolder> AllFolders() =>
            Directory.GetDirectories(MailboxPath).Select(d => GetFolder(Path.GetFileName(d)));

        public MailItem CreateItem(OlItemType ItemType) => new MailItem(this, GetDefaultFolder(OlDefaultFolders.olFolderDrafts));

        // Sending: ItemSend may cancel; otherwise the mail is stored in Sent Items as sent, its
        // draft and its window go, and Sent Items raises ItemAdd with the stored item.
        internal void SendItem(MailItem oMail)
        {
            bool bCancel = false;
            ItemSend?.Invoke(oMail, ref bCancel);
            if (bCancel) return;
            oMail.Close(OlInspectorClose.olDiscard);
            if (oMail.FilePath != null) oMail.Parent.RemoveFile(oMail);
            oMail.MarkSent();
            GetDefaultFolder(OlDefaultFolders.olFolderSentMail).StoreNew(oMail);
        }
    }

    public class NameSpace
    {
        private readonly Application moApp;
        internal NameSpace(Application oApp) { moApp = oApp; }

        public MAPIFolder GetDefaultFolder(OlDefaultFolders FolderType) => moApp.GetDefaultFolder(FolderType);
        public Recipient CreateRecipient(string RecipientName) => new Recipient(moApp, RecipientName, null, OlMailRecipientType.olTo);

        // The ids handed out by PropertyAccessor: the entry's name and address, hex-encoded.
        public AddressEntry GetAddressEntryFromID(string ID)
        {
            // Outlook's entry IDs are opaque MAPI identifiers. Here an ID must be the hex text
            // that BinaryToString makes of GetProperty's bytes, the name and address joined by a
            // zero char. Non-hex text throws in Convert.ToByte.
            byte[] aBytes = Enumerable.Range(0, ID.Length / 2).Select(i => Convert.ToByte(ID.Substring(i * 2, 2), 16)).ToArray();
            string[] aParts = Encoding.UTF8.GetString(aBytes).Split('\0');
            return new AddressEntry(aParts[0], aParts.Length > 1 ? aParts[1] : "");
        }

        // Every name and address the mailbox's mails hold, for resolving a recipient by name.
        internal IEnumerable<AddressEntry> KnownAddresses() =>
            moApp.AllFolders().SelectMany(f => f.Items.Cast<MailItem>())
                .SelectMany(m => new[] { m.Sender }.Concat(m.Recipients.Cast<Recipient>().Select(r => r.AddressEntry)))
                .Where(a => a != null);
    }

    public class MAPIFolder
    {
        private readonly Application moApp;
        private Items moItems;
        private UserDefinedProperties moFields;

        internal MAPIFolder(Application oApp, string sDir)
        {
            moApp = oApp;
            Dir = sDir;
        }

        internal string Dir { get; }
        public string Name => Path.GetFileName(Dir);
        public string FolderPath => "\\\\" + Path.GetFileName(moApp.MailboxPath) + "\\" + Name;
        public Folders Folders => new Folders(Directory.GetDirectories(Dir).Select(d => moApp.GetFolder(Path.Combine(Name, Path.GetFileName(d)))));
        public UserDefinedProperties UserDefinedProperties => moFields ?? (moFields = new UserDefinedProperties(Path.Combine(Dir, ".fields")));

        public Items Items
        {
            get
            {
                if (moItems == null)
                {
                    moItems = new Items();
                    foreach (string sFile in Directory.GetFiles(Dir, "*.msg").OrderBy(f => f, StringComparer.Ordinal))
                        moItems.List.Add(new MailItem(moApp, this, sFile));
                }
                return moItems;
            }
        }

        internal void RemoveFile(MailItem oMail)
        {
            Items.List.Remove(oMail);
            File.Delete(oMail.FilePath);
            if (File.Exists(oMail.FilePath + ".props")) File.Delete(oMail.FilePath + ".props");
        }

        // Writes the mail into this folder under a new name and raises ItemAdd with the stored item.
        internal MailItem StoreNew(MailItem oMail)
        {
            string sBase = DateTime.Now.ToString("yyyyMMddHHmmssfff") + "-" + new string((oMail.Subject ?? "").Where(c => char.IsLetterOrDigit(c) || c == ' ').Take(40).ToArray()).Trim();
            string sFile = Path.Combine(Dir, sBase + ".msg");
            for (int i = 2; File.Exists(sFile); i++) sFile = Path.Combine(Dir, sBase + "-" + i + ".msg");
            oMail.WriteMsg(sFile);
            oMail.WriteProps(sFile + ".props");
            var oStored = new MailItem(moApp, this, sFile);
            Items.List.Add(oStored);
            Items.RaiseItemAdd(oStored);
            return oStored;
        }

        // Host act: a mail arrives in this folder (a .msg file from elsewhere).
        public MailItem Receive(string sMsgFile)
        {
            string sFile = Path.Combine(Dir, DateTime.Now.ToString("yyyyMMddHHmmssfff") + "-" + Path.GetFileName(sMsgFile));
            File.Copy(sMsgFile, sFile);
            var oStored = new MailItem(moApp, this, sFile);
            Items.List.Add(oStored);
            Items.RaiseItemAdd(oStored);
            return oStored;
        }

        internal MailItem Adopt(MailItem oMail, string sFile)
        {
            var oStored = new MailItem(moApp, this, sFile);
            Items.List.Add(oStored);
            return oStored;
        }
    }

    public class Folders : IEnumerable
    {
        private readonly List<MAPIFolder> moList;
        internal Folders(IEnumerable<MAPIFolder> oList) { moList = oList.ToList(); }
        public int Count => moList.Count;
        public MAPIFolder this[object Index] => Index is string s ? moList.First(f => f.Name == s) : moList[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => moList.GetEnumerator();
    }

    public class Items : IEnumerable
    {
        internal readonly List<object> List = new List<object>();
        public event ItemsEvents_ItemAddEventHandler ItemAdd;
        public int Count => List.Count;
        public object this[object Index] => List[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => List.ToList().GetEnumerator();
        internal void RaiseItemAdd(object oItem) => ItemAdd?.Invoke(oItem);
    }

    public class UserDefinedProperties : IEnumerable
    {
        private readonly string msFile;
        private readonly List<UserDefinedProperty> moList = new List<UserDefinedProperty>();

        internal UserDefinedProperties(string sFile)
        {
            msFile = sFile;
            if (File.Exists(sFile))
                foreach (string[] a in File.ReadAllLines(sFile).Select(l => l.Split('\t')).Where(a => a.Length == 2))
                    moList.Add(new UserDefinedProperty(this, a[0], (OlUserPropertyType)int.Parse(a[1])));
        }

        public int Count => moList.Count;
        public UserDefinedProperty this[object Index] => Find(Convert.ToString(Index));
        public IEnumerator GetEnumerator() => moList.GetEnumerator();

        // Outlook answers Nothing for a field the folder does not have.
        public UserDefinedProperty Find(string sName) => moList.FirstOrDefault(p => p.Name == sName);

        public UserDefinedProperty Add(string Name, OlUserPropertyType Type, object DisplayFormat = null, object Formula = null)
        {
            UserDefinedProperty oProp = Find(Name);
            if (oProp != null) return oProp;
            oProp = new UserDefinedProperty(this, Name, Type);
            moList.Add(oProp);
            Write();
            return oProp;
        }

        internal void Remove(UserDefinedProperty oProp)
        {
            moList.Remove(oProp);
            Write();
        }

        private void Write() => File.WriteAllLines(msFile, moList.Select(p => p.Name + "\t" + (int)p.Type));
    }

    public class UserDefinedProperty
    {
        private readonly UserDefinedProperties moOwner;
        internal UserDefinedProperty(UserDefinedProperties oOwner, string sName, OlUserPropertyType nType) { moOwner = oOwner; Name = sName; Type = nType; }
        public string Name { get; }
        public OlUserPropertyType Type { get; }
        public void Delete() => moOwner.Remove(this);
    }

    public class Explorer
    {
        private MAPIFolder moFolder;
        private readonly HashSet<OlPane> moHiddenPanes = new HashSet<OlPane>();

        public event ExplorerEvents_10_SelectionChangeEventHandler SelectionChange;

        internal Explorer(MAPIFolder oFolder) { moFolder = oFolder; }

        public Selection Selection { get; private set; } = new Selection(new object[0]);

        public MAPIFolder CurrentFolder
        {
            get => moFolder;
            set { moFolder = value; Select(); }
        }

        public bool IsPaneVisible(OlPane Pane) => !moHiddenPanes.Contains(Pane);

        public void ShowPane(OlPane Pane, bool Visible)
        {
            if (Visible) moHiddenPanes.Remove(Pane); else moHiddenPanes.Add(Pane);
        }

        // Host act: the user selects items of the current folder.
        public void Select(params object[] aItems)
        {
            Selection = new Selection(aItems);
            SelectionChange?.Invoke();
        }
    }

    public class Selection : IEnumerable
    {
        private readonly List<object> moList;
        internal Selection(IEnumerable<object> oItems) { moList = oItems.ToList(); }
        public int Count => moList.Count;
        public object this[object Index] => moList[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => moList.GetEnumerator();
    }

    public class Inspector
    {
        internal Inspector(object oItem) { CurrentItem = oItem; }
        public object CurrentItem { get; }
    }

    public class AddressEntry
    {
        internal AddressEntry(string sName, string sAddress) { Name = sName; Address = sAddress; }
        public string Name { get; }
        public string Address { get; }
        public OlAddressEntryUserType AddressEntryUserType => OlAddressEntryUserType.olSmtpAddressEntry;
        public ExchangeUser GetExchangeUser() => null;
        // A distribution list's members; a single SMTP address has none.
        public object Members => null;
    }

    public class ExchangeUser
    {
        public string PrimarySmtpAddress { get; internal set; }
    }

    public class Recipient
    {
        private readonly Application moApp;

        internal Recipient(Application oApp, string sName, string sAddress, OlMailRecipientType nType)
        {
            moApp = oApp;
            Name = sName;
            // A name containing "@" becomes its own address, so such a recipient is resolved as
            // soon as it is made, including through CreateRecipient. Outlook leaves a new
            // recipient unresolved until Resolve is called.
            Address = sAddress ?? (sName.Contains("@") ? sName : null);
            Type = (int)nType;
        }

        public string Name { get; }
        public string Address { get; private set; }
        public int Type { get; set; }
        public bool Resolved => Address != null;
        public AddressEntry AddressEntry => Address == null ? null : new AddressEntry(Name, Address);

        // Resolves the name against the names and addresses the mailbox holds.
        public bool Resolve()
        {
            if (Address == null)
                Address = moApp.Session.KnownAddresses().FirstOrDefault(a => string.Equals(a.Name, Name, StringComparison.OrdinalIgnoreCase) && a.Address.Contains("@"))?.Address;
            return Resolved;
        }
    }

    public class Recipients : IEnumerable
    {
        private readonly Application moApp;
        internal readonly List<Recipient> List = new List<Recipient>();
        internal MailItem Owner;
        internal Recipients(Application oApp) { moApp = oApp; }
        public int Count => List.Count;
        public Recipient this[object Index] => List[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => List.GetEnumerator();

        public Recipient Add(string Name)
        {
            var oRecip = new Recipient(moApp, Name, null, OlMailRecipientType.olTo);
            // Add resolves the new recipient at once against the mailbox's known addresses.
            // Outlook's Recipients.Add leaves it unresolved until Resolve or ResolveAll is called.
            oRecip.Resolve();
            List.Add(oRecip);
            if (Owner != null) Owner.Dirty = true;
            return oRecip;
        }

        internal void Add(string sName, string sAddress, OlMailRecipientType nType) => List.Add(new Recipient(moApp, sName, sAddress, nType));
    }

    public class Attachment
    {
        internal byte[] Data;
        internal string ContentId;
        internal bool IsInline;

        internal Attachment(string sFileName, byte[] aData) { FileName = sFileName; DisplayName = sFileName; Data = aData; }
        public string FileName { get; }
        public string DisplayName { get; set; }
        public void SaveAsFile(string Path) => File.WriteAllBytes(Path, Data);
    }

    public class Attachments : IEnumerable
    {
        internal readonly List<Attachment> List = new List<Attachment>();
        internal MailItem Owner;
        public int Count => List.Count;
        public Attachment this[object Index] => List[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => List.GetEnumerator();

        public Attachment Add(object Source, object Type = null, object Position = null, object DisplayName = null)
        {
            string sPath = Convert.ToString(Source);
            // Type and Position are ignored, and the file's bytes are read and copied now. Outlook
            // honours both arguments, for example placing the attachment at Position in the body.
            var oAtt = new Attachment(System.IO.Path.GetFileName(sPath), File.ReadAllBytes(sPath));
            if (DisplayName != null && !(DisplayName is System.Reflection.Missing)) oAtt.DisplayName = Convert.ToString(DisplayName);
            List.Add(oAtt);
            if (Owner != null) Owner.Dirty = true;
            return oAtt;
        }
    }

    public class UserProperty
    {
        private object moValue;
        private readonly UserProperties moOwner;

        internal UserProperty(UserProperties oOwner, string sName, OlUserPropertyType nType)
        {
            moOwner = oOwner;
            Name = sName;
            Type = nType;
            moValue = Convert(nType, "");
        }

        public string Name { get; }
        public OlUserPropertyType Type { get; }

        // Outlook keeps a property's value in the property's own type: a number put into a text
        // property comes back as text.
        public object Value
        {
            get => moValue;
            set => moValue = Convert(Type, value);
        }

        public void Delete() => moOwner.List.Remove(this);

        internal static object Convert(OlUserPropertyType nType, object oValue)
        {
            switch (nType)
            {
                case OlUserPropertyType.olText: return System.Convert.ToString(oValue, CultureInfo.InvariantCulture) ?? "";
                case OlUserPropertyType.olNumber: return oValue is string s1 && s1 == "" ? 0.0 : System.Convert.ToDouble(oValue, CultureInfo.InvariantCulture);
                case OlUserPropertyType.olInteger: return oValue is string s2 && s2 == "" ? 0 : System.Convert.ToInt32(oValue, CultureInfo.InvariantCulture);
                case OlUserPropertyType.olYesNo: return oValue is string s3 && s3 == "" ? false : System.Convert.ToBoolean(oValue, CultureInfo.InvariantCulture);
                // olDateTime and olOutlookInternal keep the value exactly as given, and for a new
                // property that is an empty string. Outlook stores a date property as a date.
                default: return oValue;
            }
        }
    }

    public class UserProperties : IEnumerable
    {
        internal readonly List<UserProperty> List = new List<UserProperty>();
        internal MailItem Owner;
        public int Count => List.Count;
        public IEnumerator GetEnumerator() => List.GetEnumerator();

        // Outlook answers Nothing for a name the item does not have.
        public UserProperty this[object Index] => Index is string s ? List.FirstOrDefault(p => p.Name == s) : List[System.Convert.ToInt32(Index) - 1];

        // Like Outlook, the property is also added to the folder's fields unless told not to.
        public UserProperty Add(string Name, OlUserPropertyType Type, object AddToFolderFields = null, object DisplayFormat = null)
        {
            UserProperty oProp = this[Name];
            if (oProp != null && oProp.Type == Type) return oProp;
            if (oProp != null) List.Remove(oProp);
            oProp = new UserProperty(this, Name, Type);
            List.Add(oProp);
            if (Owner != null && (AddToFolderFields == null || AddToFolderFields is System.Reflection.Missing || System.Convert.ToBoolean(AddToFolderFields)))
                Owner.Parent.UserDefinedProperties.Add(Name, Type);
            return oProp;
        }
    }

    public class PropertyAccessor
    {
        private const string PR_SENT_REPRESENTING_ENTRYID = "http://schemas.microsoft.com/mapi/proptag/0x00410102";
        private readonly MailItem moItem;
        internal PropertyAccessor(MailItem oItem) { moItem = oItem; }

        public object GetProperty(string SchemaName)
        {
            // Only PR_SENT_REPRESENTING_ENTRYID, on an item with a sender address, is answered
            // here. Every other schema name throws, whereas Outlook reads any property the item
            // holds.
            if (SchemaName != PR_SENT_REPRESENTING_ENTRYID || string.IsNullOrEmpty(moItem.SenderEmailAddress))
                throw new System.Runtime.InteropServices.COMException("The property \"" + SchemaName + "\" is unknown or cannot be found.");
            return Encoding.UTF8.GetBytes(moItem.SenderName + "\0" + moItem.SenderEmailAddress);
        }

        public string BinaryToString(object Value) => string.Concat(((byte[])Value).Select(b => b.ToString("X2")));
    }

    public class MailItem
    {
        private readonly Application moApp;
        private string msSubject;
        internal bool Dirty;
        internal string RtfBody;

        // A new mail, written by the user.
        internal MailItem(Application oApp, MAPIFolder oDrafts)
        {
            moApp = oApp;
            Parent = oDrafts;
            Init();
            SenderName = oApp.UserName;
            SenderEmailAddress = oApp.UserAddress;
            CreationTime = DateTime.Now;
            ConversationIndex = NewConversationIndex();
            Dirty = true;
        }

        // A mail stored in a folder.
        internal MailItem(Application oApp, MAPIFolder oFolder, string sFile)
        {
            moApp = oApp;
            Parent = oFolder;
            FilePath = sFile;
            Init();
            using (var oMsg = new Storage.Message(sFile))
            {
                msSubject = oMsg.Subject ?? "";
                Body = oMsg.BodyText ?? "";
                HTMLBody = oMsg.BodyHtml ?? "";
                RtfBody = oMsg.BodyRtf;
                SenderName = oMsg.Sender?.DisplayName ?? "";
                SenderEmailAddress = oMsg.Sender?.Email ?? "";
                if (oMsg.SentOn.HasValue) SentOnValue = oMsg.SentOn.Value.LocalDateTime;
                CreationTime = (oMsg.CreationTime ?? File.GetCreationTime(sFile)).DateTime;
                ConversationIndex = string.IsNullOrEmpty(oMsg.ConversationIndex) ? NewConversationIndex() : oMsg.ConversationIndex;
                foreach (var oRecip in oMsg.Recipients)
                    Recipients.Add(oRecip.DisplayName ?? oRecip.Email, oRecip.Email,
                        oRecip.Type == MsgReader.Outlook.RecipientType.Cc ? OlMailRecipientType.olCC : oRecip.Type == MsgReader.Outlook.RecipientType.Bcc ? OlMailRecipientType.olBCC : OlMailRecipientType.olTo);
                foreach (object oAtt in oMsg.Attachments)
                {
                    if (oAtt is Storage.Attachment oFile)
                        Attachments.List.Add(new Attachment(oFile.FileName, oFile.Data ?? new byte[0]) { ContentId = oFile.ContentId, IsInline = oFile.IsInline });
                    else if (oAtt is Storage.Message oInner)
                        using (var oStream = new MemoryStream())
                        {
                            oInner.Save(oStream);
                            Attachments.List.Add(new Attachment((oInner.Subject ?? "Message") + ".msg", oStream.ToArray()));
                        }
                }
            }
            ReadProps(sFile + ".props");
        }

        private void Init()
        {
            Recipients = new Recipients(moApp) { Owner = this };
            Attachments = new Attachments { Owner = this };
            UserProperties = new UserProperties { Owner = this };
        }

        internal string FilePath { get; private set; }
        internal DateTime? SentOnValue;

        public string Subject { get => msSubject; set { msSubject = value; Dirty = true; } }
        public string Body { get; set; } = "";
        public string HTMLBody { get; set; } = "";
        public string SenderName { get; private set; }
        public string SenderEmailAddress { get; private set; }
        public AddressEntry Sender => string.IsNullOrEmpty(SenderEmailAddress) ? null : new AddressEntry(SenderName, SenderEmailAddress);
        public bool Sent => SentOnValue.HasValue;
        // Outlook gives 1 Jan 4501 for a mail that has not been sent.
        public DateTime SentOn => SentOnValue ?? new DateTime(4501, 1, 1);
        public DateTime CreationTime { get; private set; }
        public string ConversationIndex { get; private set; }
        /// <summary>
        /// This always reports a full item. Outlook reports olHeaderOnly for items whose body has
        /// not been downloaded.
        /// </summary>
        public OlDownloadState DownloadState => OlDownloadState.olFullItem;
        public MAPIFolder Parent { get; private set; }
        public Recipients Recipients { get; private set; }
        public Attachments Attachments { get; private set; }
        public UserProperties UserProperties { get; private set; }
        public PropertyAccessor PropertyAccessor => new PropertyAccessor(this);

        // A stable id: the folder and file the item is stored in.
        public string EntryID => FilePath == null ? "" :
            "00000000" + string.Concat(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(Parent.Name + "/" + Path.GetFileName(FilePath))).Select(b => b.ToString("X2")));

        /// <summary>
        /// The length matches Outlook's 22-byte header as hex text (2 + 10 + 32 digits). The bytes,
        /// however, come from .NET ticks and a GUID rather than Outlook's own header fields.
        /// </summary>
        private static string NewConversationIndex() =>
            "01" + DateTime.UtcNow.Ticks.ToString("X12").Substring(0, 10) + Guid.NewGuid().ToString("N").ToUpperInvariant();

        public void Save()
        {
            if (FilePath == null)
            {
                MailItem oStored = Parent.Adopt(this, NewDraftPath());
                FilePath = oStored.FilePath;
                Parent.Items.List.Remove(oStored);
                Parent.Items.List.Add(this);
            }
            if (Dirty) WriteMsg(FilePath);
            WriteProps(FilePath + ".props");
            Dirty = false;
        }

        private string NewDraftPath()
        {
            string sFile = Path.Combine(Parent.Dir, DateTime.Now.ToString("yyyyMMddHHmmssfff") + "-draft.msg");
            WriteMsg(sFile);
            return sFile;
        }

        public void SaveAs(string Path, object Type = null)
        {
            // Type is ignored and the output is always a .msg file; Outlook writes the format Type
            // names.
            if (!Dirty && FilePath != null) File.Copy(FilePath, Path, true);
            else WriteMsg(Path);
        }

        public void Delete()
        {
            MAPIFolder oDeleted = moApp.Session.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems);
            Close(OlInspectorClose.olDiscard);
            if (FilePath == null) return;
            if (Parent == oDeleted) { Parent.RemoveFile(this); return; }
            string sTarget = System.IO.Path.Combine(oDeleted.Dir, System.IO.Path.GetFileName(FilePath));
            for (int i = 2; File.Exists(sTarget); i++) sTarget = System.IO.Path.Combine(oDeleted.Dir, i + "-" + System.IO.Path.GetFileName(FilePath));
            Parent.Items.List.Remove(this);
            File.Move(FilePath, sTarget);
            if (File.Exists(FilePath + ".props")) File.Move(FilePath + ".props", sTarget + ".props");
            oDeleted.Adopt(this, sTarget);
        }

        // Host acts: open the mail in its own window, and send it.
        public Inspector Display()
        {
            // Display here returns the new Inspector and takes no Modal argument; Outlook's
            // Display returns nothing and shows a window.
            var oIns = new Inspector(this);
            moApp.moInspectors.Add(oIns);
            return oIns;
        }

        public void Close(OlInspectorClose SaveMode)
        {
            if (SaveMode == OlInspectorClose.olSave) Save();
            moApp.moInspectors.RemoveAll(i => i.CurrentItem == this);
        }

        public void Send() => moApp.SendItem(this);

        // A reply goes to the sender, and its conversation index extends this mail's.
        public MailItem Reply()
        {
            var oReply = moApp.CreateItem(OlItemType.olMailItem);
            // The reply carries only the plain Body under a separator and leaves HTMLBody empty.
            // Outlook quotes the original in its own format under a header.
            oReply.msSubject = "RE: " + Subject;
            oReply.Body = "\r\n\r\n-----Original Message-----\r\n" + Body;
            oReply.Recipients.Add(SenderName, SenderEmailAddress, OlMailRecipientType.olTo);
            oReply.ConversationIndex = ConversationIndex + DateTime.UtcNow.Ticks.ToString("X10").Substring(0, 10);
            return oReply;
        }

        internal void MarkSent()
        {
            SentOnValue = DateTime.Now;
            Dirty = true;
        }

        internal void WriteMsg(string sFile)
        {
            using (var oEmail = new MsgKit.Email(new MsgKit.Sender(SenderEmailAddress ?? "", SenderName ?? ""), Subject ?? "", !Sent))
            {
                foreach (Recipient oRecip in Recipients.List)
                {
                    if (oRecip.Type == (int)OlMailRecipientType.olCC) oEmail.Recipients.AddCc(oRecip.Address ?? oRecip.Name, oRecip.Name);
                    else if (oRecip.Type == (int)OlMailRecipientType.olBCC) oEmail.Recipients.AddBcc(oRecip.Address ?? oRecip.Name, oRecip.Name);
                    else oEmail.Recipients.AddTo(oRecip.Address ?? oRecip.Name, oRecip.Name);
                }
                oEmail.BodyText = Body;
                if (!string.IsNullOrEmpty(HTMLBody)) oEmail.BodyHtml = HTMLBody;
                if (!string.IsNullOrEmpty(RtfBody)) oEmail.BodyRtf = RtfBody;
                oEmail.SentOn = SentOnValue;
                foreach (Attachment oAtt in Attachments.List)
                    oEmail.Attachments.Add(new MemoryStream(oAtt.Data), oAtt.FileName, -1, oAtt.IsInline, oAtt.ContentId ?? "");
                oEmail.Save(sFile);
            }
        }

        internal void WriteProps(string sFile)
        {
            var oLines = new List<string> { "created\t" + CreationTime.Ticks, "ci\t" + ConversationIndex };
            foreach (UserProperty oProp in UserProperties.List)
                oLines.Add("prop\t" + oProp.Name + "\t" + (int)oProp.Type + "\t" + Escape(System.Convert.ToString(oProp.Value, CultureInfo.InvariantCulture)));
            File.WriteAllLines(sFile, oLines);
        }

        private void ReadProps(string sFile)
        {
            if (!File.Exists(sFile)) return;
            foreach (string[] a in File.ReadAllLines(sFile).Select(l => l.Split('\t')))
            {
                if (a[0] == "created") CreationTime = new DateTime(long.Parse(a[1]));
                else if (a[0] == "ci") ConversationIndex = a[1];
                else if (a[0] == "prop" && a.Length == 4)
                    UserProperties.List.Add(new UserProperty(UserProperties, a[1], (OlUserPropertyType)int.Parse(a[2])) { Value = Unescape(a[3]) });
            }
        }

        private static string Escape(string s) => (s ?? "").Replace("\\", "\\\\").Replace("\t", "\\t").Replace("\n", "\\n").Replace("\r", "\\r");
        private static string Unescape(string s) => s.Replace("\\r", "\r").Replace("\\n", "\n").Replace("\\t", "\t").Replace("\\\\", "\\");
    }
}
