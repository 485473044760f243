/*
 * Holds one exam attachment: the file's bytes, its type, a bare file name, a temp file name and,
 * for images, the pixel size. Bytes come in from a disk file or an Image and can go back to disk,
 * to an Image, a thumbnail or a shell icon. The XML forms carry only the metadata, never the
 * bytes. The binary form is a header (id, name, byte count, type, width, height, each followed by
 * a zero byte), then the raw bytes and one more zero byte. Reading it back is two calls in a fixed
 * order: CreateFromHeaderByteArray allocates rawFile at the declared length, then
 * ReadRawFileFromByteArray fills exactly that many bytes from the same reader.
 */
using System;
using System.IO;
using System.Drawing;
using System.Text;

using utils;
using System.Xml;

namespace examdata.client { 
    namespace examProperties { 
	
        public class AttachmentItem:ITaltetraSerializer {

            public const String XML_ClassTag = "AttachItem";
            public const String XML_TypeTag = "Type";
            public const String XML_FileTag = "File";
            public const String XML_TempFileTag = "TempFile";
            public const String XML_RawFileTag = "RawFile";
            public const String XML_SizeTag = "Size";

            #region Memebers
            /// <summary>
            /// Starts at uint.MaxValue and keeps that value until SetID or the uint constructor
            /// sets it; that value is what getHeaderAsByteArray writes when no id was given. Clone
            /// does not carry the id over.
            /// </summary>
            private uint myID = uint.MaxValue;

            public uint GetID() { return this.myID; }
            public void SetID(uint val) { this.myID = val; }

            public AttachmentItem() { }
            public AttachmentItem(uint ID) { myID = ID; }

            /// <summary>
            /// create an attachment of the given type from the file on disk
            /// </summary>
            /// <param name="AttType"></param>
            /// <param name="fName"></param>
            /// <returns></returns>
            public static AttachmentItem GetSoloAttachItem(AttachmentType AttType, string fName) {
                // The bytes are read from the full path given, while FileName keeps only the name
                // part (FileInfo.Name), so "C:\docs\a.png" is stored as "a.png".
                AttachmentItem item = new AttachmentItem();
                item.AttachType = AttType;
                item.FileName = new FileInfo(fName).Name;
                // Must come after AttachType is set, because readInFile only decodes the size when
                // the type is already IMAGE.
                item.readInFile(fName);
                return item;
            }

            /// <summary>
            /// read the file into the rawfile, and take the size if it is an image
            /// </summary>
            /// <param name="fName"></param>
            public void readInFile(string fName) {
                // A missing file or a null name leaves rawFile as it was, so an existing buffer is
                // not cleared.
                if (fName != null && File.Exists(fName)) {
                    rawFile = utils.Helper.FileReadAllBytesSafe(fName);
                }
                // Only images get a size. Other types keep the default 0x0, which is what the
                // headers and XML then carry.
                if (AttachType == AttachmentType.IMAGE) {
                    MemoryStream ms = new MemoryStream(rawFile);
                    size = Image.FromStream(ms).Size;
                }
            }

            /// <summary>
            /// store the image as the rawfile
            /// </summary>
            /// <param name="im"></param>
            public void readInImage(Image im) {
                // The size is taken from the Image itself, and the bytes are re-encoded in the
                // shared serialize format rather than kept in the source file's own encoding.
                size = im.Size;
                MemoryStream ms = new MemoryStream();
                im.Save(ms, utils.SerializeHelper.SerializeImageFormat);
                rawFile = ms.ToArray();
            }

            private byte[] _rawFile = null;
            private string _fileName;
            public byte[] rawFile {
                get { return _rawFile; }
                set { _rawFile = value; }
            }
            public AttachmentType AttachType { get; set; }
            public Size size { get; set; }
            public String TempFileName { get; set; }
            public String FileName {
                get {
                    return _fileName;
                }
                set {
                    // Cuts everything up to the last platform separator, so "dir\sub\x.doc"
                    // becomes "x.doc" on Windows. A null value throws, because IndexOf is called
                    // on it.
                    if (value.IndexOf(Path.DirectorySeparatorChar) != -1) {
                        _fileName = value.Substring(value.LastIndexOf(Path.DirectorySeparatorChar) + 1);
                    } else {
                        _fileName = value;
                    }
                }
            }

            #endregion

            public AttachmentItem Clone() {
                AttachmentItem result = new AttachmentItem();

                // The array reference is copied, not the bytes, so the clone and the original
                // share one buffer. The id is not copied, so the clone has uint.MaxValue.
                result.rawFile = this.rawFile;
                result.AttachType = this.AttachType;
                result.size = this.size;
                result.TempFileName = this.TempFileName;
                result.FileName = this.FileName;

                return result;
            }

