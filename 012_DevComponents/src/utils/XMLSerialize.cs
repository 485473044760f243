/*
 * Converts objects to and from XML with XmlSerializer, either as plain text in a file or string,
 * or wrapped in an encrypted binary envelope. On the encrypted path, FileSerialize builds the XML
 * bytes, optionally compresses them, encrypts them with Rijndael using the shared static key and
 * IV, wraps the ciphertext in EncryptedObject, and writes that with BinaryFormatter.
 * FileDeserialize and StringDeserialize undo these steps in reverse order, and an
 * EncryptedObjectBinder limits what the formatter may build. Each reader must be given the same
 * encrypt and compress flags that were used to write the data.
 */
using System;
using System.Xml.Serialization;
using System.Windows.Forms;
using System.Security.Cryptography;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters;
using System.Runtime.Serialization.Formatters.Binary;
using System.IO;
using System.Text;

namespace utils
{
    /// <summary>
    /// Helper class used to 
    /// Serialize/Deserialize an XML Stream/file
    /// Also handles encrypted XML streams/files
    /// </summary>

    public class XMLSerialize
    {
        /// <summary>
        /// The key is turned into bytes with ASCII, one byte per character, so its length must be a
        /// key size Rijndael accepts, or setting Key throws. Every encrypt and decrypt call shares
        /// it.
        /// </summary>
        static string taltetraKey = "PLACEHOLDER_KEY_24_CHARS";
        /// <summary>
        /// 16 bytes, which matches Rijndael's default 128-bit block. The same IV is used for every
        /// write and read, so both sides must keep it unchanged.
        /// </summary>
        static byte[] taltetraIV = { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16 };
        /// <summary>
        /// Guards the delete-and-rewrite of the plain XML file so that two callers in this process
        /// cannot interleave on it.
        /// </summary>
        private static Object oLockFileSrlz = new Object();

        /// <summary>
        /// Only lets the binary formatter create the encrypted wrapper type
        /// </summary>
        private sealed class EncryptedObjectBinder : SerializationBinder
        {
            /// <summary>
            /// The formatter calls this for each type named in the stream. Any name other than
            /// EncryptedObject's full name throws, so unexpected payload types are rejected before
            /// they are created.
            /// </summary>
            public override Type BindToType(string assemblyName, string typeName)
            {
                if (typeName == typeof(EncryptedObject).FullName)
                    return typeof(EncryptedObject);
                // SerializationException is not caught by the readers below, so a rejected stream
                // reaches the caller rather than returning null.
                throw new SerializationException("Unexpected type " + typeName);
            }
        }

        /// <summary>
        /// With encryptFile false, the obj is written as plain XML and compress is ignored. With
        /// encryptFile true, the file is overwritten with a binary-formatted EncryptedObject.
        /// </summary>
        public static void FileSerialize(String WriteFile, Object obj, Type t, bool encryptFile, bool compress)
        {
            MemoryStream ms;
            if (!encryptFile)
            {
                // The old file is deleted before StreamWriter recreates it, so a failed serialize
                // leaves no old content behind.
                lock(oLockFileSrlz)
                {
                if (File.Exists(WriteFile)) File.Delete(WriteFile);
                XmlSerializer xs = new XmlSerializer(t);
                TextWriter t_writer = new StreamWriter(WriteFile);
                xs.Serialize(t_writer,obj);
                t_writer.Flush();
                t_writer.Close();
                t_writer.Dispose();
                t_writer = null;
                }
                return;
            }
            // FileMode.Create truncates an existing file. This path does not take oLockFileSrlz.
            var file = new FileStream(WriteFile, FileMode.Create, FileAccess.ReadWrite);
            //write the object to the stream
            var s = new XmlSerializer(t);
            //write the object to the stream
            ms = new MemoryStream();
            s.Serialize(ms, obj);
            // MemoryStream.ToArray still works after Close, so the serialized bytes remain
            // readable.
            ms.Close();
            //copy the serialization stream into a byteArray
            var data = ms.ToArray();
            //Initialize the objects needed for Encryption
            var key = System.Text.Encoding.ASCII.GetBytes(taltetraKey);
            var RMCrypto = System.Security.Cryptography.Rijndael.Create();
            RMCrypto.Key = key;
            RMCrypto.IV = taltetraIV;
            // Compression happens before encryption. Readers therefore decrypt first and then call
            // DecompressByte only when their compress flag is set.
            if (compress)
            {
                data = Compression.CompressByte(data);
            }
            ms = new MemoryStream();
            var cStream = new CryptoStream(ms, RMCrypto.CreateEncryptor(), CryptoStreamMode.Write);
            cStream.Write(data, 0, data.Length);
            // Closing the CryptoStream flushes the final padded block into ms. Reading ms before
            // this would drop the tail of the ciphertext.
            cStream.Close();
            var b = ms.ToArray();
            obj = new EncryptedObject(b);
            var b_formatter = new BinaryFormatter();
            // Only the EncryptedObject wrapper is written. This matches the single type that
            // EncryptedObjectBinder allows back in.
            b_formatter.Serialize(file, obj);
            file.Close();
        }

