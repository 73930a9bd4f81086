using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Text;

/// <summary>
/// RtfBitmapRipper methods are used to pull embedded bitmaps from RTF text.
/// </summary>
/// <remarks>
/// RtfBitmapRipper takes a raw RTF string and looks for pict tagged sections. Those raw bitmaps are then
/// reconstructed into bitmap files with unique filenames in a folder for the exam, and their data is returned.
/// Note that this class, and these methods only work with RTF text, they will have no effect
/// on text with embedded bitmaps or images that have not been embedded via RTF.
/// </remarks>
static class RtfBitmapRipper {

    /// <summary>
    /// RawBitmapData is a struct used to hold the raw binary bitmap as well as additional information about the image.
    /// </summary>
    public struct RawBitmapData
    {
        /// <summary>
        /// Byte array containing the raw binary from the bitmap image.
        /// </summary>
        public byte[] imgByteArray;
        /// <summary>
        /// The width of the image stored.
        /// </summary>
        public int imgWidth;
        /// <summary>
        /// The height of the image stored.
        /// </summary>
        public int imgHeight;
        /// <summary>
        /// The format of the binary image stored.
        /// </summary>
        public System.Drawing.Imaging.ImageFormat imgFormat;
        /// <summary>
        /// The name of the image created when the binary was converted back to a bitmap.
        /// </summary>
        public string filename;
        /// <summary>
        /// The path at which the bitmap was stored upon creation.
        /// </summary>
        public string filepath;
    }

    static float DpiY;
    static float DpiX;

    /// <summary>
    /// RipBitmapsFromRTF takes an rtf string <paramref name="rtfToRip"/>, saves its embedded bitmaps as files,
    /// and then returns a list of raw image data back to the caller.
    /// </summary>
    /// <param name="rtfToRip">The rtf text that contains embedded bitmaps.</param>
    /// <param name="examName">Exam name</param>
    /// <param name="questionNumber">Question number</param>
    /// <returns>A List of RawBitmapData containing the images pulled from the RTF text.</returns>
    public static List<RawBitmapData> RipBitmapsFromRtf(string rtfToRip, string examName, int questionNumber)
    {
        List<RawBitmapData> rawImgList = new List<RawBitmapData>();

        //Determine whether the RTF data contains bitmapped images.
        if (rtfToRip.Contains("{\\pict"))
        {
            int startOfImgData = rtfToRip.IndexOf("{\\pict", 0); //The first embedded bitmap.
            int rawImgDataEndPos;
            
            if(RtfBitmapRipper.DpiX == 0 || RtfBitmapRipper.DpiY == 0)
            {
                using (Graphics graph = Graphics.FromHwnd(IntPtr.Zero))
                {
                    DpiX = graph.DpiX;
                    DpiY = graph.DpiY;
                }
            }

            Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory + "oldExamImport\\" + examName);

            int counter = 1;

            while (startOfImgData > -1) //-1 is what .NET returns when string is not found using IndexOf(string).
            {

                rawImgDataEndPos = FindGroupEnd(rtfToRip, startOfImgData);

                RawBitmapData bitmapToAdd = RetrieveRawBitmapData(rtfToRip.Substring(startOfImgData, (rawImgDataEndPos - startOfImgData)));

                // Add Name of the Bitmap to get UNIQUE Names...
                bitmapToAdd.filename = examName + "Q" + questionNumber.ToString() +
                    "Img" + counter.ToString() + "-" + DateTime.Now.TimeOfDay.TotalMinutes.ToString() + ".bmp";

                // Incl. Path
                bitmapToAdd.filepath = AppDomain.CurrentDomain.BaseDirectory + "oldExamImport\\" + examName + "\\";

                CreateImage(bitmapToAdd);

                rawImgList.Add(bitmapToAdd);
                startOfImgData = rtfToRip.IndexOf("{\\pict", rawImgDataEndPos);
                counter++;
            }

        }