            public override string ToString() {
                StringBuilder s = new StringBuilder();
                s.Append("id=");
                s.Append(myID);
                s.Append("filename=");
                s.Append(_fileName);
                s.Append(" type=");
                s.Append(AttachType);
                s.Append(" size=");
                s.Append(size);
                s.Append(" tempname=");
                s.Append(TempFileName);
                s.Append(" rawfile-");
                if (this.rawFile!=null) {
                    s.Append("len=");
                    s.Append(rawFile.Length);
                    // A sample of bytes 1, 3 and 8 is shown only when the length is at least 9, so
                    // index 8 exists. Shorter buffers log just their length.
                    if (rawFile.Length > 8) {
                        s.Append(" raw=");
                        s.Append(rawFile[1] + "~" + rawFile[3] + "~" + rawFile[8]);
                    }
                } else {
                    s.Append("null");
                }
                return s.ToString();
            }
            /// <summary>
            /// bitmap version of attached rawfile
            /// </summary>
            /// <returns></returns>
            public Image getImageObject() {
                Image img = null;
                // Returns null for non-image types and for an image whose bytes were never loaded.
                // Otherwise the image is decoded fresh on each call.
                if (AttachType == AttachmentType.IMAGE) {
                    if (rawFile != null) {
                        MemoryStream ms = new MemoryStream(rawFile);
                        img = Image.FromStream(ms);
                    }
                }
                return img;
            }
            /// <summary>
            /// return the icon from the rawfile
            /// </summary>
            /// <returns></returns>
            public Icon getFileIcon() {
                try {

                    // The temp file is named "icon_" plus the name part of FileName, so an existing file of that
                    // name is overwritten and then deleted. Any failure is logged and null is
                    // returned.
                    string systBtmpPath = System.IO.Path.GetTempPath();
                    string icBtmpPath = "icon_"+Path.GetFileName(FileName);
                    string fn = systBtmpPath + icBtmpPath;
                    Log.LogMessage("exam.attachmentitem", LogLevel.logINFORM, "geticon - from tempfile={0}", fn);
                    File.WriteAllBytes(fn, rawFile);

                    // Gets the icon the shell links to the file, so the extension of FileName
                    // decides the result. That is why the temp copy keeps the original name part.
                    Icon ic = Icon.ExtractAssociatedIcon(fn);
                    File.Delete(fn);
                    return (ic);
                } catch (Exception ex) {
                    Log.LogMessage("AttachmentItem", LogLevel.logWARN, "Error in getFileIcon ex={0}", ex.ToString());
                }
                return null;
            }


            /// <summary>
            /// Same element and tag names as XmlSerialize but without TempFileName. Size is written
            /// as "width,height", for example "640,480".
            /// </summary>
            internal void GetSummaryXML(XmlWriter writer) {
                writer.WriteStartElement(XML_ClassTag);
                writer.WriteAttributeString(XML_TypeTag, this.AttachType.ToString());
                writer.WriteAttributeString(XML_FileTag,this.FileName);
                writer.WriteAttributeString(XML_SizeTag, this.size.Width+","+this.size.Height);

                writer.WriteEndElement();
            }

            #region XML Tags
            /// <summary>
            /// write this class as a XML string
            /// </summary>
            /// <param name="writer"></param>
            public void XmlSerialize(XmlWriter writer) {
                // Writes attributes only. rawFile is never put into XML, so an item read back from
                // XML has no bytes until they are loaded another way.
                writer.WriteStartElement(XML_ClassTag);
                writer.WriteAttributeString(XML_TypeTag, this.AttachType.ToString());
                writer.WriteAttributeString(XML_FileTag, this.FileName);
                writer.WriteAttributeString(XML_TempFileTag, this.TempFileName);
                writer.WriteAttributeString(XML_SizeTag, this.size.Width + "," + this.size.Height);
                writer.WriteEndElement();
            }

