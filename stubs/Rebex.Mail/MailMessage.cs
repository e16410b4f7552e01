// Stand-in for Rebex.Mail.MailMessage (Rebex.Mail is a paid library that the package feed does not serve).
// Only the members CaldaZa's CRebexHelper calls. Messages are read with MimeKit (.eml, MIME) and
// MsgReader (Outlook .msg); they are held as headers, addresses, text and HTML views and attachments,
// and saved back as MIME with MimeKit. Outlook .msg: a message loaded from .msg saves its original
// storage (MsgReader); any other is written with MsgKit (sender, recipients, subject, date, text and
// HTML body, attachments). Decryption needs keys this stand-in does not hold.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using MimeKit;
using MimeKit.Cryptography;
using MimeKit.Utils;

namespace Rebex.Mail
{
    public enum MailFormat { Mime = 0, OutlookMsg = 1 }

    public class MailMessage
    {
        private MsgReader.Outlook.Storage.Message m_Msg;
        private MimeEntity m_SignedOrEncrypted;
        private readonly List<MimeEntity> m_LinkedResources = new List<MimeEntity>();

        public MailMessage()
        {
            Headers = new MimeHeaderCollection();
            From = new MailAddressCollection();
            To = new MailAddressCollection();
            CC = new MailAddressCollection();
            Bcc = new MailAddressCollection();
            Attachments = new AttachmentCollection();
            AlternateViews = new AlternateViewCollection();
        }

        public MimeHeaderCollection Headers { get; private set; }
        public MailAddressCollection From { get; private set; }
        public MailAddressCollection To { get; private set; }
        public MailAddressCollection CC { get; private set; }
        public MailAddressCollection Bcc { get; private set; }
        public MailDateTime Date { get; set; }
        public string Subject { get; set; }
        public AttachmentCollection Attachments { get; private set; }
        public AlternateViewCollection AlternateViews { get; private set; }

        public bool HasBodyText => AlternateViews.Find("text/plain") != null;
        public bool HasBodyHtml => AlternateViews.Find("text/html") != null;
        public string BodyText { get => AlternateViews.Find("text/plain")?.Text; set => AlternateViews.Set("text/plain", value); }
        public string BodyHtml { get => AlternateViews.Find("text/html")?.Text; set => AlternateViews.Set("text/html", value); }

        public bool IsSigned => m_SignedOrEncrypted is MultipartSigned || (m_SignedOrEncrypted as ApplicationPkcs7Mime)?.SecureMimeType == SecureMimeType.SignedData;
        public bool IsEncrypted => (m_SignedOrEncrypted as ApplicationPkcs7Mime)?.SecureMimeType == SecureMimeType.EnvelopedData;
        // No private keys are held, so an encrypted message can't be opened.
        public bool CanDecrypt => false;

        public void Decrypt()
        {
            throw new InvalidOperationException("No certificate with a private key is available to decrypt the message.");
        }

        public void RemoveSignature()
        {
            m_SignedOrEncrypted = null;
        }

        public void Load(string fileName)
        {
            byte[] head = new byte[8];
            using (var fs = File.OpenRead(fileName))
                fs.Read(head, 0, head.Length);
            if (head[0] == 0xD0 && head[1] == 0xCF && head[2] == 0x11 && head[3] == 0xE0)
                LoadMsg(fileName);
            else
                LoadMime(MimeMessage.Load(fileName));
        }

        private void LoadMime(MimeMessage mime)
        {
            foreach (var h in mime.Headers)
                Headers.Add(new MimeHeader(h.Field, h.Value));
            From.AddRange(mime.From);
            To.AddRange(mime.To);
            CC.AddRange(mime.Cc);
            Bcc.AddRange(mime.Bcc);
            Subject = mime.Subject;
            if (mime.Headers.Contains(HeaderId.Date))
                Date = new MailDateTime(mime.Date);

            MimeEntity body = mime.Body;
            if (body is MultipartSigned signed)
            {
                m_SignedOrEncrypted = signed;
                body = signed[0];
            }
            else if (body is ApplicationPkcs7Mime p7)
            {
                m_SignedOrEncrypted = p7;
                if (p7.SecureMimeType == SecureMimeType.SignedData)
                {
                    // Opaque signed data: the content is inside the CMS structure.
                    using (var ms = new MemoryStream())
                    {
                        p7.Content.DecodeTo(ms);
                        var cms = new System.Security.Cryptography.Pkcs.SignedCms();
                        cms.Decode(ms.ToArray());
                        body = MimeEntity.Load(new MemoryStream(cms.ContentInfo.Content));
                    }
                }
                else
                    return;
            }
            Collect(body, false);
        }