        return rawImgList;
    }

    /// <summary>
    /// Retrieves the data from the RTF binary bitmap source and compiles it into a RawBitmapData struct.
    /// </summary>
    /// <param name="imgRTF">RTF string from the bitmapped image.</param>
    /// <returns>A RawBitmapData struct composed from the string passed in through imgRTF.</returns>
    static RawBitmapData RetrieveRawBitmapData(string imgRTF)
    {
        RawBitmapData returnBitmap = new RawBitmapData();

        int endOfImgHeader = imgRTF.IndexOfAny(new char[] { ' ', '\r', '\n' }, imgRTF.LastIndexOf('\\')); //The space or line break after the last control word.
        String imgDataHex = imgRTF.Substring(endOfImgHeader + 1, imgRTF.Length - (endOfImgHeader+1));

        RetrieveRawBitmapHeaderData(imgRTF.Substring(0, endOfImgHeader + 1), ref returnBitmap);


        returnBitmap.imgByteArray = ToBinary(imgDataHex);
        returnBitmap.imgFormat = ImageFormat.Bmp;



        return returnBitmap;
    }

    /// <summary>
    /// Sets the header-tagged data within the RawBitmapData structure.
    /// </summary>
    /// <param name="rtfImgHeader">RTF text header from the embedded images.</param>
    /// <param name="bitmapDataContainer">Reference to the bitmap data container being used.</param>
    static void RetrieveRawBitmapHeaderData(string rtfImgHeader, ref RawBitmapData bitmapDataContainer)
    {
        int imgHeightTwips = 0;
        int imgWidthTwips = 0;

        if (rtfImgHeader.Contains("pichgoal"))
        {
            imgHeightTwips = RetrieveTagValue("pichgoal", rtfImgHeader);
        }
        else if (rtfImgHeader.Contains("pich"))
        {
            imgHeightTwips = RetrieveTagValue("pich", rtfImgHeader);
        }

        if (rtfImgHeader.Contains("picwgoal"))
        {
            imgWidthTwips = RetrieveTagValue("picwgoal", rtfImgHeader);
        }
        else if (rtfImgHeader.Contains("picw"))
        {
            imgWidthTwips = RetrieveTagValue("picw", rtfImgHeader);
        }

        bitmapDataContainer.imgHeight = ConvertTwipsToPixels(imgHeightTwips, DpiY);
        bitmapDataContainer.imgWidth = ConvertTwipsToPixels(imgWidthTwips, DpiX);




    }

    /// <summary>
    /// Retrieves the tagged int <paramref name="tag"/>in the <paramref name="rtfHeader"/>.
    /// </summary>
    /// <param name="tag">The tag value whose value is being sought.</param>
    /// <param name="rtfHeader">The full RTF header section containing the <paramref name="tag"/>.</param>
    /// <returns>The integer value associated with the tag, if available.</returns>
    /// <remarks>
    /// RTF captures the width and height of the image in two ways, through header-data in the image data, and extended data
    /// for the image captured in yet another section of the RTF text. Extended header-data provides the most accurate reference,
    /// and that information is returned first. If it is not present, or is invalid, the basic header data provides the information.
    /// </remarks>
    static int RetrieveTagValue(string tag, string rtfHeader)
    {
        //Calculate value from "pichgoal2390" where 2390 is the measurement in twips.
        int tagPosition = rtfHeader.IndexOf(tag) + tag.Length; //Capture the location of 2390 number value (in our example above.)

        StringBuilder imgHeight = new StringBuilder();

        //Retrieve just the number measured in twips.
        while (IsDigit(rtfHeader[tagPosition]))
        {
            imgHeight.Append(rtfHeader[tagPosition]);
            tagPosition++; //Get the next character.
        }

        int returnValue = 0;

        if (Int32.TryParse(imgHeight.ToString(), out returnValue))
        {
            return returnValue;
        }

        return 0;
    }


    /// <summary>
    /// Converts a twip measurement to a pixel measurement.
    /// </summary>
    /// <param name="measurementInTwips">the value to be converted into pixels.</param>
    /// <returns>An integer value representing the measurement (in pixels) of the input parameter (<paramref name="measurementInTwips"/>).</returns>
    static int ConvertTwipsToPixels(int measurementInTwips, float dpiForConvert)
    {                                     
        return (int)Math.Round((double)(measurementInTwips * 0.06944445f * dpiForConvert / 100f));//1440 twips per inch: twips * (100 / 1440) * (dpi / 100).
    }

    /// <summary>
    /// Simple character (number) comparison.
    /// </summary>
    /// <param name="character">Character to be compared (in ASCII value).</param>
    /// <returns>True, if the character passed in is found between 48 and 57 on the ASCII character map. False, otherwise.</returns>
    static bool IsDigit(int character)
    {
        return (character >= 48 && character <= 57);
    }

    /// <summary>
    /// Finds the closing brace matching the group opened at <paramref name="groupStart"/>.
    /// </summary>
    /// <param name="rtf">The rtf text.</param>
    /// <param name="groupStart">Position of the opening brace.</param>
    /// <returns>Position of the matching closing brace, or -1 if not found.</returns>
    private static int FindGroupEnd(string rtf, int groupStart)
    {
        int depth = 0;
        for (int i = groupStart; i < rtf.Length; i++)
        {
            if (rtf[i] == '\\') { i++; continue; } //Skip escaped characters.
            if (rtf[i] == '{') depth++;
            else if (rtf[i] == '}' && --depth == 0) return i;
        }
        return -1;
    }

    /// <summary>
    /// Implements the bitmap data to create and store a bitmap image for later use.
    /// </summary>
    /// <param name="bitmapData">Raw bitmap data from the RTF header.</param>
    static void CreateImage(RawBitmapData bitmapData)
    {
        MemoryStream ms = new MemoryStream(bitmapData.imgByteArray, 0, bitmapData.imgByteArray.Length);

        Image img = Image.FromStream(ms);
        
        Bitmap rippedBitmap = new Bitmap(new Bitmap(bitmapData.imgWidth, bitmapData.imgHeight, img.PixelFormat));
        Graphics g = Graphics.FromImage(rippedBitmap);

        //ADD SMOOTHING

        g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;
        g.SmoothingMode = SmoothingMode.HighQuality;
        g.InterpolationMode = InterpolationMode.HighQualityBicubic;

        RectangleF sourceRect = new RectangleF(0, 0, bitmapData.imgWidth, bitmapData.imgHeight);

        g.DrawImage(img, sourceRect);


        rippedBitmap.Save(bitmapData.filepath + bitmapData.filename, bitmapData.imgFormat);

        g.Dispose();
        rippedBitmap.Dispose();
        img.Dispose();
    }