            public void PopulateFromXmlSerializer(XmlReader reader) {
                String tag;
                String[] toks;

                // Keeps reading until the reader is used up. Every AttachItem element met on the
                // way is applied, and a later one overwrites values set by an earlier one.
                do {
                    tag = reader.Name;
                    switch (tag) {
                        case XML_ClassTag:
                            if (reader.HasAttributes) {
                                while (reader.MoveToNextAttribute()) {
                                    switch (reader.Name) {
                                        case XML_TypeTag:
                                            // An unknown type name makes Enum.Parse throw. Nothing
                                            // here catches it, so it goes to the caller.
                                            AttachType = (AttachmentType)Enum.Parse(typeof(AttachmentType), reader.Value);
                                            break;
                                        case XML_FileTag:
                                            FileName = reader.Value;
                                            break;
                                        case XML_TempFileTag:
                                            TempFileName = reader.Value;
                                            break;
                                        case XML_SizeTag:
                                            toks = reader.Value.Split(',');
                                            // A Size value with no comma is ignored and the old
                                            // size stays. "640,480" gives Size(640,480), and any
                                            // tokens after the second are dropped.
                                            if (toks.Length > 1) {
                                                size = new Size(Convert.ToInt32(toks[0]), Convert.ToInt32(toks[1]));
                                            }
                                            break;
                                    }
                                }
                                // Moves the reader back from the last attribute to the element, so
                                // the next Read continues from the element.
                                reader.MoveToElement();
                            }
                            break;
                    }
                } while (reader.Read());
                
            }
            #endregion

            /// <summary>
            /// save the rawfile onto disk in the location, Creates the directories required.
            /// </summary>
            /// <param name="filePath"></param>
            public String saveRawFileTo(string filePath) {
                // A trailing separator means filePath is a directory. It is created if needed and
                // the name part of FileName is appended, so "C:\out\" plus "a.png" writes
                // "C:\out\a.png".
                if (filePath.EndsWith(Path.DirectorySeparatorChar.ToString())) {
                    if (!Directory.Exists(filePath)) {
                        Directory.CreateDirectory(filePath);
                    }
                    filePath += Path.GetFileName(_fileName);
                } else {
                    // Otherwise filePath is the full target. An existing file is deleted first.
                    // When there is no file, the parent directory is created if it is missing.
                    if (File.Exists(filePath)) {
                        File.Delete(filePath);
                    } else if (!Directory.Exists(Path.GetDirectoryName(filePath))) {
                        Directory.CreateDirectory(Path.GetDirectoryName(filePath));
                    }
                }

                Log.LogMessage("exam.attacmentitem", LogLevel.logINFORM, "runFile - write to and run from={0}", filePath);
                File.WriteAllBytes(filePath, rawFile);
                // Returns the path actually written, which differs from the argument in the
                // directory case.
                return (filePath);

            }

