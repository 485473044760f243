/*
 * Turns objects into XML text or files and back, with an optional encrypted form for both files
 * and strings. On the encrypted path, the object's XML is optionally GZip-compressed, then
 * encrypted with Rijndael using the static key and IV, wrapped in an EncryptedObject and written
 * with BinaryFormatter. Reading reverses those steps: BinaryFormatter with a binder that only
 * accepts EncryptedObject, then decryption, optional decompression and XmlSerializer. The payload
 * doesn't record whether it was compressed, so the reader must pass the same flag the writer used.
 * StringSerialize has no encrypted form.
 */
using System;
using System.IO;
using System.Text;
using System.Security.Cryptography;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;

namespace utils
{
    /// <summary>
    /// XML Serializer Lib to serialize and deserialize objects to XML
    /// </summary>
    public class XMLSerialize
	{

        /// <summary>
        /// Turned into key bytes with ASCII, so its length in characters sets the key size, which
        /// Rijndael accepts only at 16, 24 or 32 bytes.
        /// </summary>
        private static string taltetraKey = "PLACEHOLDER_KEY_24_BYTES";

        /// <summary>
        /// Sixteen bytes, matching Rijndael's default 128-bit block; encryption and decryption both
        /// use this array, so they must stay in step.
        /// </summary>
        private static byte[] taltetraIV = { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16 };

        /// <summary>
        /// Only the unencrypted branch of FileSerialize takes this lock.
        /// </summary>
        private static object oLockFileSrlz = new object();

        /// <summary>
        /// Only EncryptedObject, matched by full type name with the assembly name ignored, may be
        /// created from binary data; any other type throws SerializationException, which the
        /// InvalidOperationException handlers below don't catch.
        /// </summary>
        private sealed class EncryptedObjectBinder : SerializationBinder
        {
            public override Type BindToType(string assemblyName, string typeName)
            {
                if (typeName == typeof(EncryptedObject).FullName)
                    return typeof(EncryptedObject);
                throw new SerializationException("Unexpected type in encrypted data: " + typeName);
            }
        }

        public static void FileSerialize (string WriteFile, object obj, Type t, bool encryptFile, bool compress)
        {
            if (encryptFile == false)
            {
                lock(oLockFileSrlz)
                {
                    if (File.Exists(WriteFile))    //Delete old copy Exam File.
                    {
                        File.Delete(WriteFile);
                    }

                    // The deserializers also build their serializer from t, so writer and reader
                    // agree on the root element.
                    XmlSerializer ExamSerializer = new XmlSerializer(t); //changed from obj.GetType() to t to create serializer of same root type
                    TextWriter SesWriter = new StreamWriter(WriteFile);
                    ExamSerializer.Serialize(SesWriter, obj);
                    SesWriter.Flush();
                    SesWriter.Close();
                    SesWriter.Dispose();
                    SesWriter = null;
                }
            }
            else
            {
                // FileMode.Create creates or empties the file before serialization runs, so an
                // exception later leaves it empty.
                FileStream EncryptedFileStream = new FileStream(WriteFile, FileMode.Create, FileAccess.ReadWrite);
                XmlSerializer EncryotedExamSerializer = new XmlSerializer(t);   
                MemoryStream msSrlzXmlFile = new MemoryStream();
                EncryotedExamSerializer.Serialize(msSrlzXmlFile, obj);  
                // MemoryStream.ToArray still works after Close and returns everything written.
                msSrlzXmlFile.Close();
                byte[] dataOut = msSrlzXmlFile.ToArray();
                //----------------------------                
                //encrypt
                byte[] encryptKey = System.Text.Encoding.ASCII.GetBytes(taltetraKey);
                // Rijndael.Create defaults to CBC mode with PKCS7 padding; the decryptors below
                // rely on the same defaults.
                Rijndael Algorithm = Rijndael.Create();
                Algorithm.Key = encryptKey;
                Algorithm.IV = taltetraIV;
                //first compress then encrypt               
                if (compress == true)
                	dataOut = Compression.CompressByte(dataOut);

                msSrlzXmlFile = new MemoryStream();
                CryptoStream csEncryptedXmlFile = new CryptoStream(msSrlzXmlFile, Algorithm.CreateEncryptor(), CryptoStreamMode.Write);
                csEncryptedXmlFile.Write(dataOut, 0, dataOut.Length);
                // Close flushes the last padded block; ToArray must come after it, or the
                // ciphertext would be short by that block.
                csEncryptedXmlFile.Close();  
                dataOut = msSrlzXmlFile.ToArray();
                //----------------------------
                // Encrypting algorithm end.
                obj = new EncryptedObject(dataOut);
                // The file holds only the binary-serialized EncryptedObject; its byte array is the
                // ciphertext.
                BinaryFormatter bf = new BinaryFormatter();
                bf.Serialize(EncryptedFileStream, obj);
                EncryptedFileStream.Close();               
            }
        }