        /// <summary>
        /// Only the plain path produces output. With encryptFile true, it returns an empty string
        /// and compress is never consulted.
        /// </summary>
        public static String StringSerialize(Object obj, Type t, bool encryptFile, bool compress)
        {
            if(! encryptFile) // For now We are not sandbagging Encrypted string data
            {
            StringBuilder sb = new StringBuilder();
		    
            XmlSerializer xs = new XmlSerializer(t);

            TextWriter tw = new StringWriter(sb);
            xs.Serialize(tw, obj);
            tw.Close();
            return sb.ToString();
            }
            return string.Empty;
        }

        /// <summary>
        /// With encryptData false, data is parsed as XML text. Otherwise data must hold the
        /// binary-formatted EncryptedObject bytes, stored one byte per character.
        /// </summary>
        public static Object StringDeserialize(String data, Type t, bool encryptData, bool bCompress)
        {
            if (!encryptData)
            {
                try
                {
                    var s = new XmlSerializer(t);
                    TextReader stringReader = new StringReader(data);
                    var results = s.Deserialize(stringReader);
                    stringReader.Close();
                    return results;
                }
                catch (InvalidOperationException e)
                {
                    Log.LogMessage("exam.XMLserialize", LogLevel.Error, "Exception Deserializing string error={0}", e.ToString());
                    // XmlSerializer reports malformed XML as InvalidOperationException, and this
                    // converts it into InvalidFileException for the caller.
                    throw new InvalidFileException(ExamConstVariables.InvalidXMLFILE, e);
                }
            }
            Object obj = null;
            //Convert the byte array into a stream again
            var dataBytes = System.Text.Encoding.GetEncoding(28591).GetBytes(data);
            var dataStream = new MemoryStream(dataBytes);
            try
            {
                var b_formatter = new BinaryFormatter();
                // Without this binder the formatter would create whatever types the data names.
                b_formatter.Binder = new EncryptedObjectBinder();
                obj = b_formatter.Deserialize(dataStream);
                var varined = Convert.ChangeType(obj, typeof(EncryptedObject));
                if (varined is EncryptedObject)
                {
                    var encObj = (varined as EncryptedObject).EncryptedObj;
                    try
                    {
                        //Initialize the objects needed for decryption

                        var key = System.Text.Encoding.ASCII.GetBytes(taltetraKey);
                        var ms1 = new MemoryStream();
                        var RMCrypto = System.Security.Cryptography.Rijndael.Create();
                        RMCrypto.Key = key;
                        RMCrypto.IV = taltetraIV;
                        var cStream = new CryptoStream(ms1, RMCrypto.CreateDecryptor(), CryptoStreamMode.Write);
                        //write the encrypted object data into a stream
                        cStream.Write((encObj as byte[]), 0, ((byte[])encObj).Length);
                        // Close flushes and strips padding. A wrong key, wrong IV or bad padding
                        // throws here, and the inner catch turns that into a null result.
                        cStream.Close();
                        var deCryptedBytes = ms1.ToArray();
                        // If DecompressByte fails it returns null. new MemoryStream(null) then
                        // throws, and the inner catch also returns null in that case.
                        if (bCompress)
                        {
                            deCryptedBytes = Compression.DecompressByte(deCryptedBytes);
                        }
                        ms1 = new MemoryStream(deCryptedBytes);

                        var s1 = new XmlSerializer(t);
                        var results1 = s1.Deserialize(ms1);
                        ms1.Close();
                        return results1;
                    }
                    catch (Exception e)
                    {
                        // Failures after unwrapping are logged as warnings and yield null rather
                        // than an exception. Callers must therefore check for null on the
                        // encrypted path.
                        Log.LogMessage("exam.XMLserialize", LogLevel.Warning, "Exception decrypting string error={0}", e.ToString());
                        return null;
                    }
                }
                return obj;
            }
            catch (InvalidOperationException e)
            {
                Log.LogMessage("exam.XMLserialize", LogLevel.Error, "Exception decrypting/decompressing string error={0}", e.ToString());
                if (dataStream != null)
                    dataStream.Close();
                // Only InvalidOperationException is mapped to InvalidFileException. Other
                // formatter errors propagate as they are, and finally still closes the stream.
                throw new InvalidFileException(ExamConstVariables.InvalidXMLFILE, e);
            }
            finally
            {
                if (dataStream != null)
                    try
                    {
                        dataStream.Close();
                    }
                    catch
                    {
                    }
            }
        }