            public byte[] getHeaderAsByteArray() {
                try {
                    Log.LogMessage("exam.attachmentitem", LogLevel.logINFORM, "getHeaderAsByteArray()");
                    using (MemoryStream mem = new MemoryStream()) {
                        using (BinaryWriter bw = new BinaryWriter(mem)) {
                            UnicodeEncoding uni = new UnicodeEncoding();
                            // A null FileName is replaced by an empty string on the item itself,
                            // so calling this method changes the object.
                            if (this.FileName == null) {
                                this.FileName = String.Empty;
                            }
                            byte[] theFileName = uni.GetBytes(this.FileName);
                            byte[] theID = BitConverter.GetBytes(this.GetID());
                            // Stays 0 when rawFile is null, which makes the reader allocate an
                            // empty buffer and read only the trailing zero byte.
                            byte[] theLen = BitConverter.GetBytes(0);
                            byte[] theType = BitConverter.GetBytes((int)this.AttachType);
                            byte[] theWidth = BitConverter.GetBytes(this.size.Width);
                            byte[] theHeight = BitConverter.GetBytes(this.size.Height);
                            if (rawFile != null ) theLen = BitConverter.GetBytes(this.rawFile.Length);

                            // Layout, in the platform byte order of BitConverter: id (4), 0, name
                            // byte count (4), 0, UTF-16 name, 0, raw length (4), 0, type (4), 0,
                            // width (4), 0, height (4), 0. That is 31 bytes plus the name, so "ab"
                            // gives 4 name bytes and 35 bytes in all. CreateFromHeaderByteArray
                            // must read the fields in this same order.
                            bw.Write(theID);
                            bw.Write((byte)0);
                            bw.Write(BitConverter.GetBytes(theFileName.Length));
                            bw.Write((byte)0);
                            bw.Write(theFileName);
                            bw.Write((byte)0);
                            bw.Write(theLen);
                            bw.Write((byte)0);
                            bw.Write(theType);
                            bw.Write((byte)0);
                            bw.Write(theWidth);
                            bw.Write((byte)0);
                            bw.Write(theHeight);
                            bw.Write((byte)0);
                            return (mem.ToArray());
                        }
                    }
                } catch (Exception ex) {
                    Log.LogMessage("exam.attachmentItem", LogLevel.logCRIT, "FAILED to create header bytearray from attachment error={0}", ex.ToString());
                }
                return (null);
            }
            public byte[] getRawFileAsByteArray() {
                try {
                    Log.LogMessage("exam.attachmentitem", LogLevel.logINFORM, "getRawFileAsByteArray()");
                    using (MemoryStream mem = new MemoryStream()) {
                        using (BinaryWriter bw = new BinaryWriter(mem)) {

                            // Always ends with one zero byte, which ReadRawFileFromByteArray
                            // consumes after the data. A null rawFile gives the single byte 0.
                            if (this.rawFile != null) bw.Write(this.rawFile);
                            bw.Write((byte)0);
                            return (mem.ToArray());
                        }
                    }
                } catch (Exception ex) {
                    Log.LogMessage("exam.attachmentItem", LogLevel.logCRIT, "FAILED to create bytearray from rawFile error={0}", ex.ToString());
                }
                return (null);
            }
            /// <summary>
            /// create an attachmentitem from the binary header in the reader.
            /// The rawfile is allocated but not read. Returns null if failed.
            /// </summary>
            /// <param name="sw"></param>
            /// <returns></returns>
            public static AttachmentItem CreateFromHeaderByteArray(BinaryReader sw) {
                try {
                    Log.LogMessage("exam.attachmentitem.load", LogLevel.logINFORM, "CreateFromHeaderByteArray()");
                    UnicodeEncoding uni = new UnicodeEncoding();
                    // Each field is read in getHeaderAsByteArray's order. The single ReadByte
                    // calls skip the zero separators without checking them. If fewer than 4 bytes
                    // are left, BitConverter throws, and the catch below returns null.
                    byte[] newid = sw.ReadBytes(4); // 0-3
                    uint id = BitConverter.ToUInt32(newid, 0);
                    sw.ReadByte();
                    byte[] headerFileLen = sw.ReadBytes(4); 
                    int headerFileNameLen = BitConverter.ToInt32(headerFileLen, 0);
                    sw.ReadByte();
                    // Checked before ReadBytes, so a negative or too-large name length fails with
                    // InvalidDataException instead of a large allocation or a short read.
                    CheckLengthInStream(sw, headerFileNameLen);
                    byte[] headerFileName = sw.ReadBytes(headerFileNameLen); 
                    string filename = uni.GetString(headerFileName);
                    sw.ReadByte();
                    byte[] lenBts = sw.ReadBytes(4); 
                    int rawFileLen = BitConverter.ToInt32(lenBts, 0);
                    sw.ReadByte();
                    byte[] atBytes = sw.ReadBytes(4); 
                    AttachmentType at = (AttachmentType)BitConverter.ToInt32(atBytes, 0);
                    sw.ReadByte();
                    byte[] widthBytes = sw.ReadBytes(4); 
                    sw.ReadByte();
                    byte[] heightBytes = sw.ReadBytes(4);
                    Size s = new Size(BitConverter.ToInt32(widthBytes, 0), BitConverter.ToInt32(heightBytes, 0));
                    sw.ReadByte();
                    AttachmentItem returnVal = new AttachmentItem(id);
                    returnVal.FileName = filename;
                    returnVal.AttachType = at;
                    returnVal.size = s;
                    // The declared raw length must fit in the bytes left after the header. For
                    // example, 100 declared with 50 left throws, and the method returns null.
                    CheckLengthInStream(sw, rawFileLen);
                    // Only allocated, not filled. The length of this empty array is what tells
                    // ReadRawFileFromByteArray how many bytes to read next.
                    returnVal.rawFile = new byte[rawFileLen];
                    return (returnVal);
                } catch (Exception ex) {
                    Log.LogMessage("exam.attachmentItem.load", LogLevel.logINFORM, "Exception reading in binary header ex={0}", ex.ToString());
                }
                return (null);
            }