        private void Collect(MimeEntity entity, bool bInRelated)
        {
            if (entity is Multipart mp)
            {
                bool bRelated = mp.ContentType.IsMimeType("multipart", "related");
                foreach (var part in mp)
                    Collect(part, bInRelated || bRelated);
            }
            else if (entity is MessagePart || (entity is MimePart mpPart && mpPart.IsAttachment))
                Attachments.Add(new Attachment(entity));
            else if (entity is TextPart tp && (tp.IsPlain || tp.IsHtml) && AlternateViews.Find(tp.ContentType.MimeType) == null)
                AlternateViews.Add(new AlternateView(tp.ContentType.MimeType, tp.Text));
            else if (bInRelated)
                m_LinkedResources.Add(entity);
            else
                Attachments.Add(new Attachment(entity));
        }

        private void LoadMsg(string fileName)
        {
            m_Msg = new MsgReader.Outlook.Storage.Message(fileName, FileAccess.Read);
            if (!string.IsNullOrEmpty(m_Msg.TransportMessageHeaders))
            {
                var hl = HeaderList.Load(new MemoryStream(System.Text.Encoding.UTF8.GetBytes(m_Msg.TransportMessageHeaders.TrimEnd() + "\r\n\r\n")));
                foreach (var h in hl)
                    Headers.Add(new MimeHeader(h.Field, h.Value));
            }
            if (m_Msg.ReceivedOn.HasValue)
                Headers.Add(new MimeHeader("X-Outlook-MessageDeliveryDate", DateUtils.FormatDate(m_Msg.ReceivedOn.Value)));
            if (m_Msg.Sender != null && !string.IsNullOrEmpty(m_Msg.Sender.Email))
                From.Add(new MailboxAddress(m_Msg.Sender.DisplayName, m_Msg.Sender.Email));
            foreach (var r in m_Msg.Recipients)
            {
                var addr = new MailboxAddress(r.DisplayName, r.Email ?? "");
                switch (r.Type)
                {
                    case MsgReader.Outlook.RecipientType.Cc: CC.Add(addr); break;
                    case MsgReader.Outlook.RecipientType.Bcc: Bcc.Add(addr); break;
                    default: To.Add(addr); break;
                }
            }
            Subject = m_Msg.Subject;
            if (m_Msg.SentOn.HasValue)
                Date = new MailDateTime(m_Msg.SentOn.Value);
            if (!string.IsNullOrEmpty(m_Msg.BodyText))
                AlternateViews.Add(new AlternateView("text/plain", m_Msg.BodyText));
            if (!string.IsNullOrEmpty(m_Msg.BodyHtml))
                AlternateViews.Add(new AlternateView("text/html", m_Msg.BodyHtml));
            foreach (var o in m_Msg.Attachments)
            {
                if (o is MsgReader.Outlook.Storage.Attachment a)
                {
                    var part = new MimePart(MimeTypes.GetMimeType(a.FileName ?? "")) { FileName = a.FileName, Content = new MimeContent(new MemoryStream(a.Data ?? new byte[0])) };
                    if (a.IsInline && !string.IsNullOrEmpty(a.ContentId))
                    {
                        part.ContentId = a.ContentId;
                        m_LinkedResources.Add(part);
                    }
                    else
                        Attachments.Add(new Attachment(part));
                }
                else if (o is MsgReader.Outlook.Storage.Message inner)
                {
                    var ms = new MemoryStream();
                    inner.Save(ms);
                    var part = new MimePart("application", "vnd.ms-outlook") { FileName = (inner.Subject ?? "message") + ".msg", Content = new MimeContent(new MemoryStream(ms.ToArray())) };
                    Attachments.Add(new Attachment(part));
                }
            }
        }

        public MailMessage Clone()
        {
            var c = (MailMessage)MemberwiseClone();
            c.Headers = new MimeHeaderCollection(Headers);
            c.From = new MailAddressCollection(From);
            c.To = new MailAddressCollection(To);
            c.CC = new MailAddressCollection(CC);
            c.Bcc = new MailAddressCollection(Bcc);
            c.Attachments = new AttachmentCollection(Attachments);
            c.AlternateViews = new AlternateViewCollection(AlternateViews.Select(v => new AlternateView(v.ContentType.MediaType, v.Text)));
            return c;
        }

        private MimeMessage ToMime()
        {
            var mime = new MimeMessage();
            mime.Headers.Clear();
            foreach (var h in Headers)
                if (!h.Name.StartsWith("Content-", StringComparison.OrdinalIgnoreCase) && !h.Name.Equals("MIME-Version", StringComparison.OrdinalIgnoreCase))
                    mime.Headers.Add(h.Name, h.Raw);
            var bb = new BodyBuilder { TextBody = BodyText, HtmlBody = BodyHtml };
            foreach (var r in m_LinkedResources)
                bb.LinkedResources.Add(r);
            foreach (var a in Attachments)
                bb.Attachments.Add(a.Entity);
            mime.Body = bb.ToMessageBody();
            return mime;
        }

