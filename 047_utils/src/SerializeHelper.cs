/*
 * Converts values to text so XML serialization can handle them. Images and raw files become base64
 * element content; colors, fonts and numeric arrays become attribute strings; lists and
 * dictionaries become delimited strings. Each writer has a matching reader that expects the same
 * separators, so both sides must change together. populateFromXML and generateXMLStr give an
 * ITaltetraSerializer a reader or writer over a string, and that object does the element work
 * itself. Several readers throw on malformed input, while GetIDFromImage logs the error and
 * returns -1.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Drawing;
using System.Xml;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.Security.Cryptography;
using System.IO;

namespace utils
{
    //====================================================================================
    /// <summary>
    /// some converters from standard types to serialize ( font, color etc )
    /// </summary>
    //====================================================================================
    public static class SerializeHelper
    {

        /// <summary>
        /// PNG is used for every image written here; the readers rely on Image.FromStream detecting
        /// the format from the data.
        /// </summary>
        public static readonly ImageFormat SerializeImageFormat = ImageFormat.Png;
        /// <summary>
        /// SEP_PROG1 and SEP_PROG2 separate list entries and the parts within an entry. Neither
        /// character occurs in base64 text or in integers, which keeps the delimited formats below
        /// unambiguous.
        /// </summary>
        public const char SEP_PROG1 = ',';
        public const char SEP_PROG2 = '^';
        public const char SEP_USER1_B64 = (char)30; // record sep;
        public const char SEP_USER2_B64 = (char)169;
        public const char SEP_COMMAND = '@';

        public static XmlTextReader populateFromXML(string ansXML, ITaltetraSerializer itemToPopulate)
        {
            StringReader theReader = new StringReader(ansXML);
            XmlTextReader r = new XmlTextReader(theReader);
            // A null resolver keeps the reader from resolving external references in the supplied
            // XML.
            r.XmlResolver = null;
            itemToPopulate.PopulateFromXmlSerializer(r);
            r.Close();
            theReader.Close();
            r = null;
            return r;
        }

        public static string generateXMLStr(ITaltetraSerializer itemToGenerateFrom)
        {
            StringWriter sw = new StringWriter();
            XmlTextWriter outputWriter = new XmlTextWriter(sw);
            itemToGenerateFrom.XmlSerialize(outputWriter);
            // Closing the writer flushes its buffered output into the StringWriter; reading sw
            // before that could miss the end of the document.
            outputWriter.Close();
            string Toreturn = sw.ToString();
            sw.Close();
            outputWriter = null;
            return Toreturn;
        }

        public static void XMLSerializeImage(System.Xml.XmlWriter writer, System.Drawing.Image im, string szElementName)
        {
            XMLSerializeImage(writer, im, szElementName, null, null);
        }

        public static void XMLSerializeImage(System.Xml.XmlWriter writer, System.Drawing.Image im, string szElementName, string attName, string szName)
        {
            if (im != null)
            {
                writer.WriteStartElement(szElementName);
                // The attribute is written only when a name is given; XMLDeserializeImage reads it
                // back into the image's Tag.
                if (!String.IsNullOrEmpty(szName))// I.e. being used for legacy fallback.
                    writer.WriteAttributeString(attName, szName != null ? szName : "");
                MemoryStream ms = new MemoryStream();
                im.Save(ms, SerializeImageFormat);
                byte[] arrBin = ms.ToArray();
                writer.WriteString(Convert.ToBase64String(arrBin));
                writer.WriteEndElement();
            }
        }

        // serialize arbitrary byte array
        public static void XMLSerializeFile(System.Xml.XmlWriter writer, byte[] rawFile, string szElementName)
        {
            if (rawFile != null)
            {
                writer.WriteStartElement(szElementName);
                writer.WriteString(Convert.ToBase64String(rawFile));
                writer.WriteEndElement();
            }
        }

        public static Image XMLDeserializeImage(System.Xml.XmlReader r, string elementName)
        {
            return XMLDeserializeImage(r, elementName, null);
        }

        /// <summary>
        /// Expects the reader to be on the element named elementName and returns null otherwise.
        /// The value of the attName attribute, or an empty string if there is none, becomes the
        /// image's Tag, which GetIDFromImage can read as an integer id.
        /// </summary>
        public static Image XMLDeserializeImage(System.Xml.XmlReader r, string elementName, string attName)
        {
            if (r.Name == elementName)
            {
                string szName = string.Empty;
                if (r.HasAttributes)
                {
                    while (r.MoveToNextAttribute())
                    {
                        if (r.Name == attName)
                            szName = r.Value;
                    }
                }
                string b64ImageStr = r.ReadString();

                if (!string.IsNullOrEmpty(b64ImageStr))
                {
                    byte[] arrbin = Convert.FromBase64String(b64ImageStr);
                    b64ImageStr = null;
                    GC.Collect();
                    // The MemoryStream is left undisposed because GDI+ needs the source stream for
                    // as long as the image lives.
                    Image im = Image.FromStream(new MemoryStream(arrbin));
                    im.Tag = szName;// the fallback for legacy types...
                    return im;
                }
            }
            return null;
        }

        public static byte[] XMLDeserializeFile(System.Xml.XmlReader r, string elementName)
        {
            if (r.Name == elementName)
            {
                // ReadElementContentAsString consumes the whole element and moves past its end
                // tag, unlike the ReadString call used for images.
                string b64ImageStr = r.ReadElementContentAsString();
                byte[] toReturn = Convert.FromBase64String(b64ImageStr);
                GC.Collect();
                return toReturn;
            }
            return null;
        }

        /// <summary>
        /// Fetch Image.Tag.IdAsInt
        /// </summary>
        public static int GetIDFromImage(Image im)
        {
            // A string Tag such as "12" gives 12, and a null Tag gives -1. A Tag that is not a
            // string becomes a null string and converts to 0. A string that cannot convert is
            // logged and gives -1.
            try
            {
                Object o = im.Tag;
                if (o != null)
                {
                    return Convert.ToInt32(o as String);
                }
                return -1;
            }
            catch (Exception e)
            {
                Log.LogMessage("exam.serializeHelper", LogLevel.Backend, "Exception GetIdFromImage error={0}", e.ToString());
                return -1;
            }
        }

        /// <summary>
        /// Writes the color as six hex digits RRGGBB and drops alpha: R=255, G=128, B=0 becomes
        /// "FF8000".
        /// </summary>
        public static void XMLSerializeColorAsAttrib(Color c, string szElementName, XmlWriter writer)
        {
            StringBuilder colourDetails = new StringBuilder();
            colourDetails.Append(c.R.ToString("X2"));
            colourDetails.Append(c.G.ToString("X2"));
            colourDetails.Append(c.B.ToString("X2"));
            writer.WriteAttributeString(szElementName, colourDetails.ToString());
        }

        /// <summary>
        /// Uses the same encoding for each color and joins them with commas, so two colors give,
        /// for example, "FF8000,0000FF".
        /// </summary>
        public static void XMLSerializeColorArrayAsAttrib(Color[] ca, string szElementName, XmlWriter writer)
        {
            StringBuilder colourDetails = new StringBuilder();
            foreach (Color c in ca)
            {
                if (colourDetails.Length > 0) colourDetails.Append(',');
                colourDetails.Append(c.R.ToString("X2"));
                colourDetails.Append(c.G.ToString("X2"));
                colourDetails.Append(c.B.ToString("X2"));
            }
            writer.WriteAttributeString(szElementName, colourDetails.ToString());
        }

        public static Color XMLDeserializeColorFromString(string szValue)
        {
            // Prefixing "ff" restores full opacity: "FF8000" parses as 0xFFFF8000, which FromArgb
            // reads as alpha 255, red 255, green 128, blue 0. Invalid hex throws.
            return Color.FromArgb(Int32.Parse("ff" + szValue, System.Globalization.NumberStyles.HexNumber));
        }

        public static Color[] XMLDeserializeColorArrayFromString(string szValue)
        {
            // following values are fixed from the xml definiton
            string[] parts = szValue.Split(',');
            List<Color> arrays = new List<Color>();
            foreach (string c in parts)
            {
                // Each part decodes as in XMLDeserializeColorFromString; the input is expected in
                // the comma-joined six-digit form written by XMLSerializeColorArrayAsAttrib.
                int intColor = Int32.Parse("ff" + c, System.Globalization.NumberStyles.HexNumber);
                arrays.Add(Color.FromArgb(intColor));
            }

            return arrays.ToArray();
        }

        public static void XMLSerializeFontAsAttrib(Font f, string szElementName, XmlWriter writer)
        {
            string szFont = FontXmlConverter.ConvertToString(f);
            writer.WriteAttributeString(szElementName, szFont);
        }

        public static Font XMLDeserializeFontFromSz(string sz)
        {
            return FontXmlConverter.ConvertToFont(sz);
        }

        /// <summary>
        /// Points become "x,y" pairs joined by '^', so (1,2) and (3,4) give "1,2^3,4". A null list
        /// gives an empty string, which the reader turns back into an empty list.
        /// </summary>
        public static string getDelimitedStringFromPointList(List<Point> points)
        {
            if (points == null) return "";
            StringBuilder sb = new StringBuilder();
            foreach (Point p in points)
            {
                if (sb.Length > 0) sb.Append(SEP_PROG2);
                sb.Append(p.X);
                sb.Append(SEP_PROG1);
                sb.Append(p.Y);
            }

            return sb.ToString();
        }

        public static List<Point> getPointListFromDelimitedString(string value)
        {
            List<Point> pts = new List<Point>();
            if (!String.IsNullOrEmpty(value))
            {
                string[] str = value.Split(SEP_PROG2);

                foreach (string sz in str)
                {
                    // Segments that do not split into exactly two parts are skipped rather than
                    // rejected; non-numeric coordinates still throw.
                    string[] xy = sz.Split(SEP_PROG1); // has to be "x,y"
                    if (xy.Length == 2)
                        pts.Add(new Point(Convert.ToInt32(xy[0]), Convert.ToInt32(xy[1])));
                }
            }

            return pts;
        }

        /// <summary>
        /// Integers are joined by commas, so 4, 7 and 9 give "4,7,9"; a null list gives an empty
        /// string.
        /// </summary>
        public static string getDelimitedStringFromIntList(List<int> attachments)
        {
            if (attachments == null) return "";
            StringBuilder sb = new StringBuilder();
            foreach (int i in attachments)
            {
                if (sb.Length > 0) sb.Append(SEP_PROG1);
                sb.Append(i);
            }

            return sb.ToString();
        }

        public static List<int> getIntListFromDelimitedString(string value)
        {
            List<int> temp = new List<int>();

            if (!String.IsNullOrEmpty(value))
            {
                string[] split = value.Split(SEP_PROG1);

                // Any non-numeric entry throws, including an empty entry left by a doubled or
                // trailing comma.
                foreach (string sz in split)
                    temp.Add(Convert.ToInt32(sz));
            }

            return temp;
        }

        /// <summary>
        /// Uses the same comma-joined format as getDelimitedStringFromIntList;
        /// getuintListFromDelimitedString reads it back.
        /// </summary>
        public static string getDelimitedStringFromuintList(List<uint> attachments)
        {
            StringBuilder sb = new StringBuilder();
            foreach (uint i in attachments)
            {
                if (sb.Length > 0) sb.Append(SEP_PROG1);
                sb.Append(i);
            }

            return sb.ToString();
        }

        /// <summary>
        /// Each entry becomes the key, '^', the value as UTF-8 base64, then ','. For example, {5:
        /// "ab"} gives "5^YWI=,". Encoding the value keeps separators inside it from breaking the
        /// format.
        /// </summary>
        public static string getstringFROM_Dct_uint_string(Dictionary<uint, string> value)
        {
            StringBuilder sb = new StringBuilder();
            foreach (KeyValuePair<uint, string> kvp in value)
            {
                sb.Append(kvp.Key);
                sb.Append(SerializeHelper.SEP_PROG2);
                sb.Append(StrToBase64Str(kvp.Value));
                sb.Append(SerializeHelper.SEP_PROG1);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Reads the Images/img fragment written by getImageListAsString, decoding every node named
        /// img. An empty img element gives no bytes and is skipped. A null input gives an empty
        /// list.
        /// </summary>
        public static List<Image> getImageList(string value)
        {
            List<Image> toReturn = new List<Image>();

            if (value != null)
            {

                using (XmlReader r = XmlReader.Create(new StringReader(value)))
                {
                    while (r.Read())
                    {
                        if (r.Name == "img")
                        {
                            byte[] arrImg = Convert.FromBase64String(r.ReadString());
                            if (arrImg.Length > 0)
                            {
                                Image img = Image.FromStream(new MemoryStream(arrImg));
                                toReturn.Add(img);
                            }
                        }
                    }
                }
            }

            return toReturn;

        }

        /// <summary>
        /// Saves each image as PNG and writes it as base64 in an img element, all inside one Images
        /// element. Fragment conformance means no XML declaration is written.
        /// </summary>
        public static string getImageListAsString(List<Image> lst)
        {
            StringBuilder sb = new StringBuilder();



            XmlWriterSettings settings = new XmlWriterSettings();
            settings.ConformanceLevel = ConformanceLevel.Fragment;

            using (XmlWriter w = XmlWriter.Create(sb, settings))
            {

                w.WriteStartElement("Images");
                foreach (Image i in lst)
                {
                    w.WriteStartElement("img");
                    using (MemoryStream ms = new MemoryStream())
                    {
                        i.Save(ms, SerializeImageFormat);
                        w.WriteValue(Convert.ToBase64String(ms.ToArray()));
                    }
                    w.WriteEndElement();
                }
                w.WriteEndElement();
            }


            return sb.ToString();
        }

        public static Dictionary<uint, string> getDCT_uint_string(string value)
        {
            Dictionary<uint, string> toReturn = new Dictionary<uint, string>();

            if (value != null)
            {

                // The trailing comma after each entry leaves an empty last segment, which is
                // skipped. A duplicate key makes Add throw, and a segment without '^' fails at
                // parts[1].
                foreach (string ss in value.Split(SEP_PROG1))
                {
                    if (!String.IsNullOrEmpty(ss))
                    {
                        string[] parts = ss.Split(SEP_PROG2);
                        uint iKeyStrokes = UInt32.Parse(parts[0]);
                        string szKeyStrokes = SerializeHelper.Base64StrToString(parts[1]);
                        toReturn.Add(iKeyStrokes, szKeyStrokes);
                    }
                }
            }

            return toReturn;
        }
        public static List<uint> getuintListFromDelimitedString(string value)
        {
            List<uint> temp = new List<uint>();

            if (!String.IsNullOrEmpty(value))
            {
                string[] split = value.Split(SEP_PROG1);

                // UInt32.Parse throws on an empty, negative or non-numeric entry.
                foreach (string sz in split)
                    temp.Add(UInt32.Parse(sz));
            }
            return temp;
        }

        /// <summary>
        /// Writes points as "x^y" joined by commas, the reverse of the separators used for Point
        /// lists: (1.5,2) and (3,4.25) give "1.5^2,3^4.25". Invariant culture keeps the decimal
        /// separator a '.', so it can never clash with the comma between entries.
        /// </summary>
        public static void XMLSerializePointFArray(XmlWriter writer, string szAttributeName, PointF[] value)
        {
            StringBuilder szVal = new StringBuilder();
            foreach (PointF p in value)
            {
                if (szVal.Length > 0) szVal.Append(',');
                szVal.Append(p.X.ToString(System.Globalization.CultureInfo.InvariantCulture));
                szVal.Append('^');
                szVal.Append(p.Y.ToString(System.Globalization.CultureInfo.InvariantCulture));
            }
            writer.WriteAttributeString(szAttributeName, szVal.ToString());
        }

        public static void XMLSerializeIntArray(XmlWriter writer, string szAttributeName, int[] value)
        {
            StringBuilder szVal = new StringBuilder();
            foreach (int i in value)
            {
                if (szVal.Length > 0) szVal.Append(',');
                szVal.Append(i);
            }
            writer.WriteAttributeString(szAttributeName, szVal.ToString());
        }

        /// <summary>
        /// Entries that fail Int32.TryParse are dropped: "7,x,9," gives 7 and 9.
        /// </summary>
        public static List<int> XMLDeserializeIntArray(string value)
        {
            List<int> lstRet = new List<int>();
            // Have to manually check each val to protect from invalid constructing e.g "1,3.2,4.6,"
            foreach (string sz in value.Split(','))
            {
                int toGetNum;
                if (Int32.TryParse(sz, out toGetNum)) lstRet.Add(toGetNum);
            }
            return lstRet;
        }

        /// <summary>
        /// Reads the format written by XMLSerializePointFArray, using invariant culture. Each entry
        /// must contain a '^', or indexing parts[1] throws.
        /// </summary>
        public static PointF[] XMLDeserializePointArray(string value)
        {
            List<PointF> lstPointF = new List<PointF>();
            foreach (string sz in value.Split(','))
            {
                string[] parts = sz.Split('^');
                lstPointF.Add(new PointF((float)Convert.ToDouble(parts[0], System.Globalization.CultureInfo.InvariantCulture), (float)Convert.ToDouble(parts[1], System.Globalization.CultureInfo.InvariantCulture)));
            }
            return lstPointF.ToArray();
        }



        /// <summary>
        /// Encodes the string as UTF-8, then as base64: "ab" gives "YWI=".
        /// </summary>
        public static string StrToBase64Str(string str)
        {
            UTF8Encoding Foo = new UTF8Encoding();
            return Convert.ToBase64String(Foo.GetBytes(str));
        }

        public static void XmlEncodeThenSerializeStringToAttrib(string attName, string szValue, XmlWriter writer)
        {
            writer.WriteAttributeString(attName, StrToBase64Str(szValue));
        }

        /// <summary>
        /// Before decoding, logs the input and each character's code at Serialize level; for
        /// example, "QQ==" is logged as 81,81,61,61, and decodes to "A". Invalid base64 throws a
        /// FormatException.
        /// </summary>
        public static string Base64StrToString(string B64Str)
        {
            StringBuilder strUniInts = new StringBuilder();
            System.CharEnumerator B64StrEnumeratr=B64Str.GetEnumerator();
            while(B64StrEnumeratr.MoveNext())
            {
                strUniInts.Append((int)B64StrEnumeratr.Current);
                strUniInts.Append(",");
            }
            Log.LogMessage("exam.serilize", LogLevel.Serialize, "str from B64Str={0} Length = {1} raw = {2}",B64Str,B64Str.Length,strUniInts.ToString());
            UTF8Encoding Foo = new UTF8Encoding();
            return Foo.GetString(Convert.FromBase64String(B64Str));
        }
    }
}
