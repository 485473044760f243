/*
 * Holds one exam attachment (its file bytes, its attachment type, a bare file name and, for
 * images, a pixel size) and moves it between disk files, System.Drawing images, XML attributes and
 * a flat binary form. The XML forms carry only metadata, never the file bytes. The binary form is
 * a header from getHeaderAsByteArray followed by a body from getRawFileAsByteArray, and each field
 * is followed by one zero byte. Reading runs in the same order: CreateFromHeaderByteArray builds
 * the item and sizes an empty buffer from the declared length, and ReadRawFileFromByteArray then
 * fills that buffer. For that reason the header must be read before the body.
 */
using System;
using System.IO;
using System.Drawing;
using System.Xml;
using System.Text;
using utils;
using System.Diagnostics;

namespace examdata.client.examProperties
{
    /// <summary>
    /// Attachment value object; its binary layout is produced and consumed only by the paired
    /// methods below, so a change to one side needs the matching change to the other.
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
        /// Stays UInt32.MaxValue until the ID constructor, SetID or CreateFromHeaderByteArray sets
        /// it; it is written into the binary header.
        /// </summary>
        uint myID = UInt32.MaxValue;
        private byte[] _rawFile;
        private string _fileName;

        public uint GetID()
        {
            return this.myID;
        }

        public void SetID(uint val)
        {
            this.myID = val;
        }

        /// <summary>
        /// Copies the array reference of rawFile, so the clone and the original share the same byte
        /// buffer. myID is not copied, so the clone keeps UInt32.MaxValue.
        /// </summary>
        public AttachmentItem Clone()
        {
            AttachmentItem ai = new AttachmentItem();
            ai.rawFile = this.rawFile;
            ai.AttachType = this.AttachType;
            ai.size = this.size;
            ai.TempFileName = this.TempFileName;
            ai.FileName = this.FileName;

            return ai;
        }

        public AttachmentItem()
        {
        }

        public AttachmentItem(uint ID)
        {
            this.myID = ID;
        }

        /// <summary>
        /// AttachType is set before readInFile because readInFile decodes the image size only for
        /// IMAGE items. FileInfo.Name drops any directory part from the path.
        /// </summary>
        public static AttachmentItem GetSoloAttachItem(AttachmentType AttType, String fName)
        {
            AttachmentItem ai = new AttachmentItem();
            ai.AttachType = AttType;
            FileInfo fi = new FileInfo(fName);
            ai.FileName = fi.Name;
            ai.readInFile(fName);

            return ai;
        }

        /// <summary>
        /// If the path is null or missing, rawFile keeps whatever it held before. For IMAGE items
        /// the bytes are decoded once only to record the pixel size.
        /// </summary>
        public void readInFile(string fName)
        {
            if ((fName != null) && File.Exists(fName))
                this.rawFile = Helper.FileReadAllBytesSafe(fName);

            if (AttachType == AttachmentType.IMAGE)
            {
                 MemoryStream ms = new MemoryStream(rawFile);
                 Image im = System.Drawing.Image.FromStream(ms);
                 size = im.Size;
            }
        }

        /// <summary>
        /// rawFile receives the image re-encoded in SerializeHelper.SerializeImageFormat, not the
        /// bytes of any source file.
        /// </summary>
        public void readInImage(Image im)
        {
            size = im.Size;

            MemoryStream ms = new MemoryStream();

            im.Save(ms, SerializeHelper.SerializeImageFormat);
            rawFile = ms.ToArray();
        }

        public byte[] rawFile
        {
            get { return this._rawFile; }
            set { this._rawFile = value; }
        }

        public AttachmentType AttachType { get; set; }
        public Size size { get; set; }
        public String TempFileName { get; set; }

        /// <summary>
        /// Only the text after the last platform directory separator is kept. For example,
        /// "C:\docs\a.png" is stored as "a.png" on Windows, while a '/' there is not treated as a
        /// separator.
        /// </summary>
        public String FileName
        {
            get { return this._fileName; }

            set
            {
                if (value.IndexOf(System.IO.Path.DirectorySeparatorChar) != -1)
                {
                    this._fileName = value.Substring(value.LastIndexOf(System.IO.Path.DirectorySeparatorChar) + 1);
                }
                else
                {
                    this._fileName = value;
                }
            }
        }


