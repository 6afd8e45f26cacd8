// Stand-in for the iwantedue.OutlookStorage .msg reader, which reads through Windows' ole32. This one
// hands on to the MsgReader package. There is no directory service here, so the plain address
// members give what the NOLDAP ones give.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Storage = MsgReader.Outlook.Storage;

namespace iwantedue.OutlookStorage
{
    public enum RecipientType { To, CC, BCC, Unknown }

    public class Recipient
    {
        public RecipientType Type { get; internal set; }
        public string DisplayName { get; internal set; }
        public string Email { get; internal set; }
        public string EmailNOLDAP => Email;
    }

    public class Attachment
    {
        public string Filename { get; internal set; }
        public byte[] Data { get; internal set; }
        public string ContentId { get; internal set; }
    }

    public class Message : IDisposable
    {
        // The stream is read whole here, so the caller may close it straight after.
        public Message(Stream oStream)
        {
            var oCopy = new MemoryStream();
            oStream.CopyTo(oCopy);
            oCopy.Position = 0;
            using (var oMsg = new Storage.Message(oCopy))
                Read(oMsg);
        }

        private Message(Storage.Message oMsg) { Read(oMsg); }

        private void Read(Storage.Message oMsg)
        {
            Subject = oMsg.Subject;
            BodyText = oMsg.BodyText;
            BodyHTML = oMsg.BodyHtml;
            From = oMsg.Sender?.DisplayName;
            FromAddressNOLDAP = oMsg.Sender?.Email;
            ReceivedOrSentTime = (oMsg.SentOn ?? oMsg.ReceivedOn)?.LocalDateTime ?? DateTime.MinValue;
            Recipients = oMsg.Recipients.Select(r => new Recipient
            {
                DisplayName = r.DisplayName,
                Email = r.Email,
                Type = r.Type == MsgReader.Outlook.RecipientType.To ? RecipientType.To : r.Type == MsgReader.Outlook.RecipientType.Cc ? RecipientType.CC
                    : r.Type == MsgReader.Outlook.RecipientType.Bcc ? RecipientType.BCC : RecipientType.Unknown
            }).ToList();
            Attachments = oMsg.Attachments.OfType<Storage.Attachment>()
                .Select(a => new Attachment { Filename = a.FileName, Data = a.Data, ContentId = a.ContentId }).ToList();
            Messages = oMsg.Attachments.OfType<Storage.Message>().Select(m => new Message(m)).ToList();
            // Read last: an RTF body that cannot be read throws, as the callers expect.
            try { msBodyRtf = oMsg.BodyRtf; } catch (Exception ex) { moRtfError = ex; }
        }

        private string msBodyRtf;
        private Exception moRtfError;

        public string Subject { get; private set; }
        public string BodyText { get; private set; }
        public string BodyHTML { get; private set; }
        public string BodyRTF => moRtfError == null ? msBodyRtf : throw moRtfError;
        public string From { get; private set; }
        public string FromAddress => FromAddressNOLDAP;
        public string FromAddressNOLDAP { get; private set; }
        public DateTime ReceivedOrSentTime { get; private set; }
        public List<Recipient> Recipients { get; private set; }
        public List<Attachment> Attachments { get; private set; }
        public List<Message> Messages { get; private set; }

        public void Dispose() { }
    }
}
