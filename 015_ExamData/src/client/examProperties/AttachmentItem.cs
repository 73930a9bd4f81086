/*
 * Holds one exam attachment and moves it between disk, in-memory images, XML and a compact binary
 * form. The attachment consists of its kind, a bare file name, an optional temp name, image
 * dimensions and the file's bytes. Bytes come in through readInFile or readInImage and leave
 * through saveRawFileTo, getImageObject, the icon and thumbnail helpers, or GetByteArray. The XML
 * methods write only metadata, so the bytes travel in the binary form. GetByteArray writes the
 * header from getHeaderAsByteArray followed by the payload from getRawFileAsByteArray, and
 * CreateFromByteArray reads them back in that order. The header leaves a sized placeholder array
 * that tells the payload reader how many bytes to take.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Xml;
using utils;

namespace examdata.client.examProperties
{
    /// <summary>
    /// class AttachmentItem has no notification support - 
    /// use updatemeinstore in exam after any .set() call..
    /// </summary>
    public class AttachmentItem : ITaltetraSerializer
    {
        public const string XML_ClassTag = "AttachItem";
        public const string XML_TypeTag = "Type";
        public const string XML_FileTag = "File";
        public const string XML_TempFileTag = "TempFile";
        public const string XML_RawFileTag = "RawFile";
        public const string XML_SizeTag = "Size";
        /// <summary>
        /// Stays UInt32.MaxValue until SetID or the ID constructor assigns a value; it is written
        /// into the binary header but not into the XML.
        /// </summary>
        private uint myID = UInt32.MaxValue;

        public UInt32 GetID()
        {
            return myID;
        }

        public void SetID(UInt32 val)
        {
            myID = val;
        }

        /// <summary>
        /// Copies the metadata and the rawFile array reference, so the clone shares the same byte
        /// array with this item; the ID is not copied, leaving the clone at UInt32.MaxValue.
        /// </summary>
        public AttachmentItem Clone()
        {
            AttachmentItem ret = new AttachmentItem();

            ret.rawFile = rawFile;
            ret.AttachType = AttachType;
            ret.size = size;
            ret.TempFileName = TempFileName;
            ret.FileName = FileName;

            return ret;
        }

        public AttachmentItem()
        {
        }

        public AttachmentItem(UInt32 ID)
        {
            myID = ID;
        }

        /// <summary>
        /// AttachType is set before readInFile because that method uses it to decide whether to
        /// decode the bytes as an image and record its size; FileInfo.Name reduces the path to its
        /// last segment.
        /// </summary>
        public static AttachmentItem GetSoloAttachItem(AttachmentType AttType, String fName)
        {
            AttachmentItem ai = new AttachmentItem();

            ai.AttachType = AttType;
            FileInfo myFileInfo = new FileInfo(fName);
            ai.FileName = myFileInfo.Name;
            ai.readInFile(fName);

            return ai;
        }

        /// <summary>
        /// Loads the bytes only when the path is non-null and exists, otherwise rawFile keeps its
        /// previous contents; for IMAGE items the bytes are then decoded just to read the pixel
        /// dimensions into size.
        /// </summary>
        public void readInFile(String fName)
        {
            if (fName != null && File.Exists(fName))
            {
                rawFile = Helper.FileReadAllBytesSafe(fName);
            }

            if (AttachType == AttachmentType.IMAGE)
            {
                MemoryStream ms2 = new MemoryStream(rawFile);
                Image img = Image.FromStream(ms2);

                size = img.Size;
            }
        }

        /// <summary>
        /// Stores the image's dimensions and re-encodes it in SerializeHelper.SerializeImageFormat,
        /// so rawFile holds that format's bytes rather than those of whatever format the image was
        /// loaded from.
        /// </summary>
        public void readInImage(Image im)
        {
            size = im.Size;
            MemoryStream ms = new MemoryStream();
            im.Save(ms, SerializeHelper.SerializeImageFormat);
            rawFile = ms.ToArray();
        }

        private byte[] _rawFile;
        private string _fileName;

        public byte[] rawFile
        {
            get => _rawFile;
            set => _rawFile = value;
        }

        public AttachmentType AttachType { get; set; }
        public Size size { get; set; }
        public string TempFileName { get; set; }

        /// <summary>
        /// Keeps only the last path segment so a stored name carries no directory; on Windows
        /// "C:\docs\plan.png" becomes "plan.png", and "." or ".." become empty. The value must not
        /// be null, since LastIndexOf is called on it.
        /// </summary>
        public string FileName
        {
            get => _fileName;
            set
            {
                // Takes whichever of the platform's two separator characters appears last;
                // LastIndexOf gives -1 for an absent one, so Math.Max yields -1 only when neither
                // is present.
                int sepIndex = Math.Max(value.LastIndexOf(Path.DirectorySeparatorChar), value.LastIndexOf(Path.AltDirectorySeparatorChar));
                if (sepIndex != -1)
                {
                    _fileName = value.Substring(sepIndex + 1);
                }
                else
                {
                    _fileName = value;
                }
                if (_fileName == "." || _fileName == "..")
                {
                    _fileName = string.Empty;
                }
            }
        }

        public override string ToString()
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();

            sb.Append("id=");
            sb.Append(myID);
            sb.Append("filename=");
            sb.Append(_fileName);
            sb.Append(" type=");
            sb.Append(AttachType);
            sb.Append(" size=");
            sb.Append(size);
            sb.Append(" tempname=");
            sb.Append(TempFileName);

            sb.Append(" rawfile-");
            if (rawFile != null)
            {
                sb.Append("len=");
                sb.Append(rawFile.Length);
                // Bytes 1, 3 and 8 act as a short content fingerprint for comparing log lines; the
                // length check keeps index 8 in range.
                if (rawFile.Length > 8)
                {
                    sb.Append(" raw=");
                    sb.Append(rawFile[1] + "~" + rawFile[3] + "~" + rawFile[8]);
                }
            }
            else
            {
                sb.Append("null");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Decodes a fresh Image from rawFile on each call; non-image items and items without bytes
        /// give null.
        /// </summary>
        public Image getImageObject()
        {
            if (AttachType == AttachmentType.IMAGE)
            {
                //Create a new image holder
                if (rawFile != null)
                {
                    MemoryStream ms = new MemoryStream(rawFile);
                    return Image.FromStream(ms);
                }
            }
            return null;
        }

        /// <summary>
        /// Gets the shell icon associated with the file by writing the bytes to a temp file named
        /// icon_ plus FileName, extracting its icon and deleting the file. Any failure, such as a
        /// null rawFile or an unwritable path, is logged and returns null.
        /// </summary>
        public Icon getFileIcon()
        {
            try
            {
                string tmpFilename = Path.GetTempPath() + "icon_" + FileName;
                Log.LogMessage("exam.attachmentitem", LogLevel.L_VERBOSE, "geticon - from tempfile={0}", tmpFilename);
                File.WriteAllBytes(tmpFilename, rawFile);
                Icon retIcon = System.Drawing.Icon.ExtractAssociatedIcon(tmpFilename);
                File.Delete(tmpFilename);

                return retIcon;
            }
            catch (Exception ex)
            {
                Log.LogMessage("AttachmentItem", LogLevel.L_ERROR, "Error in getFileIcon ex={0}", ex.ToString());
                return null;
            }
        }

        /// <summary>
        /// A lighter element than XmlSerialize, without the temp file name; size is written as
        /// "width,height", so 640 by 480 becomes "640,480".
        /// </summary>
        internal void GetSummaryXML(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_TypeTag, AttachType.ToString());
            writer.WriteAttributeString(XML_FileTag, FileName);
            writer.WriteAttributeString(XML_SizeTag, size.Width + "," + size.Height);

            writer.WriteEndElement();
        }

        /// <summary>
        /// Writes only metadata attributes; rawFile is not part of the XML and has to be carried by
        /// the binary form.
        /// </summary>
        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_TypeTag, AttachType.ToString());
            writer.WriteAttributeString(XML_FileTag, FileName);
            writer.WriteAttributeString(XML_TempFileTag, TempFileName);
            writer.WriteAttributeString(XML_SizeTag, size.Width + "," + size.Height);

            writer.WriteEndElement();
        }

        /// <summary>
        /// Scans from the reader's current node to the end of the input; every AttachItem element
        /// met overwrites the matching properties, and unknown attributes are ignored.
        /// </summary>
        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            do
            {
                string name = reader.Name;
                string value = reader.Value;
                if (name == XML_ClassTag)
                {
                    if (reader.HasAttributes)
                    {
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case XML_TypeTag:
                                    // Enum.Parse throws on a name that is not an AttachmentType
                                    // member, and nothing here catches it.
                                    AttachType = (AttachmentType)Enum.Parse(typeof(AttachmentType), reader.Value);
                                    break;

                                case XML_FileTag:
                                    FileName = reader.Value;
                                    break;

                                case XML_TempFileTag:
                                    TempFileName = reader.Value;
                                    break;

                                case XML_SizeTag:
                                    string[] splitSize = reader.Value.Split(new char[] { ',' });
                                    // A size value without a comma is skipped, leaving size
                                    // unchanged; "640,480" splits into two parts and becomes
                                    // Size(640, 480).
                                    if (splitSize.Length > 1)
                                    {
                                        size = new Size(Convert.ToInt32(splitSize[0]), Convert.ToInt32(splitSize[1]));
                                    }
                                    break;

                                default:
                                    break;
                            }
                        }

                        reader.MoveToElement(); //Moves the reader back to the element node.
                    }
                }
            }
            while (reader.Read());
        }

        /// <summary>
        /// A path ending in the directory separator is treated as a folder, created if needed, with
        /// the stored file name appended. Any other path is the target file itself: an existing
        /// file there is deleted first, otherwise its parent folder is created. The bytes are then
        /// written and the final path returned, so "C:\tmp\" with FileName "a.pdf" gives
        /// "C:\tmp\a.pdf".
        /// </summary>
        public string saveRawFileTo(string filePath)
        {
            if (filePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                //check dir exists
                if (!Directory.Exists(filePath))
                {
                    Directory.CreateDirectory(filePath);
                }
                filePath = filePath + _fileName;
            }
            else
            {
                //if existing file delete it
                if (File.Exists(filePath))
                {
                    File.Delete(filePath);
                }
                else
                {
                    // else check directory exists - and create
                    if (!Directory.Exists(Path.GetDirectoryName(filePath)))
                    {
                        Directory.CreateDirectory(Path.GetDirectoryName(filePath));
                    }
                }
            }

            Log.LogMessage("exam.attacmentitem", LogLevel.L_VERBOSE, "runFile - write to and run from={0}", filePath);
            File.WriteAllBytes(filePath, rawFile);

            return filePath;
        }

        /// <summary>
        /// Produces the header that CreateFromHeaderByteArray reads, each field followed by one
        /// zero byte. The fields are the ID, the UTF-16 name length, the name bytes, the payload
        /// length, the type as Int32, then width and height. Its size is 31 bytes plus the name
        /// bytes; "a.txt" encodes to 10 bytes, giving 41. Failures are logged and yield null.
        /// </summary>
        public byte[] getHeaderAsByteArray()
        {
            try
            {
                Log.LogMessage("exam.attachmentitem", LogLevel.L_VERBOSE, "getHeaderAsByteArray()");
                using (MemoryStream ms = new MemoryStream())
                {
                    using (BinaryWriter sw = new BinaryWriter(ms))
                    {
                        System.Text.UnicodeEncoding wr = new System.Text.UnicodeEncoding();

                        // Assigning through the property turns a missing name into an empty
                        // string, so the length field is 0 rather than an exception being raised.
                        if (FileName == null)
                        {
                            FileName = string.Empty;
                        }
                        byte[] fileNameBytes = wr.GetBytes(FileName);
                        byte[] idBytes = BitConverter.GetBytes(GetID());
                        // The payload length stays 0 when there are no bytes; the reader then
                        // allocates an empty placeholder and reads nothing before the trailing
                        // zero.
                        byte[] tmpRawBytes = BitConverter.GetBytes((UInt32)0);
                        byte[] tmpTypeBytes = BitConverter.GetBytes((Int32)AttachType);
                        byte[] tmpWidthBytes = BitConverter.GetBytes(size.Width);
                        byte[] tmpHeightBytes = BitConverter.GetBytes(size.Height);

                        if (rawFile != null)
                        {
                            tmpRawBytes = BitConverter.GetBytes(rawFile.Length);
                        }

                        sw.Write(idBytes);
                        sw.Write((byte)0);

                        sw.Write(BitConverter.GetBytes(fileNameBytes.Length));
                        sw.Write((byte)0);
                        sw.Write(fileNameBytes);
                        sw.Write((byte)0);

                        sw.Write(tmpRawBytes);
                        sw.Write((byte)0);

                        sw.Write(tmpTypeBytes);
                        sw.Write((byte)0);

                        sw.Write(tmpWidthBytes);
                        sw.Write((byte)0);

                        sw.Write(tmpHeightBytes);
                        sw.Write((byte)0);

                        return ms.ToArray();
                    }
                }
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.attachmentItem", LogLevel.L_CRITICAL, "FAILED to create header bytearray from attachment error={0}", ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Writes the file bytes followed by one zero byte, which ReadRawFileFromByteArray consumes
        /// after the payload; with no bytes the result is that single zero byte.
        /// </summary>
        public byte[] getRawFileAsByteArray()
        {
            try
            {
                Log.LogMessage("exam.attachmentitem", LogLevel.L_VERBOSE, "getRawFileAsByteArray()");
                using (MemoryStream ms = new MemoryStream())
                {
                    using (BinaryWriter sw = new BinaryWriter(ms))
                    {
                        if (rawFile != null)
                        {
                            sw.Write(rawFile);
                        }
                        sw.Write((byte)0);
                        return ms.ToArray();
                    }
                }
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.attachmentItem", LogLevel.L_CRITICAL, "FAILED to create bytearray from rawFile error={0}", ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Reads the fields in the order getHeaderAsByteArray wrote them, skipping each separator
        /// byte. rawFile is set to a zeroed array of the payload length so ReadRawFileFromByteArray
        /// knows how many bytes to take next. Any exception is logged and null is returned.
        /// </summary>
        public static AttachmentItem CreateFromHeaderByteArray(BinaryReader sw)
        {
            try
            {
                Log.LogMessage("exam.attachmentitem.load", LogLevel.L_VERBOSE, "CreateFromHeaderByteArray()");
                System.Text.UnicodeEncoding wr = new System.Text.UnicodeEncoding();

                UInt32 tmpID = BitConverter.ToUInt32(sw.ReadBytes(4), 0);
                sw.ReadByte();

                int sizeOfFileName = BitConverter.ToInt32(sw.ReadBytes(4), 0);
                sw.ReadByte();
                CheckLengthInStream(sw, sizeOfFileName);
                byte[] filenameBytes = sw.ReadBytes(sizeOfFileName);
                string tmpFileName = wr.GetString(filenameBytes);
                sw.ReadByte();

                int sizeOfRaw = BitConverter.ToInt32(sw.ReadBytes(4), 0);
                sw.ReadByte();
                CheckLengthInStream(sw, sizeOfRaw);

                AttachmentType tmpAType = (AttachmentType)BitConverter.ToInt32(sw.ReadBytes(4), 0);
                sw.ReadByte();

                byte[] tmpWidthBytes = sw.ReadBytes(4);
                sw.ReadByte();
                byte[] tmpHeightBytes = sw.ReadBytes(4);
                Size tmpSize = new Size(BitConverter.ToInt32(tmpWidthBytes, 0), BitConverter.ToInt32(tmpHeightBytes, 0));
                sw.ReadByte();

                return new AttachmentItem(tmpID) { FileName = tmpFileName, AttachType = tmpAType, size = tmpSize, rawFile = new byte[sizeOfRaw] };
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.attachmentItem.load", LogLevel.L_VERBOSE, "Exception reading in binary header ex={0}", ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Throws InvalidDataException when length is negative or, for a seekable stream, exceeds
        /// Length minus Position, which runs before ReadBytes would allocate it; a non-seekable
        /// stream only gets the negative check.
        /// </summary>
        private static void CheckLengthInStream(BinaryReader sw, int length)
        {
            Stream baseStream = sw.BaseStream;
            if (length < 0 || (baseStream.CanSeek && length > baseStream.Length - baseStream.Position))
            {
                throw new InvalidDataException(String.Format("length {0} out of range", length));
            }
        }

        /// <summary>
        /// Must follow CreateFromHeaderByteArray on the same reader: the length of the placeholder
        /// rawFile decides how many bytes are read, then the zero byte after the payload is
        /// skipped. ReadBytes returns fewer bytes if the stream ends early; exceptions are logged,
        /// not thrown.
        /// </summary>
        public void ReadRawFileFromByteArray(BinaryReader sw)
        {
            try
            {
                Log.LogMessage("exam.attachmentitem", LogLevel.L_VERBOSE, "ReadRawFileFromByteArray()");

                if (rawFile != null)
                {
                    rawFile = sw.ReadBytes(rawFile.Length);
                }
                else
                {
                    Log.LogMessage("exam.attachmentitem", LogLevel.L_VERBOSE, "{0} filename={1} ERROR rawFile null", myID, FileName);
                }
                sw.ReadByte();
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.attachmentItem", LogLevel.L_VERBOSE, "Exception reading in rawFile ex={0}", ex.ToString());
            }
        }

        /// <summary>
        /// Concatenates header and payload into the single layout CreateFromByteArray expects;
        /// returns null if writing fails.
        /// </summary>
        public byte[] GetByteArray()
        {
            byte[] retBytes = null;
            try
            {
                using (MemoryStream ms = new MemoryStream())
                {
                    using (BinaryWriter sw = new BinaryWriter(ms))
                    {
                        System.Text.UnicodeEncoding wr = new System.Text.UnicodeEncoding();

                        Log.LogMessage("exam.attachmentitem", LogLevel.L_VERBOSE, "write out file server id={0}", GetID());
                        //file ID
                        Log.LogMessage("exam.attachmentitem", LogLevel.L_EXTRA, "write header=" + ToString());
                        byte[] header = getHeaderAsByteArray();
                        sw.Write(header);
                        Log.LogMessage("exam.attachmentitem", LogLevel.L_EXTRA, "write RAW=" + ToString());
                        byte[] rawFileBytes = getRawFileAsByteArray();
                        sw.Write(rawFileBytes);
                        retBytes = ms.ToArray();
                    }
                }
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.Attachmentitem", LogLevel.L_CRITICAL, "attachmentitem FAILED to create bytearray from attachment ids error={0}", ex.ToString());
            }
            return retBytes;
        }

        /// <summary>
        /// Reverses GetByteArray, header first and then payload from the same reader, over a
        /// read-only wrap of the array.
        /// </summary>
        public static AttachmentItem CreateFromByteArray(byte[] file)
        {
            using (MemoryStream ms = new MemoryStream(file, false))
            {
                using (BinaryReader sw = new BinaryReader(ms))
                {
                    System.Text.UnicodeEncoding wr = new System.Text.UnicodeEncoding();

                    AttachmentItem item = CreateFromHeaderByteArray(sw);
                    Log.LogMessage("exam.attachmentitem", LogLevel.L_EXTRA, "basic loaded2=" + item.ToString());
                    item.ReadRawFileFromByteArray(sw);
                    Log.LogMessage("exam.attachmentitem", LogLevel.L_EXTRA, "post-read RAW=" + item.ToString());
                    return item;
                }
            }
        }

        /// <summary>
        /// Image items yield an 80 by 60 thumbnail of the decoded bytes and other items yield the
        /// associated file icon as a bitmap; either path logs and returns null when there is
        /// nothing to show.
        /// </summary>
        public Image getThumbnailIcon()
        {
            if (AttachType == AttachmentType.IMAGE)
            {
                if (rawFile != null)
                {
                    //Create a new image holder
                    MemoryStream ms = new MemoryStream(rawFile);
                    //Return a thumnail.
                    return Image.FromStream(ms).GetThumbnailImage(80, 60, null, new IntPtr());
                }
                else
                {
                    Log.LogMessage("exam.attachmentitem", LogLevel.L_ERROR, "GetThumbnail from image - rawfile of id={0} is null", GetID());
                }
            }
            else
            {
                Icon ico = getFileIcon();
                if (ico != null)
                {
                    return ico.ToBitmap();
                }
                else
                {
                    Log.LogMessage("exam.attachmentitem", LogLevel.L_ERROR, "GetThumbnail from file - rawfile of id={0} icon is null", GetID());
                }
            }

            return null;
        }
    }
}
