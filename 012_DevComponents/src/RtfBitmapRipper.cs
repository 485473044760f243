/*
 * Finds every picture group in an RTF string, decodes its hex data and saves it as a scaled BMP
 * under the application's "oldExamImport/<examName>" folder. Each group is cut out by brace
 * matching, split into its control-word header and hex body, the header's twip sizes are turned
 * into pixels using the screen DPI cached in static fields, and the decoded image is redrawn at
 * that size and written to disk. One record per picture, in document order, is returned.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

/// <summary>
/// rips bitmap from provided RTF
/// </summary>
static class RtfBitmapRipper
{
    /// <summary>
    /// A struct, so the header routine receives it by ref to fill in the size; elsewhere each
    /// method works on its own copy.
    /// </summary>
    public struct RawBitmapData
    {
        public byte[] imgByteArray;
        public int imgWidth;
        public int imgHeight;
        public ImageFormat imgFormat;
        public string filename;
        public string filepath;

    }

    // need the system dpi to calculate the scaling of the image after it is placed.
    private static float DpiY, DpiX;

    /// <summary>
    /// Extracts every picture from the provided rtf and saves each one as a bitmap file.
    /// </summary>
    /// <param name="rtfToRip">source rtf string</param>
    /// <param name="examName">exam name, used for the folder and file names so the files don't collide.</param>
    /// <param name="questionNumber">question number, used in the file names.</param>
    /// <returns>list of RawBitmapData structs</returns>
    public static List<RawBitmapData> RipBitmapsFromRtf(string rtfToRip, String examName, int questionNumber)
    {

        List<RawBitmapData> listOfRawData = new List<RawBitmapData>();

        if (rtfToRip.Contains(@"{\pict"))
        {
            int firstIndex = rtfToRip.IndexOf(@"{\pict", 0);
            // The screen DPI is read once, from a screen device context, and reused by every later
            // call.
            if (DpiX == 0 || DpiY == 0)
            {
                using (Graphics g = Graphics.FromHwnd(IntPtr.Zero))
                {
                    DpiX = g.DpiX;
                    DpiY = g.DpiY;
                }
            }
            System.IO.Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "oldExamImport", examName));
            int imgCount = 1;
            while (firstIndex > -1)
            {
                // The picture block is taken to end at the brace that closes its group, so nested
                // groups inside the pict are kept with the hex data.
                int lastIndex = FindGroupEnd(rtfToRip, firstIndex);
                string imgRTF = rtfToRip.Substring(firstIndex, lastIndex - firstIndex);

                RawBitmapData bitmapData = RetrieveRawBitmapData(imgRTF);
                // For exam "Bio", question 3, second picture the name is "BioQ3Img2-" plus the
                // minutes elapsed today, then ".bmp".
                bitmapData.filename = examName + "Q" + questionNumber + "Img"+imgCount.ToString() + "-" + DateTime.Now.TimeOfDay.TotalMinutes.ToString() + ".bmp" ;
               
                bitmapData.filepath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "oldExamImport", examName) + Path.DirectorySeparatorChar;
                CreateImage(bitmapData);
                listOfRawData.Add(bitmapData);

                // The search resumes at the closing brace just found, so the next match is the
                // next picture group after this one.
                firstIndex = rtfToRip.IndexOf(@"{\pict", lastIndex);
                imgCount++; //so next tells us order of images.
            }
        }

        return listOfRawData;
    }

    private static RawBitmapData RetrieveRawBitmapData(string imgRTF)
    {
        RawBitmapData bitmapData = new RawBitmapData();

        // Control words and nested groups come first, the hex data after the last of them.
        int indexOfData = FindDataStart(imgRTF);
        // The body runs up to, but not including, the group's closing brace, because the caller's
        // substring stops before it.
        string imgByteArrayString = imgRTF.Substring(indexOfData);
        string rtfImgHeader = imgRTF.Substring(0, indexOfData);

        RetrieveRawBitmapHeaderData(rtfImgHeader, ref bitmapData);

        bitmapData.imgByteArray = ToBinary(imgByteArrayString);
        bitmapData.imgFormat = ImageFormat.Bmp;

        return bitmapData;
    }

    private static void RetrieveRawBitmapHeaderData(string rtfImgHeader, ref RawBitmapData bitmapDataContainer)
    {
        /*
         * dimensions of the bitmap are stored in twips
         * twips * 0.06944445 = pixels
         * this converts the rtf bitmap to bmp bitmap 
         */

        int heightOfPic = 0;
        int widthOfPic = 0;

        // Height
        if (rtfImgHeader.Contains("pichgoal"))
            heightOfPic = RetrieveTagValue("pichgoal", rtfImgHeader);
        else if (rtfImgHeader.Contains("pich"))
            heightOfPic = RetrieveTagValue("pich", rtfImgHeader);

        // Width
        if (rtfImgHeader.Contains("picwgoal"))
            widthOfPic =  RetrieveTagValue("picwgoal", rtfImgHeader);
        else if (rtfImgHeader.Contains("picw"))
            widthOfPic = RetrieveTagValue("picw", rtfImgHeader);

        bitmapDataContainer.imgHeight = ConvertTwipsToPixels(heightOfPic, DpiY);
        bitmapDataContainer.imgWidth = ConvertTwipsToPixels(widthOfPic, DpiX);
        
    }

    private static int RetrieveTagValue(String tag, String rtfHeader)
    {
        // The digits straight after the tag are read; a negative value, whose '-' is not a digit,
        // leaves the buffer empty and gives 0.
        int indexOfTag = rtfHeader.IndexOf(tag);
        int firstChar = indexOfTag + tag.Length;
        int endChar = firstChar;
        StringBuilder value = new StringBuilder();
        while (IsDigit(rtfHeader[endChar]))
            value.Append(rtfHeader[endChar++]);

        int result = 0;
        if (int.TryParse(value.ToString(), out result))
            return result;
        else
            return 0;
    }

    private static int ConvertTwipsToPixels(int measurementInTwips, float dpiForConvert)
    {
        // Twips are 1/1440 inch, so 1440 twips times 0.06944445 is 100, and at 96 DPI that becomes
        // 100 * 96 / 100 = 96 pixels.
        return (int)Math.Round(measurementInTwips * 0.06944445f * dpiForConvert / 100);
    }

    /// <summary>
    /// Returns the index of the brace that closes the group opened at start, or -1 if the string
    /// ends first.
    /// </summary>
    private static int FindGroupEnd(string rtf, int start)
    {
        int depth = 0;
        for (int i = start; i < rtf.Length; i++)
        {
            char ch = rtf[i];
            // A backslash skips the next character, so escaped braces do not change the depth.
            if (ch == '\\')
                i++;
            else if (ch == '{')
                depth++;
            else if (ch == '}' && --depth == 0)
                return i;
        }
        return -1;
    }

    /// <summary>
    /// Returns the index of the first non-space character outside any nested group and not part of
    /// a control word, starting after the opening brace; with no such character it returns the
    /// length, giving empty data.
    /// </summary>
    private static int FindDataStart(string rtf)
    {
        int depth = 0;
        for (int i = 1; i < rtf.Length; i++)
        {
            char ch = rtf[i];
            if (ch == '\\')
            {
                // A control word: letters, an optional signed number and one space.
                if (i + 1 < rtf.Length && !Char.IsLetter(rtf[i + 1]))
                {
                    // A control symbol such as a backslash followed by a non-letter takes exactly
                    // two characters.
                    i++;
                    continue;
                }
                while (i + 1 < rtf.Length && Char.IsLetter(rtf[i + 1]))
                    i++;
                if (i + 1 < rtf.Length && rtf[i + 1] == '-')
                    i++;
                while (i + 1 < rtf.Length && IsDigit(rtf[i + 1]))
                    i++;
                if (i + 1 < rtf.Length && rtf[i + 1] == ' ')
                    i++;
            }
            else if (ch == '{')
                depth++;
            else if (ch == '}')
                depth--;
            else if (depth == 0 && !Char.IsWhiteSpace(ch))
                return i;
        }
        return rtf.Length;
    }

    private static bool IsDigit(int character)
    {
        return (('0' <= character) && (character <= '9'));
    }

    private static void CreateImage(RawBitmapData bitmapData)
    {
        

        // The data must be in a format GDI+ can decode; it is then drawn scaled into a new bitmap
        // of the pixel size from the header, and a width or height of 0 makes the Bitmap
        // constructor throw.
        Image rtfImage = Image.FromStream(new MemoryStream(bitmapData.imgByteArray, 0, bitmapData.imgByteArray.Length));
        Bitmap newBMP = new Bitmap(new Bitmap(bitmapData.imgWidth, bitmapData.imgHeight, rtfImage.PixelFormat));

        Graphics gfx = Graphics.FromImage(newBMP);
        gfx.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;
        gfx.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
        gfx.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
        RectangleF rectgImageBounds = new RectangleF(0, 0, bitmapData.imgWidth, bitmapData.imgHeight);

        gfx.DrawImage(rtfImage, rectgImageBounds);

        // The file is written to the folder path plus file name, both set by the caller before
        // this call.
        newBMP.Save(bitmapData.filepath + bitmapData.filename, bitmapData.imgFormat);

        gfx.Dispose();
        newBMP.Dispose();
        rtfImage.Dispose();
    }

    private static byte[] ToBinary(String imageDataHex)
    {
        if (imageDataHex == null) throw new System.ArgumentNullException("imageDataHex");

        int charCount = imageDataHex.Length;
        int byteCount = charCount / 2;
        byte[] byteValues = new byte[byteCount];
        StringBuilder hex = new StringBuilder(2);

        int n = 0;
        // Whitespace, such as the line breaks RTF puts in hex data, is skipped, and every two
        // remaining characters are parsed as one byte; a non-hex character makes Byte.Parse throw.
        for (int i = 0; i < charCount; ++i)
        {
            char c = imageDataHex[i];

            if (!Char.IsWhiteSpace(c))
            {
                hex.Append(imageDataHex[i]);
                if (hex.Length == 2)
                {

                    byteValues[n++] = Byte.Parse(hex.ToString(), System.Globalization.NumberStyles.HexNumber);
                    hex.Remove(0, 2);
                }
            }
        }

        return byteValues;
    }
}
