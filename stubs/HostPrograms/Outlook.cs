// Plain stand-in for Microsoft Outlook reached by CreateObject("Outlook.Application"): the program
// can't be had here. Session.OpenSharedItem reads a mail file (.eml with MimeKit, .msg with
// MsgReader) into a mail item whose text is its header lines and plain-text body; SaveAs writes
// that text as RTF (olDOC, olRTF, which Word opens) or plain text (olTXT).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using HostPrograms;

namespace Outlook
{
    public class Application
    {
        public string Version => "16.0";
        public NameSpace Session { get; } = new NameSpace();
        public void Quit() { }
    }

    public class NameSpace
    {
        public MailItem OpenSharedItem(string path)
        {
            if (!File.Exists(path))
                throw new COMException("The file '" + path + "' could not be found.", HostDocument.E_FileNotFound);
            return new MailItem(path);
        }
    }

    public class MailItem : HostDocument
    {
        public MailItem(string path) : base(path, Read(path)) { }

        private static List<string> Read(string path)
        {
            var lines = new List<string>();
            try
            {
                if (path.EndsWith(".msg", StringComparison.OrdinalIgnoreCase))
                    using (var msg = new MsgReader.Outlook.Storage.Message(path, FileAccess.Read))
                    {
                        lines.Add("From: " + msg.Sender?.DisplayName + " <" + msg.Sender?.Email + ">");
                        lines.Add("To: " + msg.GetEmailRecipients(MsgReader.Outlook.RecipientType.To, false, false));
                        lines.Add("Subject: " + msg.Subject);
                        lines.Add("Date: " + msg.SentOn);
                        lines.Add("");
                        lines.AddRange((msg.BodyText ?? "").Replace("\r\n", "\n").Split('\n'));
                    }
                else
                {
                    var mime = MimeKit.MimeMessage.Load(path);
                    lines.Add("From: " + mime.From);
                    lines.Add("To: " + mime.To);
                    lines.Add("Subject: " + mime.Subject);
                    lines.Add("Date: " + mime.Date);
                    lines.Add("");
                    lines.AddRange((mime.TextBody ?? "").Replace("\r\n", "\n").Split('\n'));
                }
            }
            catch (Exception ex)
            {
                throw new COMException("The file '" + path + "' could not be read: " + ex.Message, E_CantOpen);
            }
            return SplitLines(lines, 0);
        }

        // Type 0 = olTXT, 1 = olRTF, 4 = olDOC.
        public void SaveAs(string path, object type = null)
        {
            int nType = Convert.ToInt32(type ?? 3);
            if (nType != 0 && nType != 1 && nType != 4)
                throw new COMException("This stand-in saves text, RTF and DOC only.", E_CantOpen);
            SaveText(path, nType != 0);
        }
    }
}