#region extraCode


    /// <summary>
    /// Transforms the hex string into a binary array.
    /// </summary>
    /// <param name="imageDataHex">The hex data from the RTF section.</param>
    /// <returns>A binary array of the hex data.</returns>
    static byte[] ToBinary(string imageDataHex)
    {
        if(imageDataHex == null)
        {
            throw new ArgumentNullException("imageDataHex");
        }

        int hexLength = imageDataHex.Length;
        byte[] parsedHexData = new byte[hexLength / 2]; //Shifts each into 8 bits (1 byte) from 16 bits as string.

        StringBuilder hexByte = new StringBuilder(2);

        int imgByteArrayIndex = 0;
        
        for (int i = 0; i < hexLength; i++)
        {
            if(!Char.IsWhiteSpace(imageDataHex[i])) //Toss out whitespace.
            {
                hexByte.Append(imageDataHex[i]); //Append each character to the StringBuilder.

                if(hexByte.Length == 2) //Each hex value is 2 characters wide. Collect as many as we need.
                {

                    parsedHexData[imgByteArrayIndex] = (byte)(Byte.Parse(hexByte.ToString(), NumberStyles.HexNumber));
                    imgByteArrayIndex++;
                    hexByte.Remove(0, 2); //Remove the characters so we can use it again quickest.
                }               
            }
        }

        return parsedHexData;
    }
#endregion
}
