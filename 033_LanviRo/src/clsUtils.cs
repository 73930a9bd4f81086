/*
 * Collects static helpers for converting between megabytes and bytes, shrinking images while
 * keeping their proportions, copying folder trees, turning image files or images into base64
 * strings and back, and appending timestamped lines to log files. The methods share no state, only
 * the constants, and timeFormatStr is also the base of each log line's timestamp.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Drawing.Imaging;
using System.Net.NetworkInformation;
using System.Net.Sockets;


namespace LanviRo
{
    public class clsUtils
    {

        /// <summary>
        /// LogToFile appends ":ss" to this pattern, so log lines carry seconds.
        /// </summary>
        public const string timeFormatStr = "yyyy-MM-dd HH:mm";
        public const int DefaultBtnHeight = 32;
        public const int DefaultBtnWidth = 42;
        public const int smallgap = 3, NormGap = 8;

        public static long ConvertMBtoBytes(long MbVal)
        {
            // Uses binary megabytes, so 5 becomes 5 * 1024 * 1024 = 5,242,880.
            return MbVal*1024*1024;
        }

        public static long ConvertBytestoMB(long byteVal)
        {
            // Integer division truncates, so 1,572,864 bytes (1.5 MB) gives 1.
            return byteVal / 1024 / 1024;
        }

        /*
       maintains aspect ratio and scales an image down
     */
        public static Image scaleImageDownWtAspectRatio(Image im, Size maxSize )
        {

            if (im == null) return null;

            // scale
            int nW = im.Width;
            int nH = im.Height;
            // Returns the same instance, not a new bitmap, only when the image is strictly smaller
            // than maxSize in both dimensions.
            if (maxSize.Width > nW && maxSize.Height > nH) return im;
            var ratioX = (float)maxSize.Width / nW;
            var ratioY = (float)maxSize.Height / nH;
            // The smaller ratio makes both sides fit: 800x400 into 200x200 gives ratios 0.25 and
            // 0.5, so 0.25 is used and the result is 200x100.
            if (ratioY < ratioX)
                ratioX = ratioY;
            // The int cast truncates any fractional pixels.
            nW = (int)(nW * ratioX);
            nH = (int)(nH * ratioX);
            Image newIm = new Bitmap(im, nW, nH);
            return newIm;
        }

        // copy folder
        public static void CopyFilesRecursively(DirectoryInfo source, DirectoryInfo target)
        {
            // Subfolders are mirrored first through CreateSubdirectory, then files are copied with
            // overwrite enabled.
            foreach (DirectoryInfo dir in source.GetDirectories())
                CopyFilesRecursively(dir, target.CreateSubdirectory(dir.Name));
            foreach (FileInfo file in source.GetFiles())
                file.CopyTo(System.IO.Path.Combine(target.FullName, file.Name), true);
        }

        // used c# base64 string for image conversions
        public static string GetBase64ImgFromFilename(string filename)
        {
            if (string.IsNullOrEmpty(filename))
                return null;

            using (FileStream fs = new FileStream(filename, FileMode.Open, FileAccess.Read))
            {
                // Convert Image to byte[]
                byte[] imageBytes = new byte[fs.Length];
                // The file's raw bytes are encoded unchanged, so the string keeps the file's own
                // format, unlike ConvertImageToBase64Str.
                fs.Read(imageBytes, 0, (int)fs.Length);
                fs.Flush();
                fs.Close();

                // Convert byte[] to Base64 String
                string base64String = Convert.ToBase64String(imageBytes);

                return base64String;
            }
        }


        #region image utility

        // convert image to base64 string
        public static string ConvertImageToBase64Str(Image img)
        {
            using (var m = new MemoryStream())
            {
                // Re-encodes as JPEG whatever the source format was.
                img.Save(m, ImageFormat.Jpeg);
                byte[] imageBytes = m.ToArray();
                // Convert byte[] to Base64 String
                string base64String = Convert.ToBase64String(imageBytes);
                return base64String;
            }


        }



        public static Image ImageFromBase64Str(string data)
        {
            if (data == null)
                return null;
            var im = Convert.FromBase64String(data);
            // The stream is not disposed because an Image created from a stream needs that stream
            // to stay open for the image's lifetime.
            MemoryStream ms = new MemoryStream(im, 0, im.Length);
            ms.Write(im, 0, im.Length);
            Image image = Image.FromStream(ms, true);

            return image;

        }


#endregion

        /// <summary>
        /// Saves log strings to a text file, newline appended on each call
        /// </summary>
        /// <param name="pText"></param>
        public static void LogToCritical(string pText)
        {

            // Routes critical messages to a fixed file through LogToFile.
            LogToFile(pText, "C:\\TaltetraCriticalErrors.txt");
        }

        /// <summary>
        /// Saves log strings to a text file, newline appended on each call
        /// </summary>
        /// <param name="pText"></param>
        public static void LogToFile(string pText, string pFileName="C:\\DebugLog.txt")
        {
            StreamWriter Ostream = null;

            // Any failure, such as a missing folder or denied access, is swallowed, so logging
            // never throws to the caller.
            try
            {
                // AppendText creates the file if it does not exist; each line is a timestamp, a
                // tab and the text.
                Ostream = System.IO.File.AppendText(pFileName);
                Ostream.AutoFlush = true;
                Ostream.WriteLine(System.DateTime.Now.ToString(timeFormatStr+":ss") + "\t" + pText);

            }
            catch (Exception)
            {}
            finally
            {
                // Ostream stays null when AppendText failed.
                if (Ostream!=null)
                {
                    Ostream.Close();
                    Ostream.Dispose();
                }
            }
        }

    }

}
