/*
 * Saves and loads objects as XML, either as plain text or wrapped in an encrypted binary envelope.
 * An encrypted write turns the object into XML bytes and can compress them. It then encrypts them
 * with Rijndael, using a key and IV computed from fixed seeds, and stores the ciphertext in an
 * EncryptedObject written with BinaryFormatter. Reads undo these steps in reverse order, so the
 * encrypt and compress flags given to a read must match those used for the write. The key and IV
 * loops appear in every method that encrypts or decrypts, and all copies must stay identical for
 * data to round-trip.
 */
using System;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using System.IO;
using System.Security.Cryptography;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;

namespace utils
{
    public class XMLSerialize
    {
        /// <summary>
        /// Taken only around the plain-XML write in FileSerialize; encrypted writes and all reads
        /// run without it.
        /// </summary>
        static object oLockFileSrlz = new object();

        /// <summary>
        /// Limits BinaryFormatter to EncryptedObject: any other type name in the stream makes
        /// BindToType throw SerializationException instead of creating that type.
        /// </summary>
        sealed class EncryptedObjectBinder : SerializationBinder
        {
            public override Type BindToType(string assemblyName, string typeName)
            {
                // Only the full type name is compared and assemblyName is ignored, so a matching
                // name from any assembly binds to the local EncryptedObject.
                if (typeName == typeof(EncryptedObject).FullName)
                    return typeof(EncryptedObject);
                throw new SerializationException("Unexpected type in encrypted data: " + typeName);
            }
        }

        /// <summary>
        /// Writes obj as XML of type t to WriteFile. When encryptFile is false the output is plain
        /// XML text and compress is ignored. When it is true, the XML bytes are optionally
        /// compressed, then encrypted, and the file holds a BinaryFormatter-serialized
        /// EncryptedObject that FileDeserialize reads back with the same two flags.
        /// </summary>
        public static void FileSerialize(string WriteFile, object obj, Type t, bool encryptFile, bool compress)
        {
            if (!encryptFile)
            {
                lock (oLockFileSrlz) 
                {
                    if (File.Exists(WriteFile))
                        File.Delete(WriteFile);
                    XmlSerializer xmlSerializer = new XmlSerializer(t);
                    TextWriter txtWriter = new StreamWriter(WriteFile);
                    xmlSerializer.Serialize(txtWriter, obj);
                    txtWriter.Flush();
                    txtWriter.Close();
                    txtWriter.Dispose();
                    txtWriter = null;
                }
            }
            else
            {
                // FileMode.Create creates or truncates the file, so the encrypted path needs no
                // separate delete.
                FileStream binWriter = new FileStream(WriteFile, FileMode.Create, FileAccess.ReadWrite);
                XmlSerializer xmlSerializer = new XmlSerializer(t);
                MemoryStream memoryStream = new MemoryStream();
                xmlSerializer.Serialize(memoryStream, obj);

                // MemoryStream.ToArray still returns the written bytes after Close, so closing
                // first loses nothing.
                memoryStream.Close();
                byte[] buffer = memoryStream.ToArray();
                // Both arrays are 32 bytes: a 256-bit key, and an IV that must match the 256-bit
                // block size set below.
                byte[] key = new byte[32];
                byte[] iv = new byte[32];
                // The generator states start from fixed seeds, so every run yields the same key
                // and IV; the deserialize methods recompute them with identical loops.
                int m_w = 384984942;
                int m_z = 564664549;
                for (int i = 0; i < 32; ++i)
                {
                    // Each state takes its low 16 bits times a multiplier, plus its high 16 bits.
                    m_z = 36969 * (m_z & 65535) + (m_z >> 16);
                    m_w = 18000 * (m_w & 65535) + (m_w >> 16);
                    // + binds tighter than &, so the sum is masked; 0x1FE00 keeps bits 9 to 16 and
                    // the shift brings them down to one byte. For example, a sum of 0x12345 masks
                    // to 0x12200, and 0x12200 >> 9 is 145.
                    key[i] = (byte)(((m_z << 16) + m_w & 0x1FE00) >> 9);
                }
                // The IV loop continues from the state the key loop left rather than reseeding;
                // swapping the two loops would swap key and IV and make existing files unreadable.
                for (int i = 0; i < 32; ++i)
                {
                    m_z = 36969 * (m_z & 65535) + (m_z >> 16);
                    m_w = 18000 * (m_w & 65535) + (m_w >> 16);
                    iv[i] = (byte)(((m_z << 16) + m_w & 0x1FE00) >> 9);
                }
                Rijndael rijndael = Rijndael.Create();
                // BlockSize must be set before IV, because Rijndael's default 128-bit block would
                // reject a 32-byte IV.
                rijndael.BlockSize = 256;

                rijndael.Key = key;
                rijndael.IV = iv;

                // Compression runs on the plaintext before encryption, and readers decrypt before
                // decompressing, so compress must match on both sides.
                if (compress)
                    buffer = Compression.CompressByte(buffer);

                memoryStream = new MemoryStream();
                // The default CBC mode with PKCS7 padding pads the ciphertext to the next multiple
                // of 32 bytes: 100 bytes of XML become 128, and exactly 96 also become 128,
                // because a full padding block is added.
                CryptoStream cryptoStream = new CryptoStream(memoryStream, rijndael.CreateEncryptor(),
                                                               CryptoStreamMode.Write);
                cryptoStream.Write(buffer, 0, buffer.Length);

                // Closing the CryptoStream writes the final padded block, so ToArray must come
                // after it or the last block is lost.
                cryptoStream.Close();
                // Wrapping the ciphertext makes the file a single BinaryFormatter object that
                // EncryptedObjectBinder accepts when read.
                obj = new EncryptedObject(memoryStream.ToArray());
                BinaryFormatter bw = new BinaryFormatter();
                bw.Serialize(binWriter, obj);
                binWriter.Close();
            }
        }