        public void Save(string fileName)
        {
            Save(fileName, MailFormat.Mime);
        }

        public void Save(string fileName, MailFormat format)
        {
            if (format == MailFormat.OutlookMsg)
            {
                if (m_Msg != null)
                    m_Msg.Save(fileName);
                else
                    SaveMsg(fileName);
                return;
            }
            ToMime().WriteTo(fileName);
        }

        private void SaveMsg(string fileName)
        {
            var from = new InternetAddressList(From).Mailboxes.FirstOrDefault();
            using (var email = new MsgKit.Email(new MsgKit.Sender(from?.Address ?? "", from?.Name ?? ""), Subject ?? ""))
            {
                foreach (var a in new InternetAddressList(To).Mailboxes)
                    email.Recipients.AddTo(a.Address, a.Name ?? "");
                foreach (var a in new InternetAddressList(CC).Mailboxes)
                    email.Recipients.AddCc(a.Address, a.Name ?? "");
                foreach (var a in new InternetAddressList(Bcc).Mailboxes)
                    email.Recipients.AddBcc(a.Address, a.Name ?? "");
                if (Date != null)
                    email.SentOn = Date.UniversalTime;
                email.BodyText = BodyText;
                email.BodyHtml = BodyHtml;
                foreach (var a in Attachments)
                    email.Attachments.Add(new MemoryStream(a.GetContent()), a.DisplayName);
                using (var fs = File.Create(fileName))
                    email.Save(fs);
            }
        }
    }

    public class MailDateTime
    {
        internal MailDateTime(DateTimeOffset dt) { Value = dt; }
        internal DateTimeOffset Value { get; }
        public DateTime LocalTime => Value.LocalDateTime;
        public DateTime UniversalTime => Value.UtcDateTime;
        public override string ToString() => DateUtils.FormatDate(Value);
    }

    public class MailAddressCollection : List<InternetAddress>
    {
        public MailAddressCollection() { }
        public MailAddressCollection(IEnumerable<InternetAddress> items) : base(items) { }
    }

    public class MimeHeader
    {
        public MimeHeader(string name, string raw) { Name = name; Raw = raw; }
        public string Name { get; }
        public string Raw { get; }
        public override string ToString() => Name + ": " + Raw;
    }

    public class MimeHeaderCollection : List<MimeHeader>
    {
        public MimeHeaderCollection() { }
        public MimeHeaderCollection(IEnumerable<MimeHeader> items) : base(items) { }
    }

    public class AlternateView
    {
        public AlternateView(string mediaType, string text) { ContentType = new System.Net.Mime.ContentType(mediaType); Text = text; }
        public System.Net.Mime.ContentType ContentType { get; }
        public string Text { get; set; }
    }

    public class AlternateViewCollection : List<AlternateView>
    {
        public AlternateViewCollection() { }
        public AlternateViewCollection(IEnumerable<AlternateView> items) : base(items) { }
        internal AlternateView Find(string mediaType) => this.FirstOrDefault(v => string.Equals(v.ContentType.MediaType, mediaType, StringComparison.OrdinalIgnoreCase));
        internal void Set(string mediaType, string text)
        {
            var v = Find(mediaType);
            if (v != null) v.Text = text; else Add(new AlternateView(mediaType, text));
        }
    }

    public class Attachment
    {
        internal Attachment(MimeEntity entity) { Entity = entity; }
        internal MimeEntity Entity { get; }

        public string DisplayName
        {
            get
            {
                if (Entity is MessagePart mp)
                    return (mp.Message?.Subject ?? "message") + ".eml";
                return Entity.ContentDisposition?.FileName ?? Entity.ContentType.Name ?? "attachment";
            }
        }

        internal byte[] GetContent()
        {
            using (var ms = new MemoryStream())
            {
                if (Entity is MimePart part)
                    part.Content?.DecodeTo(ms);
                else if (Entity is MessagePart mp)
                    mp.Message.WriteTo(ms);
                else
                    Entity.WriteTo(ms, true);
                return ms.ToArray();
            }
        }

        public long GetContentLength() => GetContent().LongLength;

        public void Save(string fileName) => File.WriteAllBytes(fileName, GetContent());
    }

    public class AttachmentCollection : List<Attachment>
    {
        public AttachmentCollection() { }
        public AttachmentCollection(IEnumerable<Attachment> items) : base(items) { }
    }
}
