// Stand-in for BizArk.Core.Email (not served by any registry here): only the members MelbeLia's
// MailItem calls. ShowMailClientAsync hands the message to the mail-client stand-in
// (stubs/MailClient), which writes it as an .eml file into its outbox folder.
using System.Collections.Generic;
using System.Threading;

namespace BizArk.Core.Email
{
    public enum EmailAddressType
    {
        To
    }

    public class EmailAddressList : List<string>
    {
        public EmailAddressList(EmailAddressType type)
        {
        }
    }

    public class AttachmentList : List<string>
    {
    }

    public class Message
    {
        public EmailAddressList To { get; set; }
        public string From { get; set; }
        public string Subject { get; set; }
        public string Body { get; set; }
        public AttachmentList Attachments { get; set; }

        /// <summary>
        /// Opens the message in the user's mail client without waiting for it.
        /// </summary>
        public void ShowMailClientAsync()
        {
            List<string> to = To == null ? new List<string>() : new List<string>(To);
            List<string> attachments = Attachments == null ? new List<string>() : new List<string>(Attachments);
            string subject = Subject, body = Body;
            ThreadPool.QueueUserWorkItem(delegate { MailClient.Outbox.Send(to, null, subject, body, attachments); });
        }
    }
}
