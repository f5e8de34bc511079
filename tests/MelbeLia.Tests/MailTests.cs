using System;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace MelbeLia.Tests
{
    public class MailTests
    {
        [Fact]
        public void MailItemReachesTheMailClientWithItsAttachment()
        {
            string outbox = Path.Combine(Path.GetTempPath(), "MelbeLia.Tests.mail." + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable("MAIL_OUTBOX", outbox);
            string attachment = Path.GetTempFileName();
            File.WriteAllText(attachment, "panel config");

            new MailItem("me@site.example", "you@site.example", "Panel setup", "See attached.", new[] { attachment }).SendAsync();

            string eml = null;
            for (int i = 0; i < 100 && eml == null; i++)
            {
                Thread.Sleep(100);
                eml = Directory.Exists(outbox) ? Directory.GetFiles(outbox, "*.eml").FirstOrDefault() : null;
            }
            string text = File.ReadAllText(eml);
            Assert.Contains("To: you@site.example", text);
            Assert.Contains("Subject: Panel setup", text);
            Assert.Contains("filename=\"" + Path.GetFileName(attachment) + "\"", text);
        }
    }
}
