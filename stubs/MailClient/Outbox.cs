// Stand-in for the user's mail client (a host program that is not rebuilt here): a message handed
// to it is written as a standard .eml file (headers, body, each attachment as a base64 MIME part)
// into the outbox folder named by the environment variable MAIL_OUTBOX (default ~/MailOutbox).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace MailClient
{
    public static class Outbox
    {
        /// <summary>The folder messages are written to.</summary>
        public static string Folder
        {
            get
            {
                string folder = Environment.GetEnvironmentVariable("MAIL_OUTBOX");
                if (string.IsNullOrEmpty(folder))
                    folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "MailOutbox");
                return folder;
            }
        }

        /// <summary>Writes one message as an .eml file into the outbox and returns its path.</summary>
        public static string Send(IEnumerable<string> to, IEnumerable<string> cc, string subject, string body, IEnumerable<string> attachments)
        {
            string boundary = "=_part_" + Guid.NewGuid().ToString("N");
            var sb = new StringBuilder();
            sb.Append("Date: ").Append(DateTime.Now.ToString("ddd, dd MMM yyyy HH:mm:ss ", System.Globalization.CultureInfo.InvariantCulture))
              .Append(DateTime.Now.ToString("zzz").Replace(":", "")).Append("\r\n");
            sb.Append("To: ").Append(string.Join(", ", to ?? new string[0])).Append("\r\n");
            var ccList = (cc ?? new string[0]).ToList();
            if (ccList.Count > 0) sb.Append("Cc: ").Append(string.Join(", ", ccList)).Append("\r\n");
            sb.Append("Subject: ").Append(EncodeHeader(subject ?? "")).Append("\r\n");
            sb.Append("MIME-Version: 1.0\r\n");
            sb.Append("Content-Type: multipart/mixed; boundary=\"").Append(boundary).Append("\"\r\n\r\n");
            sb.Append("--").Append(boundary).Append("\r\n");
            sb.Append("Content-Type: text/plain; charset=utf-8\r\nContent-Transfer-Encoding: base64\r\n\r\n");
            sb.Append(Base64Lines(Encoding.UTF8.GetBytes(body ?? "")));
            foreach (string path in attachments ?? new string[0])
            {
                string name = Path.GetFileName(path);
                sb.Append("--").Append(boundary).Append("\r\n");
                sb.Append("Content-Type: application/octet-stream; name=\"").Append(name).Append("\"\r\n");
                sb.Append("Content-Transfer-Encoding: base64\r\n");
                sb.Append("Content-Disposition: attachment; filename=\"").Append(name).Append("\"\r\n\r\n");
                sb.Append(Base64Lines(File.ReadAllBytes(path)));
            }
            sb.Append("--").Append(boundary).Append("--\r\n");

            Directory.CreateDirectory(Folder);
            string file = Path.Combine(Folder, DateTime.Now.ToString("yyyyMMdd-HHmmss-fff") + "-" + Guid.NewGuid().ToString("N").Substring(0, 8) + ".eml");
            File.WriteAllText(file, sb.ToString(), new UTF8Encoding(false));
            return file;
        }

        private static string EncodeHeader(string text)
        {
            if (text.All(c => c >= 32 && c < 127)) return text;
            return "=?utf-8?B?" + Convert.ToBase64String(Encoding.UTF8.GetBytes(text)) + "?=";
        }

        private static string Base64Lines(byte[] data)
        {
            string b64 = Convert.ToBase64String(data);
            var sb = new StringBuilder();
            for (int i = 0; i < b64.Length; i += 76)
                sb.Append(b64, i, Math.Min(76, b64.Length - i)).Append("\r\n");
            return sb.ToString();
        }
    }
}
