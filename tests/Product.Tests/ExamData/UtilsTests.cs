using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Xml;
using utils;
using Xunit;

namespace Product.Tests.ExamData
{
    public class UtilsTests
    {
        [Fact]
        public void LogMessage_WritesOnlyTheLevelsItsCategoryEnables()
        {
            string name = "xunit" + Guid.NewGuid().ToString("N");
            string logFile = Path.Combine(Log.LogRoot, "taltetraClient_" + name + "_" + DateTime.Today.ToString("yyyy-MM-dd") + ".log");
            // Levels "1" = the first level (Verbose) only
            File.WriteAllText(Log.LogFileLocation, "<Logging FileName=\"" + name + "\"><Cat Name=\"exam\\.logtest\\..*\" Levels=\"1\" /></Logging>");
            try
            {
                Log.LogMessage("exam.logtest.a", LogLevel.Backend, "backend line");
                Log.LogMessage("other.cat", LogLevel.DEBUG, "other line");
                Log.LogMessage("exam.logtest.a", LogLevel.DEBUG, "debug line {0}", 42);
                for (int i = 0; i < 100 && !(File.Exists(logFile) && File.ReadAllText(logFile).Contains("debug line 42")); i++)
                    Thread.Sleep(50);
                string text = File.ReadAllText(logFile);
                Assert.Contains("exam.logtest.a", text);
                Assert.DoesNotContain("backend line", text);
                Assert.DoesNotContain("other line", text);
            }
            finally
            {
                File.Delete(Log.LogFileLocation);
                Log.LogMessage("exam.logtest.a", LogLevel.DEBUG, "config gone");
                Thread.Sleep(100);
                File.Delete(logFile);
            }
        }

        [Fact]
        public void XMLSerialize_FileAndStringRoundTrip_PlainEncryptedAndCompressed()
        {
            var list = new List<string> { "alpha", "beta", new string('x', 500) };
            string dir = Path.Combine(Path.GetTempPath(), "xunit_utils_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            try
            {
                foreach (var (enc, comp) in new[] { (false, false), (true, false), (true, true) })
                {
                    string f = Path.Combine(dir, enc + "_" + comp + ".xml");
                    XMLSerialize.FileSerialize(f, list, typeof(List<string>), enc, comp);
                    Assert.Equal(list, (List<string>)XMLSerialize.FileDeserialize(f, typeof(List<string>), enc, comp));
                }
                string xml = XMLSerialize.StringSerialize(list, typeof(List<string>), false, false);
                Assert.Equal(list, (List<string>)XMLSerialize.StringDeserialize(xml, typeof(List<string>), false, false));

                File.WriteAllText(Path.Combine(dir, "bad.xml"), "<not-a-list");
                Assert.Throws<InvalidFileException>(() => XMLSerialize.FileDeserialize(Path.Combine(dir, "bad.xml"), typeof(List<string>), false, false));
                // the unreadable file is not left open: a backup copies back over it
                File.Copy(Path.Combine(dir, "False_False.xml"), Path.Combine(dir, "bad.xml"), true);
                // an encrypted file read back as compressed does not decompress
                Assert.Null(XMLSerialize.FileDeserialize(Path.Combine(dir, "True_False.xml"), typeof(List<string>), true, true));
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void SerializeHelper_RoundTripsImagesColoursFontsAndLists()
        {
            var sb = new StringBuilder();
            using (var bmp = new Bitmap(3, 2))
            using (var w = XmlWriter.Create(sb))
            {
                bmp.SetPixel(1, 1, Color.Red);
                w.WriteStartElement("root");
                SerializeHelper.XMLSerializeColorAsAttrib(Color.FromArgb(10, 20, 30), "col", w);
                SerializeHelper.XMLSerializeColorArrayAsAttrib(new[] { Color.Blue, Color.Lime }, "cols", w);
                SerializeHelper.XMLSerializeFontAsAttrib(new Font(FontFamily.GenericSansSerif, 12f, FontStyle.Bold), "font", w);
                SerializeHelper.XMLSerializeImage(w, bmp, "img", "name", "7");
                w.WriteEndElement();
            }
            using (var r = XmlReader.Create(new StringReader(sb.ToString())))
            {
                r.MoveToContent();
                Assert.Equal(Color.FromArgb(10, 20, 30).ToArgb(), SerializeHelper.XMLDeserializeColorFromString(r.GetAttribute("col")).ToArgb());
                Assert.Equal(new[] { Color.Blue.ToArgb(), Color.Lime.ToArgb() },
                    SerializeHelper.XMLDeserializeColorArrayFromString(r.GetAttribute("cols")).Select(c => c.ToArgb()));
                Font f = SerializeHelper.XMLDeserializeFontFromSz(r.GetAttribute("font"));
                Assert.Equal(12f, f.Size);
                Assert.True(f.Bold);
                r.Read();
                Image im = SerializeHelper.XMLDeserializeImage(r, "img", "name");
                Assert.Equal(new Size(3, 2), im.Size);
                Assert.Equal(7, SerializeHelper.GetIDFromImage(im));
                Assert.Equal(Color.Red.ToArgb(), ((Bitmap)im).GetPixel(1, 1).ToArgb());
            }

            var pts = new List<Point> { new Point(1, 2), new Point(-3, 4) };
            Assert.Equal(pts, SerializeHelper.getPointListFromDelimitedString(SerializeHelper.getDelimitedStringFromPointList(pts)));
            Assert.Equal(new List<int> { 3, 1, 2 }, SerializeHelper.getIntListFromDelimitedString(SerializeHelper.getDelimitedStringFromIntList(new List<int> { 3, 1, 2 })));
            var dct = new Dictionary<uint, string> { { 5, "a,b^c" }, { 9, "ünï" } };
            Assert.Equal(dct, SerializeHelper.getDCT_uint_string(SerializeHelper.getstringFROM_Dct_uint_string(dct)));
            Assert.Equal(new List<int> { 1, 4 }, SerializeHelper.XMLDeserializeIntArray("1,3.2,4,"));
            using (var a = new Bitmap(4, 5))
            using (var b = new Bitmap(6, 7))
                Assert.Equal(new[] { new Size(4, 5), new Size(6, 7) },
                    SerializeHelper.getImageList(SerializeHelper.getImageListAsString(new List<Image> { a, b })).Select(i => i.Size));
        }

        [Fact]
        public void PointFArray_RoundTripsUnderACommaDecimalCulture()
        {
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            try
            {
                var area = new[] { new PointF(1.5f, 2.25f), new PointF(3f, 4.75f) };
                var sb = new StringBuilder();
                using (var w = XmlWriter.Create(sb))
                {
                    w.WriteStartElement("area");
                    SerializeHelper.XMLSerializePointFArray(w, "pts", area);
                    w.WriteEndElement();
                }
                using (var r = XmlReader.Create(new StringReader(sb.ToString())))
                {
                    r.MoveToContent();
                    Assert.Equal(area, SerializeHelper.XMLDeserializePointArray(r.GetAttribute("pts")));
                }
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        [Fact]
        public void Compression_RoundTripsAndRejectsNonGzip()
        {
            byte[] data = Encoding.UTF8.GetBytes(new string('q', 10000) + "end");
            byte[] packed = Compression.CompressByte(data);
            Assert.True(packed.Length < data.Length / 10);
            Assert.Equal(data, Compression.DecompressByte(packed));
            Assert.Null(Compression.DecompressByte(new byte[] { 1, 2, 3, 4, 5 }));
        }
    }
}