            /// <summary>
            /// make sure a length read from the header is not negative and fits in what is left of the stream
            /// </summary>
            private static void CheckLengthInStream(BinaryReader sw, int len) {
                Stream bs = sw.BaseStream;
                // On a stream that cannot seek, only the negative check applies, because Length
                // and Position are not used.
                if (len < 0 || (bs.CanSeek && len > bs.Length - bs.Position)) {
                    throw new InvalidDataException("invalid length in attachment header: " + len);
                }
            }
            public void ReadRawFileFromByteArray(BinaryReader sw) {
                try {
                    Log.LogMessage("exam.attachmentitem", LogLevel.logINFORM, "ReadRawFileFromByteArray()");
                    if (rawFile != null) {
                        // Reads as many bytes as the buffer from CreateFromHeaderByteArray holds.
                        // If the stream ends early, ReadBytes returns a shorter array, and that
                        // shorter array replaces the buffer.
                        rawFile = sw.ReadBytes(rawFile.Length);
                    } else {
                        Log.LogMessage("exam.attachmentitem", LogLevel.logINFORM, "{0} filename={1} ERROR rawFile null",
                                                this.myID, this.FileName);
                    }
                    // Consumes the zero byte that getRawFileAsByteArray writes after the data. It
                    // is read even when rawFile is null, so the position stays in step. Exceptions
                    // are logged and not rethrown.
                    sw.ReadByte();
                } catch (Exception ex) {
                    Log.LogMessage("exam.attachmentItem", LogLevel.logINFORM, "Exception reading in rawFile ex={0}", ex.ToString());
                }
            }



            /// <summary>
            /// convert this item into a byte array for sending
            /// </summary>
            /// <returns></returns>
            public byte[] GetByteArray() {
                byte[] result = null;
                try {
                    using (MemoryStream mem = new MemoryStream()) {
                        using (BinaryWriter bw = new BinaryWriter(mem)) {
                            Log.LogMessage("exam.attachmentitem", LogLevel.logINFORM, "write out file server id={0}", this.GetID());

                            Log.LogMessage("exam.attachmentitem", LogLevel.logANNOUNCE, "write header=" + this.ToString());

                            // If either part returns null, BinaryWriter.Write throws on the null
                            // array. That is caught below and null is returned instead of a
                            // half-written array.
                            byte[] returnBAry = this.getHeaderAsByteArray();

                            bw.Write(returnBAry);
                            Log.LogMessage("exam.attachmentitem", LogLevel.logANNOUNCE, "write RAW=" + this.ToString());

                            byte[] rawByteArray = this.getRawFileAsByteArray();
                            bw.Write(rawByteArray);
                            result = mem.ToArray();
                        }
                    }
                } catch (Exception ex) {
                    Log.LogMessage("exam.Attachmentitem", LogLevel.logCRIT, "attachmentitem FAILED to create bytearray from attachment ids error={0}", ex.ToString());
                }
                return (result);

            }
            /// <summary>
            /// create an attachment item from a byte array
            /// </summary>
            /// <param name="file"></param>
            /// <returns></returns>
            public static AttachmentItem CreateFromByteArray(byte[] file) {
                // The array is wrapped read-only. A failed header read returns null. A failed raw
                // read is only logged inside ReadRawFileFromByteArray, so the item is still
                // returned.
                using (MemoryStream mem = new MemoryStream(file,false)) {
                    using (BinaryReader sw = new BinaryReader(mem)) {
                        AttachmentItem newitem = AttachmentItem.CreateFromHeaderByteArray(sw);
                        if (newitem == null) {
                            Log.LogMessage("exam.attachmentitem", LogLevel.logWARN, "CreateFromByteArray - header could not be read");
                            return (null);
                        }
                        
                        Log.LogMessage("exam.attachmentitem", LogLevel.logANNOUNCE, "basic loaded2=" + newitem.ToString());
                        newitem.ReadRawFileFromByteArray(sw);
                        Log.LogMessage("exam.attachmentitem", LogLevel.logANNOUNCE, "post-read RAW=" + newitem.ToString());
                        return (newitem);
                    }
                }
            }

            public Image getThumbnailIcon() {
                if (this.AttachType == AttachmentType.IMAGE) {
                    if (this.rawFile != null) {
                        // Scaled to a fixed 80x60 whatever the source proportions, so a 640x640
                        // image is stretched wide.
                        return (Image.FromStream(new System.IO.MemoryStream(this.rawFile)).GetThumbnailImage(80,60,null,IntPtr.Zero));
                    } else {
                        Log.LogMessage("exam.attachmentitem", LogLevel.logWARN, "GetThumbnail from image - rawfile of id={0} is null", this.GetID());
                    }
                } else {
                    // Non-image types go through getFileIcon, which writes a temp file and removes
                    // it again. Any failure there ends up as a null result.
                    Icon result = this.getFileIcon();
                    if (result != null) {
                        return (result.ToBitmap());
                    } else {
                        Log.LogMessage("exam.attachmentitem", LogLevel.logWARN, "GetThumbnail from file - rawfile of id={0} icon is null", this.GetID());
                    }
                }
                return (null);
            }
        }

    }
}