        /// <summary>
        /// Only the plain path is implemented: with encryptFile true it returns string.Empty
        /// without serializing anything, and compress is never used.
        /// </summary>
        public static string StringSerialize(object obj, Type t, bool encryptFile, bool compress)
        {
            if (encryptFile == false)
            {
                StringBuilder builder = new StringBuilder();
                XmlSerializer serializer = new XmlSerializer(t);
                // A StringWriter reports UTF-16, so the XML declaration in the result names
                // utf-16.
                using (TextWriter writer = new StringWriter(builder))
                {
                    serializer.Serialize(writer, obj);
                    writer.Close();
                }
                return builder.ToString();
            }
            return string.Empty;
        }

        public static object StringDeserialize (string data, Type t, bool encryptData, bool bCompress)
        {
            if (encryptData == false)
            {
                try
                {
                    XmlSerializer serializer = new XmlSerializer(t);
                    object obj2;
                    using (TextReader reader = new StringReader(data))
                    {
                        obj2 = serializer.Deserialize(reader);
                        reader.Close();
                    }
                    return obj2;
                }
                catch (InvalidOperationException exc)
                {
                    Log.LogMessage("exam.XMLserialize", LogLevel.Backend, "Exception Deserializing string error={0}", new object[] { exc.ToString()});
                    throw new InvalidFileException(ExamConstVariables.InvalidXMLFILE, exc);
                }
            }
            
            //Encrypted data use only
            BinaryFormatter bf = null;
            object anElObject = null;
            byte[] audata = System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(data);
            using (MemoryStream _netStream = new MemoryStream(audata))
            {
                try
                {
                    bf = new BinaryFormatter();                   
                    // The binder must be set before Deserialize so that type resolution goes
                    // through it.
                    bf.Binder = new EncryptedObjectBinder();
                    anElObject = bf.Deserialize(_netStream);
                    // ChangeType returns the value unchanged when it is already an
                    // EncryptedObject, and a null result fails the check below, so the method
                    // falls through.
                    Object unenc = System.Convert.ChangeType(anElObject, typeof(EncryptedObject));
                    if (unenc is EncryptedObject)
                    {                        
                        byte[] encrytedObj = (unenc as EncryptedObject).EncryptedObj;
                        //DECRYPT
                        try
                        {                           
                            byte[] key = System.Text.Encoding.ASCII.GetBytes(taltetraKey);
                            MemoryStream msEncrObj = new MemoryStream();                            
                            Rijndael Algorithm = Rijndael.Create();
                            Algorithm.Key = key;
                            Algorithm.IV = taltetraIV;
                            // A write-mode CryptoStream over the decryptor; Close flushes it and
                            // strips the padding, and a wrong key or damaged data throws
                            // CryptographicException here.
                            CryptoStream csEncryotObj = new CryptoStream(msEncrObj, Algorithm.CreateDecryptor(), CryptoStreamMode.Write);
                            csEncryotObj.Write(encrytedObj, 0, encrytedObj.Length);
                            csEncryotObj.Close();   
                            byte[] rijndaelDecKey = msEncrObj.ToArray();

                            //here decompressed                            
                            if (bCompress == true)
                            rijndaelDecKey = Compression.DecompressByte(rijndaelDecKey);

                            msEncrObj = new MemoryStream(rijndaelDecKey);
                            XmlSerializer serializer = new XmlSerializer(t);
                            object mark = serializer.Deserialize(msEncrObj);
                            msEncrObj.Close();                          
                            return mark;
                        }
                        catch (Exception e)
                        {
                            Log.LogMessage("exam.XMLserialize", LogLevel.Error, "Exception decrypting string error={0}", new object[] { e.ToString() });
                            return null;
                        }
                    }
                }
                catch (InvalidOperationException exc)
                {
                    Log.LogMessage("exam.XMLserialize", LogLevel.Backend, "Exception decrypting/decompressing string error={0}", new object[] { exc.ToString() });
                    // The finally block closes the stream again, which Stream allows.
                    if (_netStream!=null)
                        _netStream.Close();
                    throw new InvalidFileException(ExamConstVariables.InvalidXMLFILE, exc);
                }
                finally
                {
                    //Extra protection
                    if (_netStream != null)
                    {
                        try
                        {
                            _netStream.Close();
                        }
                        catch { } //do nothing
                    }

                }
            }
            // Reached only when the deserialized object wasn't an EncryptedObject; it is returned
            // as is, possibly null.
            return anElObject;          
        }