        /// <summary>
        /// Serializes obj as type t into a string through a StringWriter, whose UTF-16 encoding is
        /// what the XML declaration in the result names.
        /// </summary>
        public static string StringSerialize(object obj, Type t, bool encryptFile, bool compress)
        {
            if (!encryptFile)
            {
                StringBuilder stringBuilder = new StringBuilder();
                XmlSerializer xmlSerializer = new XmlSerializer(t);
                using (TextWriter textWriter = new StringWriter(stringBuilder))
                {
                    xmlSerializer.Serialize(textWriter, obj);
                    textWriter.Close();
                }
                return stringBuilder.ToString();
            }
            else
            { 
                return string.Empty;
            }
        }

        /// <summary>
        /// used to de serilaize both encrytpted and non encrypted xml
        /// </summary>
        /// <param name="data">string passed can be encrypted or simple xml for deserialization</param>
        /// <param name="t">type of object to be returned</param>
        /// <param name="encryptData">to determine if string is encrypted or not</param>
        /// <returns>object of type t</returns>
        public static object StringDeserialize(string data, Type t, bool encryptData,bool bCompress)
        {
            if (!encryptData)
            {
                // XmlSerializer reports malformed or mismatched XML as InvalidOperationException;
                // that is logged and rethrown as InvalidFileException, with the original as the
                // inner exception.
                try
                {
                    XmlSerializer xmlSerializer = new XmlSerializer(t);
                    object obj;
                    using (TextReader textReader = new StringReader(data))
                    {
                        obj = xmlSerializer.Deserialize(textReader);
                        textReader.Close();
                    }
                    return obj;
                }
                catch (InvalidOperationException eIO)
                {
                    Log.LogMessage("exam.XMLserialize", LogLevel.Backend, "Exception Deserializing string error={0}", eIO.ToString());
                    throw new InvalidFileException(ExamConstVariables.InvalidXMLFILE, eIO);
                }
            }
            else
            {
                object oEncryptedData=null;
                MemoryStream binReader = null;
                try
                {
                    // data is turned into bytes with Encoding.ASCII, one byte per character, to
                    // rebuild the BinaryFormatter stream.
                    using (binReader = new MemoryStream(Encoding.ASCII.GetBytes(data)))
                    {
                        BinaryFormatter bw = new BinaryFormatter();
                        // The binder must be set before Deserialize so that only EncryptedObject
                        // can come out of the stream.
                        bw.Binder = new EncryptedObjectBinder();
                        oEncryptedData = bw.Deserialize(binReader);

                        object obj = Convert.ChangeType(oEncryptedData, typeof(EncryptedObject));

                        // If this check fails, nothing is decrypted and the raw deserialized value
                        // is returned after the finally block.
                        if (obj is EncryptedObject)
                        {
                            byte[] buffer = (obj as EncryptedObject).EncryptedObj;
                            // Any failure from here on, whether key setup, decryption, a wrong
                            // compress flag or unreadable XML, is logged at Error and returns null
                            // instead of throwing.
                            try
                            {
                                // Same seeds and loops as FileSerialize; any change here must be
                                // repeated there and in FileDeserialize.
                                byte[] key = new byte[32];
                                byte[] iv = new byte[32];
                                int m_w = 384984942;
                                int m_z = 564664549;
                                for (int i = 0; i < 32; ++i)
                                {
                                    m_z = 36969 * (m_z & 65535) + (m_z >> 16);
                                    m_w = 18000 * (m_w & 65535) + (m_w >> 16);
                                    key[i] = (byte)(((m_z << 16) + m_w & 0x1FE00) >> 9);
                                }
                                for (int i = 0; i < 32; ++i)
                                {
                                    m_z = 36969 * (m_z & 65535) + (m_z >> 16);
                                    m_w = 18000 * (m_w & 65535) + (m_w >> 16);
                                    iv[i] = (byte)(((m_z << 16) + m_w & 0x1FE00) >> 9);
                                }

                                using (MemoryStream ms1 = new MemoryStream())
                                {
                                    Rijndael rijndael = Rijndael.Create();
                                    rijndael.BlockSize = 256;

                                    rijndael.Key = key;
                                    rijndael.IV = iv;

                                    // Decryption also writes through the CryptoStream; leaving the
                                    // using block flushes the last block and strips the padding
                                    // before ms1 is read.
                                    using (CryptoStream cryptoStream = new CryptoStream(ms1, rijndael.CreateDecryptor(),
                                                                                         CryptoStreamMode.Write))
                                    {
                                        cryptoStream.Write(buffer, 0, buffer.Length);
                                    }

                                    byte[] bytes = ms1.ToArray();

                                    // Decompression follows decryption, reversing the order used
                                    // when writing.
                                    if (bCompress)
                                        bytes = Compression.DecompressByte(bytes);

                                    using (MemoryStream ms = new MemoryStream(bytes))
                                    {
                                        XmlSerializer xs = new XmlSerializer(t);
                                        object temp = xs.Deserialize(ms);
                                        ms.Close();
                                        return temp;
                                    }
                                }
                            }
                            catch (Exception e)
                            {
                                Log.LogMessage("exam.XMLserialize", LogLevel.Error, "Exception decrypting string error={0}", e.ToString());
                                return null;
                            }
                        }
                    }
                }
                catch (InvalidOperationException eIO)
                {
                    // Only InvalidOperationException from the outer steps lands here; exceptions
                    // inside the decryption block are all taken by the inner catch.
                    Log.LogMessage("exam.XMLserialize", LogLevel.Backend, "Exception decrypting/decompressing string error={0}", eIO.ToString());
                    if (binReader != null) binReader.Close();
                    throw new InvalidFileException(ExamConstVariables.InvalidXMLFILE, eIO);
                }
                finally
                {
                    // The using block has already disposed the stream; any error from this second
                    // Close is ignored.
                    if (binReader != null)
                    {
                        try
                        {
                            binReader.Close();
                        }
                        catch
                        { }
                    }
                }
                return oEncryptedData;
            }
        }