        /// <summary>
        /// This mirrors StringDeserialize but reads from the named file. The plain path opens it as
        /// text, and the encrypted path opens it as a read-only FileStream.
        /// </summary>
        public static object FileDeserialize(String File, Type t, bool encryptFile, bool compress)
        {
            if (!encryptFile)
            {
                 try 
                 {
                    var s = new XmlSerializer(t);
                    TextReader t_reader = new StreamReader(File);
                    var result =  s.Deserialize(t_reader);
                    t_reader.Close();
                    return result;
                 }
                 catch(InvalidOperationException e)
                 {
                    Log.LogMessage("exam.XMLserialize", LogLevel.Error, "Exception Deserializing exam file error={0}", e.ToString());
                    throw new InvalidFileException(ExamConstVariables.InvalidXMLFILE, e);
                 }
            }
            Object obj = null;
            // FileMode.Open throws if the file is missing. That happens before the try, so the
            // exception reaches the caller unconverted.
            var file = new FileStream(File, FileMode.Open, FileAccess.Read);
            try
            {
                var b_formatter = new BinaryFormatter();
                // This restricts the file contents to the same single wrapper type that
                // FileSerialize writes.
                b_formatter.Binder = new EncryptedObjectBinder();
                obj = b_formatter.Deserialize(file);
                var varined = Convert.ChangeType(obj, typeof(EncryptedObject));
                if (varined is EncryptedObject)
                {
                    var encObj = (varined as EncryptedObject).EncryptedObj;
                    try
                    {
                        //Initialize the objects needed for decryption

                        var key = System.Text.Encoding.ASCII.GetBytes(taltetraKey);
                        var ms = new MemoryStream();
                        var RMCrypto = System.Security.Cryptography.Rijndael.Create();
                        RMCrypto.Key = key;
                        RMCrypto.IV = taltetraIV;
                        var cStream = new CryptoStream(ms, RMCrypto.CreateDecryptor(), CryptoStreamMode.Write);

                        //write the encrypted object data into a stream
                        cStream.Write((encObj as byte[]), 0, ((byte[])encObj).Length);
                        cStream.Close();
                        var deCryptedBytes = ms.ToArray();
                        // This must match the compress flag used by FileSerialize. Otherwise
                        // compressed bytes reach XmlSerializer, or plain XML reaches the GZip
                        // reader, and the result is null.
                        if (compress)
                        {
                            deCryptedBytes = Compression.DecompressByte(deCryptedBytes);
                        }
                        ms = new MemoryStream(deCryptedBytes);

                        var s1 = new XmlSerializer(t);
                        var results1 = s1.Deserialize(ms);
                        ms.Close();
                        return results1;
                    }
                    catch (Exception e)
                    {
                        Log.LogMessage("exam.XMLserialize", LogLevel.Warning, "Exception decrypting examfile error={0}", e.ToString());
                        // The stream is still closed by finally. Errors in decryption,
                        // decompression and XML parsing all end up here as a null result.
                        return null;
                    }
                }
                return obj;
            }
            catch (InvalidOperationException e)
            {
                Log.LogMessage("exam.XMLserialize", LogLevel.Error, "Exception decrypt/decompress error={0}", e.ToString());
                if (file != null)
                    file.Close();
                throw new InvalidFileException(ExamConstVariables.InvalidXMLFILE, e);
            }
            finally
            {
                if (file != null)
                    try
                    {
                        file.Close();
                    }
                    catch
                    {
                        // Force file to close if its already closed by the reader count the error
                    }
            }
        }
    }

    /// <summary>
    /// This class is a helper Class for storing an encrypted XML stream/file
    /// </summary>
    [Serializable]
    public class EncryptedObject
    {
        /// <summary>
        /// Holds the ciphertext produced by CryptoStream. The class is marked Serializable so that
        /// BinaryFormatter can write and read this field.
        /// </summary>
        public Byte[] EncryptedObj;
        public EncryptedObject(Byte[] encObj)
        {
            this.EncryptedObj = encObj;
        }
    }
}
