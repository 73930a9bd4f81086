using System;
using System.IO;
using System.Text;
using System.Threading;
using System.Xml.Serialization;
using Definitions;
using GarneRo.Core;
using TaltetraCommon;
using Xunit;

namespace Product.Tests.Common
{
    public class TaltetraCommonTests
    {
        public class Item
        {
            public string Name;
            public string Secret;
        }

        [Fact]
        public void XmlSerialise_RoundTripsWithOverridesAndThroughTypeOverload()
        {
            var overrides = new XmlAttributeOverrides();
            overrides.Add(typeof(Item), "Secret", new XmlAttributes { XmlIgnore = true });

            string xml = clsXMLSerialise.Serialise(new Item { Name = "Room 1", Secret = "hidden" }, overrides);
            Item back = clsXMLSerialise.DeSerialise<Item>(xml);
            Assert.Equal("Room 1", back.Name);
            Assert.Null(back.Secret);

            var sent = new clsAdBrowserParams
            {
                m_TitleText = "Browse",
                m_Multiselect = true,
                AdvancedSettings = new AdvancedActiveDirectorySettings { ConnectionString = "LDAP://127.0.0.1" }
            };
            var received = (clsAdBrowserParams)clsXMLSerialise.DeSerialise(clsXMLSerialise.Serialise(sent, null), typeof(clsAdBrowserParams));
            Assert.Equal("Browse", received.m_TitleText);
            Assert.True(received.m_Multiselect);
            Assert.Equal("LDAP://127.0.0.1", received.AdvancedSettings.ConnectionString);
        }

        [Fact]
        public void TimedLock_GivesTheLockAndTimesOutWhileHeldElsewhere()
        {
            var target = new object();
            using (modTimeLock.TimedLock.Lock(target, 1))
            {
                Exception error = null;
                var other = new Thread(() =>
                {
                    try { modTimeLock.TimedLock.Lock(target, 1).Dispose(); }
                    catch (Exception ex) { error = ex; }
                });
                other.Start();
                other.Join();
                Assert.IsType<modTimeLock.LockTimeoutException>(error);
            }

            // Released on Dispose: another thread gets it now.
            bool taken = false;
            var after = new Thread(() => { using (modTimeLock.TimedLock.Lock(target, 1)) taken = true; });
            after.Start();
            after.Join();
            Assert.True(taken);
        }

        [Fact]
        public void LockFile_WritesEncryptedFileThatReadsBack()
        {
            string folder = Path.Combine(Path.GetTempPath(), "common-" + Guid.NewGuid().ToString("N"));
            string file = Path.Combine(folder, "Data", "InsightUsers.dat");
            try
            {
                Assert.Equal("", modLockFile.ReadOrWriteEncryptedTextFile(file, "", ReadOrWrite.Read));

                const string text = "[{\"UserName\":\"pupil1\"}]";
                modLockFile.ReadOrWriteEncryptedTextFile(file, text, ReadOrWrite.Write);

                Assert.DoesNotContain("pupil1", Encoding.UTF8.GetString(File.ReadAllBytes(file)));
                Assert.Equal(text, modLockFile.ReadOrWriteEncryptedTextFile(file, "", ReadOrWrite.Read));
            }
            finally
            {
                if (Directory.Exists(folder)) Directory.Delete(folder, true);
            }
        }

        [Fact]
        public void RtfToHtml_KeepsTextBoldAndLineBreaksAndDropsTables()
        {
            var converter = new clsRtfToHTML
            {
                rtf = @"{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0\fs24 From: \b Ms Smith\b0\par a < b \u8364?\par}"
            };
            Assert.Equal("From: <b>Ms Smith</b><br>a &lt; b \u20AC<br>", converter.html);
        }
    }
}