        /// <summary>
        /// File-based counterpart of StringDeserialize, with the same flow and error handling.
        /// Plain XML is read from the path; an encrypted file is opened as a BinaryFormatter
        /// stream, decrypted with the shared key and IV, decompressed when compress is set, and
        /// parsed as type t. The parameter named File hides System.IO.File inside this method, so
        /// that class must be fully qualified here.
        /// </summary>
        public static object FileDeserialize(string File, Type t, bool encryptFile, bool compress)
        {
            if (!encryptFile)
            {
                try
                {
                    XmlSerializer xmlSerializer = new XmlSerializer(t);
                    // No lock is taken, so this read can overlap a plain write in FileSerialize.
                    using (TextReader txtReader = new StreamReader(File))
                    {
                        object obj = xmlSerializer.Deserialize(txtReader);
                        txtReader.Close();
                        return obj;
                    }
                }
                catch (InvalidOperationException eIO)
                {
                    Log.LogMessage("exam.XMLserialize", LogLevel.Backend, "Exception Deserializing exam file error={0}", eIO.ToString());
                    throw new InvalidFileException(ExamConstVariables.InvalidXMLFILE, eIO);
                }
            }
            else
            {
                object oEncryptedData = null;
                FileStream binReader = null;
                try
                {
                    // The file must exist: FileMode.Open throws FileNotFoundException, which is
                    // not an InvalidOperationException, so no catch block here handles it.
                    using(binReader = new FileStream(File, FileMode.Open, FileAccess.Read))
                    {
                        BinaryFormatter bw = new BinaryFormatter();
                        // As in StringDeserialize, the binder allows only EncryptedObject to be
                        // created from the file.
                        bw.Binder = new EncryptedObjectBinder();
                        oEncryptedData = bw.Deserialize(binReader);

                        object obj = Convert.ChangeType(oEncryptedData, typeof(EncryptedObject));

                        if (obj is EncryptedObject)
                        {
                            byte[] buffer = (obj as EncryptedObject).EncryptedObj;
                            // Every failure after this point is logged and turns into a null
                            // return, as in StringDeserialize.
                            try
                            {
                                // Must stay identical to the loops in FileSerialize, or files
                                // written there cannot be decrypted.
                                byte[] key = new byte[32];
                                byte[] iv = new byte[32];
                                int m_w = 384984942;
                                int m_z = 564664549;
                                for (int i = 0; i < 32; ++i)
                                {
                                    m_z = 36969 * (m_z & 65535) + (m_z >> 16);
                                    m_w = 18000 * (m_w & 65535) + (m_w >> 16);
                                    key[i] = (byte)(((m_z << 16) + m_w & 0x1FE00) >> 9);
                                }
                                for (int i = 0; i < 32; ++i)
                                {
                                    m_z = 36969 * (m_z & 65535) + (m_z >> 16);
                                    m_w = 18000 * (m_w & 65535) + (m_w >> 16);
                                    iv[i] = (byte)(((m_z << 16) + m_w & 0x1FE00) >> 9);
                                }

                                using (MemoryStream ms1 = new MemoryStream())
                                {
                                    Rijndael rijndael = Rijndael.Create();
                                    rijndael.BlockSize = 256;

                                    rijndael.Key = key;
                                    rijndael.IV = iv;

                                    // The ciphertext is written into the decryptor; the decrypted
                                    // bytes are complete only once this using block ends.
                                    using (CryptoStream cryptoStream = new CryptoStream(ms1, rijndael.CreateDecryptor(),
                                                                                         CryptoStreamMode.Write))
                                    {
                                        cryptoStream.Write(buffer, 0, buffer.Length);
                                    }

                                    byte[] bytes = ms1.ToArray();

                                    // This must use the same compress value as the FileSerialize
                                    // call that wrote the file.
                                    if (compress)
                                        bytes = Compression.DecompressByte(bytes);

                                    using (MemoryStream ms = new MemoryStream(bytes))
                                    {
                                        XmlSerializer xs = new XmlSerializer(t);
                                        object temp = xs.Deserialize(ms);
                                        ms.Close();
                                        return temp;
                                    }
                                }
                            }
                            catch (Exception e)
                            {
                                Log.LogMessage("exam.XMLserialize", LogLevel.Error, "Exception decrypting examfile error={0}", e.ToString());
                                return null;
                            }
                        }
                    }
                }
                catch (InvalidOperationException eIO)
                {
                    // Logged at Backend level, while decryption failures above are logged at
                    // Error.
                    Log.LogMessage("exam.XMLserialize", LogLevel.Backend, "Exception decrypt/decompress error={0}", eIO.ToString());
                    if (binReader != null) binReader.Close();
                    throw new InvalidFileException(ExamConstVariables.InvalidXMLFILE, eIO);
                }
                finally
                {
                    if (binReader != null)
                    {
                        try
                        {
                            binReader.Close();
                        }
                        catch
                        { }
                    }
                }
                // Reached only when the deserialized value is not an EncryptedObject; the value is
                // then returned unchanged.
                return oEncryptedData;
            }
        }
    }
}
