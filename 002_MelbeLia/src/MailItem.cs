using System.Collections.Generic;
using BizArk.Core.Email;

namespace MelbeLia
{
#pragma warning disable

    /// <summary>
    /// This class is used to create an email MailItem out of individual parts for sending (using the email client)
    /// or displaying to the user when the client isn't available.
    /// </summary>
    public class MailItem
    {
        #region Properties

        /// <summary>
        /// Gets/sets the from address of this MailItem.
        /// </summary>
        public string From { get; set; }

        /// <summary>
        /// Gets/sets the to address of this MailItem.
        /// </summary>
        public string To { get; set; }

        /// <summary>
        /// Gets/sets the subject of this MailItem.
        /// </summary>
        public string Subject { get; set; }

        /// <summary>
        /// Gets/sets the body of this MailItem.
        /// </summary>
        public string Body { get; set; }

        /// <summary>
        /// Gets/sets a list of attachments that should be attached to this MailItem.
        /// </summary>
        public List<string> Attachments { get; set; }

        /// <summary>
        /// Gets/sets the error that occurred in this MailItem.
        /// </summary>
        public string Error { get; set; }

        /// <summary>
        /// Gets if the MailItem was successfully sent (ie Error is empty).
        /// </summary>
        public bool Success { get { return string.IsNullOrEmpty(Error); } }

        #endregion

        /// <summary>
        /// Creates a new instance of the MailItem class.
        /// </summary>
        public MailItem() { }

        /// <summary>
        /// Creates a new instance of the MailItem class.
        /// </summary>
        /// <param name="from">Who's sending the message?</param>
        /// <param name="to">Who should the message be sent to?</param>
        /// <param name="subject">What's the subject of the message?</param>
        /// <param name="body">What does the message say?</param>
        /// <param name="attachments">Any files that should be attached to the message? Can be null.</param>
        public MailItem(string from, string to, string subject, string body, string[] attachments)
        {
            From = from;
            To = to;
            Subject = subject;
            Body = body;
            // With null attachments, Attachments stays null rather than becoming an empty list, so
            // readers of Attachments must check for null, as SendAsync does.
            if (attachments != null) Attachments = new List<string>(attachments);
        }

        /// <summary>
        /// Sends the message using the users default mail client. The send operation is asynchronous.
        /// </summary>
        public void SendAsync()
        {
            var msg = new Message();
            // To is added as a single entry, so the whole string becomes one recipient.
            var toList = new EmailAddressList(EmailAddressType.To);
            toList.Add(To);
            msg.To = toList;
            msg.From = From;
            msg.Subject = Subject;
            msg.Body = Body;
            // The attachment list is always created, and stays empty when Attachments is null.
            msg.Attachments = new AttachmentList();
            if (Attachments != null) msg.Attachments.AddRange(Attachments);
            // This returns without waiting for the mail client. Error is never assigned here, so
            // Success still reads true afterwards.
            msg.ShowMailClientAsync();
        }
    }
}