        /// <summary>
        /// Builds a debug line. When there are more than 8 bytes it also prints the byte values at
        /// indices 1, 3 and 8; index 8 needs a length of at least 9.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("id=");
            sb.Append(this.myID);
            sb.Append("filename=");
            sb.Append(_fileName);
            sb.Append(" type=");
            sb.Append(this.AttachType);
            sb.Append(" size=");
            sb.Append(this.size);
            sb.Append(" tempname=");
            sb.Append(this.TempFileName);
            sb.Append(" rawfile-");
            if (this.rawFile != null)
            {
                sb.Append("len=");
                sb.Append(this.rawFile.Length);
                if (this.rawFile.Length > 8)
                {
                    sb.Append(" raw=");
                    sb.Append("" + (int)this.rawFile[1] + "~" + (int)this.rawFile[3] + "~" + (int)this.rawFile[8]);
                }
            }
            else
            {
                sb.Append("null");
            }

            return sb.ToString();
        }


        /// <summary>
        /// Returns null for non-IMAGE items or when no bytes are loaded; otherwise it decodes a new
        /// Image from rawFile.
        /// </summary>
        public Image getImageObject()
        {
            if (AttachType == AttachmentType.IMAGE)
            {
                if (rawFile != null)
                {
                    MemoryStream ms = new MemoryStream(rawFile);
                    return System.Drawing.Image.FromStream(ms);
                }
            }
            return null;
        }

      
        /// <summary>
        /// Writes the bytes to a temp file named "icon_" plus FileName, so that the icon associated
        /// with that file can be extracted, and then deletes the file. Any failure is logged and
        /// gives null.
        /// </summary>
        public Icon getFileIcon()
        {
            try
            {
                String filename = System.IO.Path.GetTempPath() + "icon_" + FileName;
                Log.LogMessage("exam.attachmentitem", LogLevel.Mid, "geticon - from tempfile={0}", filename);
                System.IO.File.WriteAllBytes(filename, this.rawFile);
                Icon ic = Icon.ExtractAssociatedIcon(filename);
                System.IO.File.Delete(filename);
                return ic;
            }
            catch (Exception ex)
            {
                Log.LogMessage("AttachmentItem", LogLevel.Debug, "Error in getFileIcon ex={0}", ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Writes type, file name and "width,height" size only; unlike XmlSerialize it leaves out
        /// the temp file name.
        /// </summary>
        internal void GetSummaryXML(XmlWriter writer)
        {
            writer.WriteStartElement(AttachmentItem.XML_ClassTag);
            // The enum is written as text through string concatenation, which
            // PopulateFromXmlSerializer turns back with Enum.Parse.
            writer.WriteAttributeString(AttachmentItem.XML_TypeTag, "" + this.AttachType);
            writer.WriteAttributeString(AttachmentItem.XML_FileTag, this.FileName);
            writer.WriteAttributeString(AttachmentItem.XML_SizeTag, this.size.Width + "," + this.size.Height);
            writer.WriteEndElement();

        }

        public void XmlSerialize(XmlWriter writer)
        {

            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_TypeTag, "" + this.AttachType);
            writer.WriteAttributeString(XML_FileTag, this.FileName);
            writer.WriteAttributeString(XML_TempFileTag, this.TempFileName);
            writer.WriteAttributeString(XML_SizeTag, this.size.Width + "," + this.size.Height);
            writer.WriteEndElement();
        }

        /// <summary>
        /// Reads from the current node to the end of the reader. Every AttachItem element met
        /// overwrites the fields, so the last one wins. Unknown attributes are ignored.
        /// </summary>
        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            do
            {
                switch (reader.Name)
                {
                    case XML_ClassTag:
                        {
                            if (reader.HasAttributes)
                            {
                                while (reader.MoveToNextAttribute())
                                {
                                    switch (reader.Name)
                                    {
                                        case XML_TypeTag:
                                            {
                                                this.AttachType = (AttachmentType)Enum.Parse(typeof(AttachmentType), reader.Value);
                                                break;
                                            }
                                        case XML_FileTag:
                                            {
                                                this.FileName = reader.Value;
                                                break;
                                            }
                                        case XML_TempFileTag:
                                            {
                                                this.TempFileName = reader.Value;
                                                break;
                                            }
                                        case XML_SizeTag:
                                            {
                                                // The size text is "width,height", e.g. "640,480"
                                                // becomes Size(640, 480); a value with fewer than
                                                // two parts leaves size unchanged.
                                                String[] ss = reader.Value.Split(',');
                                                if (ss.Length > 1)
                                                {
                                                    this.size = new Size(Convert.ToInt32(ss[0]), Convert.ToInt32(ss[1]));
                                                }
                                                break;
                                            }
                                    }//switch
                                    
                                }
                                // Moves the reader back from the attributes to the element so the
                                // outer Read continues from the element node.
                                reader.MoveToElement();//return to element
                            }
                            break;
                        }
                }
            }
            while (reader.Read());
        }

        /// <summary>
        /// Chooses between three cases. A path ending in a separator is a directory: it is created
        /// if absent and the bare file name is appended, so "C:\out\" with "a.png" gives
        /// "C:\out\a.png". An existing file is deleted first. Otherwise the parent directory is
        /// created if needed. The final path is returned.
        /// </summary>
        public String saveRawFileTo(string filePath)
        {
            if (filePath.EndsWith("" +System.IO.Path.DirectorySeparatorChar))
            {
                if (!System.IO.Directory.Exists(filePath))
                    System.IO.Directory.CreateDirectory(filePath);
                filePath = filePath + System.IO.Path.GetFileName(this._fileName);
            }
            else if (System.IO.File.Exists(filePath))
            {
                System.IO.File.Delete(filePath);
            }
            else
            {
                if (!(System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(filePath))))
                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(filePath));
            }

            Log.LogMessage("exam.attacmentitem", LogLevel.Mid, "runFile - write to and run from={0}", filePath);
            System.IO.File.WriteAllBytes(filePath, this.rawFile);
            return filePath;
        }

        /// <summary>
        /// Header layout, with each field followed by one zero byte: 4-byte ID, 4-byte byte count
        /// of the name, the UTF-16 name bytes, 4-byte body length, 4-byte type, 4-byte width and
        /// 4-byte height. For "a.png" (10 name bytes) that is 41 bytes in all. Any exception is
        /// logged and gives null.
        /// </summary>
        public byte[] getHeaderAsByteArray()
        {
            try
            {
                Log.LogMessage("exam.attachmentitem", LogLevel.Serialize, "getHeaderAsByteArray()");
                using (MemoryStream ms = new MemoryStream())
                using (BinaryWriter bw = new BinaryWriter(ms))
                {
                    UnicodeEncoding uni = new UnicodeEncoding();

                    // A null name is replaced by an empty string, so the length field becomes 0
                    // and no name bytes follow.
                    if (this.FileName == null)
                        this.FileName = String.Empty;

                    byte[] bFilename = uni.GetBytes(this.FileName);
                    byte[] bID = System.BitConverter.GetBytes(this.GetID());
                    // Body length defaults to 0 so that an item without bytes still writes a
                    // readable length field.
                    byte[] bRawFile = System.BitConverter.GetBytes((UInt32)0);
                    byte[] bType = System.BitConverter.GetBytes((int)this.AttachType);
                    byte[] bWidth = System.BitConverter.GetBytes(this.size.Width);
                    byte[] bHeight = System.BitConverter.GetBytes(this.size.Height);

                    if (this.rawFile != null)
                        bRawFile = System.BitConverter.GetBytes(this.rawFile.Length);

                    bw.Write(bID);
                    bw.Write((byte)0);

                    bw.Write(System.BitConverter.GetBytes(bFilename.Length));
                    bw.Write((byte)0);
                    bw.Write(bFilename);
                    bw.Write((byte)0);

                    bw.Write(bRawFile);
                    bw.Write((byte)0);
                    bw.Write(bType);
                    bw.Write((byte)0);
                    bw.Write(bWidth);
                    bw.Write((byte)0);
                    bw.Write(bHeight);
                    bw.Write((byte)0);

                    byte[] buffer = ms.ToArray();

                    return buffer;
                }

            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.attachmentItem", LogLevel.Error, "FAILED to create header bytearray from attachment error={0}", ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Writes the raw bytes followed by one zero byte. With no bytes only the zero byte is
        /// written, which matches a header length of 0.
        /// </summary>
        public byte[] getRawFileAsByteArray()
        {
            try
            {
                Log.LogMessage("exam.attachmentitem", LogLevel.Serialize, "getRawFileAsByteArray()");
                using (MemoryStream ms = new MemoryStream())
                using (BinaryWriter bw = new BinaryWriter(ms))
                {
                    if (this.rawFile != null)
                        bw.Write(this.rawFile);

                    bw.Write((byte)0);

                    byte[] buffer = ms.ToArray();

                    return buffer;
                }

            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.attachmentItem", LogLevel.Error, "FAILED to create bytearray from rawFile error={0}", ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Reads the fields in the same order getHeaderAsByteArray writes them. Any exception,
        /// including the length checks below and a short read that BitConverter cannot convert, is
        /// logged and gives null.
        /// </summary>
        public static AttachmentItem CreateFromHeaderByteArray(BinaryReader sw)
        {
            try
            {
                Log.LogMessage("exam.attachmentitem.load", LogLevel.Serialize, "CreateFromHeaderByteArray()");
                UnicodeEncoding uni = new UnicodeEncoding();

                byte[] bID = sw.ReadBytes(4);
                UInt32 AttachmentID = System.BitConverter.ToUInt32(bID, 0);
                sw.ReadByte(); //sep

                byte[] bFilenameSize = sw.ReadBytes(4);
                int iFileSize = System.BitConverter.ToInt32(bFilenameSize, 0);
                // The name length is checked against the bytes left in the stream before it is
                // used as a ReadBytes count; a negative value is also rejected.
                if (!FitsInStream(sw, iFileSize))
                    throw new InvalidDataException("filename length " + iFileSize + " exceeds available data");
                sw.ReadByte(); //sep

                byte[] bFilename = sw.ReadBytes(iFileSize);
                String myfilename = uni.GetString(bFilename);
                sw.ReadByte();//sep

                byte[] bRawFile = sw.ReadBytes(4);
                int intsize = System.BitConverter.ToInt32(bRawFile, 0);
                sw.ReadByte();//sep
                // The declared body length is checked against the remaining stream before it is
                // used to allocate the buffer below.
                if (!FitsInStream(sw, intsize))
                    throw new InvalidDataException("raw file length " + intsize + " exceeds available data");

                byte[] bType = sw.ReadBytes(4);
                AttachmentType myType = (AttachmentType)System.BitConverter.ToInt32(bType, 0);
                sw.ReadByte();//sep

                byte[] bWidth = sw.ReadBytes(4);
                sw.ReadByte();//sep
                byte[] bHeight = sw.ReadBytes(4);
                Size mySz = new Size(System.BitConverter.ToInt32(bWidth, 0), System.BitConverter.ToInt32(bHeight, 0));
                sw.ReadByte();

                AttachmentItem ai = new AttachmentItem(AttachmentID);
                ai.FileName = myfilename;
                ai.AttachType = myType;
                ai.size = mySz;
                // The buffer is allocated as zeros of the declared length; its Length is what
                // ReadRawFileFromByteArray uses as the count of body bytes to read.
                ai.rawFile = new byte[intsize];

                return ai;
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.attachmentItem.load", LogLevel.Mid, "Exception reading in binary header ex={0}", ex.ToString());
            }
            return null;

        }

        /// <summary>
        /// Rejects negative counts. For seekable streams it compares with the remaining bytes, e.g.
        /// length 100, position 41 and count 60 fails because only 59 are left. Non-seekable
        /// streams cannot report this, so any non-negative count passes.
        /// </summary>
        private static bool FitsInStream(BinaryReader reader, int count)
        {
            if (count < 0)
                return false;
            Stream s = reader.BaseStream;
            return !s.CanSeek || count <= s.Length - s.Position;
        }

        /// <summary>
        /// Needs the buffer sized by CreateFromHeaderByteArray; it replaces the buffer with that
        /// many bytes from the stream and then consumes the trailing zero separator. Exceptions are
        /// logged, not rethrown.
        /// </summary>
        public void ReadRawFileFromByteArray(BinaryReader sw)
        {
            try
            {
                Log.LogMessage("exam.attachmentitem", LogLevel.Serialize, "ReadRawFileFromByteArray()");
                if (this.rawFile != null)
                    rawFile = sw.ReadBytes(rawFile.Length);
                else
                    Log.LogMessage("exam.attachmentitem", LogLevel.Mid, "{0} filename={1} ERROR rawFile null", myID, FileName);
                sw.ReadByte();
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.attachmentItem", LogLevel.Mid, "Exception reading in rawFile ex={0}", ex.ToString());
            }
        }


        /// <summary>
        /// Concatenates header and body into one array. If either part comes back null, the write
        /// throws and is caught, and the method returns null.
        /// </summary>
        public byte[] GetByteArray()
        {
            byte[] buffer = null;

            try
            {
                using (MemoryStream ms = new MemoryStream())
                using (BinaryWriter bw = new BinaryWriter(ms))
                {
                    UnicodeEncoding uni = new UnicodeEncoding();

                    Log.LogMessage("exam.attachmentitem", LogLevel.Mid, "write out file server id={0}", this.GetID());
                    Log.LogMessage("exam.attachmentitem", LogLevel.FileTransfer, "write header=" + this.ToString());
                    byte[] headerPart = this.getHeaderAsByteArray();

                    bw.Write(headerPart);

                    Log.LogMessage("exam.attachmentitem", LogLevel.FileTransfer, "write RAW=" + this.ToString());
                    byte[] rawFilePart = this.getRawFileAsByteArray();
                    bw.Write(rawFilePart);

                    buffer = ms.ToArray();
                }
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.Attachmentitem", LogLevel.Error, "attachmentitem FAILED to create bytearray from attachment ids error={0}", ex.ToString());
            }

            return buffer;
        }


        /// <summary>
        /// Opens the array as a read-only stream and reads the header before the body, since the
        /// body read depends on the buffer the header creates.
        /// </summary>
        public static AttachmentItem CreateFromByteArray(byte[] file)
        {
            using (MemoryStream ms = new MemoryStream(file, false))
            using (BinaryReader sw = new BinaryReader(ms))
            {
                UnicodeEncoding uni = new UnicodeEncoding();
                AttachmentItem ai = CreateFromHeaderByteArray(sw);

                Log.LogMessage("exam.attachmentitem", LogLevel.FileTransfer, "basic loaded2=" + ai.ToString());
                ai.ReadRawFileFromByteArray(sw);
                Log.LogMessage("exam.attachmentitem", LogLevel.FileTransfer, "post-read RAW=" + ai.ToString());

                return ai;
            }
        }


        /// <summary>
        /// Images are scaled to a fixed 80x60 thumbnail whatever their aspect ratio. Other types
        /// use the associated file icon converted to a bitmap. In every failing case the method
        /// returns null.
        /// </summary>
        public Image getThumbnailIcon()
        {
            if (AttachType == AttachmentType.IMAGE)
            {
                if (rawFile != null)
                {
                    MemoryStream ms = new MemoryStream(rawFile);
                    Image img = System.Drawing.Image.FromStream(ms).GetThumbnailImage(80,60,null,IntPtr.Zero);
                    return img;
                }
                else
                {
                    Log.LogMessage("exam.attachmentitem", LogLevel.Debug, "GetThumbnail from image - rawfile of id={0} is null", GetID());
                }
            }
            else
            {
                Icon ic = getFileIcon();
                if (ic != null)
                {
                    return ic.ToBitmap();
                }
                else
                {
                    Log.LogMessage("exam.attachmentitem", LogLevel.Debug, "GetThumbnail from file - rawfile of id={0} icon is null", GetID());
                }
            }
            return null;
        }
    }
}
