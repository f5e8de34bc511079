// Stand-in for the Win32Mapi.Mapi Simple MAPI wrapper (only the members the program calls): instead
// of MAPI32.dll it hands the message to the mail client stand-in (MailClient.Outbox).
using System;
using System.Collections.Generic;

namespace Win32Mapi
{
    public class Mapi
    {
        private readonly List<string> _to = new List<string>();
        private readonly List<string> _cc = new List<string>();
        private readonly List<string> _attachments = new List<string>();
        private bool _loggedOn;

        public bool Logon(IntPtr hwnd)
        {
            _loggedOn = true;
            return true;
        }

        public void Reset()
        {
            _to.Clear();
            _cc.Clear();
            _attachments.Clear();
        }

        public void AddRecipient(string name, string address, bool cc)
        {
            string recipient = string.IsNullOrEmpty(name) || name == address ? address : string.Format("\"{0}\" <{1}>", name, address);
            (cc ? _cc : _to).Add(recipient);
        }

        public void Attach(string filepath)
        {
            _attachments.Add(filepath);
        }

        /// <summary>Hands the message to the mail client; returns False when not logged on.</summary>
        public bool Send(string subject, string noteText, bool showDialog)
        {
            if (!_loggedOn) return false;
            MailClient.Outbox.Send(_to, _cc, subject, noteText, _attachments);
            return true;
        }

        public void Logoff()
        {
            _loggedOn = false;
        }
    }
}