        /// <summary>
        /// Same steps as StringDeserialize, reading from a file path instead of a string.
        /// </summary>
        public static object FileDeserialize (string File, Type t, bool encryptFile, bool compress)
        {
            if (encryptFile == false)
            {
                try
                {
                    XmlSerializer serializer = new XmlSerializer(t);
                    TextReader reader = new StreamReader(File);
                    object obj2 = serializer.Deserialize(reader);
                    reader.Close();
                    return obj2;
                }
                catch (InvalidOperationException exc)
                {
                    Log.LogMessage("exam.XMLserialize", LogLevel.Backend, "Exception Deserializing exam file error={0}", new object[] { exc.ToString()});
                    throw new InvalidFileException(ExamConstVariables.InvalidXMLFILE, exc);
                }
            }
            BinaryFormatter bf = null;
            object anElObject = null;
            // Opened outside the try, so a missing or locked file throws straight to the caller
            // without being logged.
            FileStream _netStream = new FileStream(File, FileMode.Open, FileAccess.Read);
            try
            {
                bf = new BinaryFormatter();
                bf.Binder = new EncryptedObjectBinder();
                anElObject = bf.Deserialize(_netStream);
                // As in StringDeserialize: the binder already limits the type, and null falls
                // through to the final return.
                Object unenc = System.Convert.ChangeType(anElObject, typeof(EncryptedObject));
                if (unenc is EncryptedObject)
                {
                    byte[] encrytedObj = (unenc as EncryptedObject).EncryptedObj;
                    //DECRYPT
                    try
                    {                       
                        byte[] key = System.Text.Encoding.ASCII.GetBytes(taltetraKey);
                        MemoryStream msEncrObj = new MemoryStream();
                        Rijndael Algorithm = Rijndael.Create();             
                        Algorithm.Key = key;
                        Algorithm.IV = taltetraIV;
                        CryptoStream csEncryotObj = new CryptoStream(msEncrObj, Algorithm.CreateDecryptor(), CryptoStreamMode.Write);
                        csEncryotObj.Write(encrytedObj, 0, encrytedObj.Length);
                        csEncryotObj.Close();

                        byte[] rijndaelDecKey = msEncrObj.ToArray();
                        //here decompress
                        if (compress == true)
                        rijndaelDecKey = Compression.DecompressByte(rijndaelDecKey);
                        
                        msEncrObj = new MemoryStream(rijndaelDecKey);
                        XmlSerializer serializer = new XmlSerializer(t);
                        object mark = serializer.Deserialize(msEncrObj);
                        msEncrObj.Close();
                        return mark;
                    }
                    catch (Exception e)
                    {
                        // Failures after the binary read are logged and return null, while an
                        // InvalidOperationException from the binary read itself becomes
                        // InvalidFileException.
                        Log.LogMessage("exam.XMLserialize", LogLevel.Error, "Exception decrypting examfile error={0}", new object[] { e.ToString() });
                        return null;
                    }
                }
            }
            catch (InvalidOperationException exc)
            {
                Log.LogMessage("exam.XMLserialize", LogLevel.Backend, "Exception decrypt/decompress error={0}", new object[] { exc.ToString() });
                if (_netStream != null)
                    _netStream.Close();
                throw new InvalidFileException(ExamConstVariables.InvalidXMLFILE, exc);

            }
            finally
            {
                //Extra protection
                if (_netStream != null)
                {

                    try
                    {
                        _netStream.Close();
                    }
                    catch
                    {

                    }
                }

            }
            // Reached only when the file didn't hold an EncryptedObject.
            return anElObject;
        }

    }

     /// <summary>
     /// [Serializable] is required for BinaryFormatter, and the binder matches this type's full
     /// name, so renaming or moving it, or its field, stops existing encrypted data from being
     /// read.
     /// </summary>
     [Serializable]
     public class EncryptedObject
     {
         public byte[] EncryptedObj;

         public EncryptedObject(byte[] encObj)
         {
             EncryptedObj = encObj;
         }
     }
}
