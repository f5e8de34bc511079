using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace MelbeLia.Tests
{
    /// <summary>
    /// The library's smaller jobs, each called as a program calls it.
    /// </summary>
    public class LibraryTests
    {
        [Fact]
        public void FirmwareInfoReadsThePanelsBytesAndNamesItsBrand()
        {
            var fw = new FirmwareInfo(new byte[] { 22, 20, 1, 3, 2, 0, 0, 0, 1 });

            Assert.Equal(PanelModel.TwoLoopPanel, fw.Model);
            Assert.Equal("T2000 (R2) v22.20.1", fw.ToString());
            Assert.Equal("Talsalix Signal T2000 22.20.1", fw.ToString("{C} {M} {V}"));
            Assert.Equal(Protocol.Protocol2, Branding.GetProtocol(BrandNames.TSpy));
            Assert.Equal("T1000", Branding.GetPanelName(PanelModel.OneLoopPanel));
            Assert.True(new FirmwareInfo(PanelModel.OneLoopPanel, "6.1", Companies.DRANEREL).CompareTo(fw) < 0);
        }

        [Fact]
        public void NaturalOrderSortsNumbersByValue()
        {
            string[] ports = { "COM10", "usb-A12345678901", "com2", "USB-A9", "COM1" };
            Array.Sort(ports, new NaturalOrder());
            Assert.Equal(new[] { "COM1", "com2", "COM10", "USB-A9", "usb-A12345678901" }, ports);
        }

        [Fact]
        public void FormattingAndNumbersShapeText()
        {
            Assert.Equal("   ab", Formatting.CenterText(8, "ab"));
            Assert.Equal("abc", Formatting.CenterText(3, "abcdef"));
            Assert.Equal("1 234 567", Numbers.WithSpaces(1234567));
            Assert.Equal("12.3", Numbers.ThreeNonZeroDigits(12.345));
        }

        [Fact]
        public void SerializableDictionaryParsesWhatItSerializes()
        {
            var ports = new SerializableDictionary2<string, int> { { "COM1", 1 }, { "COM10", 10 } };
            var read = new SerializableDictionary2<string, int>();
            read.Parse(ports.Serialize());
            Assert.Equal(ports, read);
        }

        [Fact]
        public void PluralFormatProviderPicksTheWordForTheCount()
        {
            var plural = new PluralFormatProvider();
            Assert.Equal("1 port", string.Format(plural, "{0:#,##0;port;ports}", 1));
            Assert.Equal("1,200 ports", string.Format(plural, "{0:#,##0;port;ports}", 1200));
            Assert.Equal("device", string.Format(plural, "{0:device;devices}", 1));
        }

        [Fact]
        public void ComboBoxDictionaryShowsNamesAndGivesKeys()
        {
            using (var form = new Form())
            {
                var cbo = new ComboBox();
                form.Controls.Add(cbo);
                var items = new ComboBoxDictionary<string> { { "SystemSounds.Beep", "System Beep" }, { "SystemSounds.Hand", "System Hand" } };
                items.BindComboBox(cbo);
                form.Show();
                cbo.SelectedIndex = 1;
                Assert.Equal("System Hand", cbo.Text);
                Assert.Equal("SystemSounds.Hand", cbo.SelectedValue);
            }
        }

        [Fact]
        public void ConsoleOutputWritesToTheConsole()
        {
            TextWriter old = Console.Out;
            var sw = new StringWriter();
            Console.SetOut(sw);
            try { ConsoleOutput.WriteLine("{0} events", 3); }
            finally { Console.SetOut(old); }
            Assert.Equal("3 events" + Environment.NewLine, sw.ToString());
        }

        private class SizedForm : StandardForm
        {
            public SizedForm() { Name = "MelbeLiaTestsSizedForm"; }
        }

        [Fact]
        public void StandardFormKeepsItsSizeAndPlace()
        {
            using (var form = new SizedForm())
            {
                form.Show();
                Application.DoEvents();
                form.Bounds = new Rectangle(120, 90, 420, 310);
                form.Close();
            }
            using (var form = new SizedForm())
            {
                form.Show();
                Application.DoEvents();
                Assert.Equal(new Rectangle(120, 90, 420, 310), form.Bounds);
                form.Close();
            }
        }
    }
}
