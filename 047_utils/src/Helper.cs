/*
 * Two small utilities: a rough character-by-character comparison of two strings, and a file read
 * that retries while the file is locked.
 */
using System;
using System.Linq;
using System.Text;
using System.Drawing.Imaging;
using System.IO.Compression;
using System.IO;
using System.Threading;

namespace utils
{
    public static class Helper
    {
        /// <summary>
        /// Compares characters at the same index, starting at 0 and stopping before the last index
        /// of the shorter string. A differing character from strOne is copied, and a run of matches
        /// shows as at most two dots. For "axcd" and "abcd", indexes 0 to 2 give ".x.". Returns
        /// null when nothing was appended.
        /// </summary>
        public static string Diff(string strOne, string strTwo)
        {
            char[] arrOne = strOne.ToCharArray();
            char[] arrTwo = strTwo.ToCharArray();

            StringBuilder szResult = new StringBuilder();
            int iCanBreak = 0;

            for (int i = 0; i < arrOne.Length-1 && i < arrTwo.Length -1; i++)
            {
                if (arrOne[i] != arrTwo[i])
                {
                    szResult.Append(arrOne[i]);
                    iCanBreak = 0;
                }
                else
                {
                    if (iCanBreak < 2)
                    {
                        szResult.Append(".");
                    }
                    iCanBreak++;
                }
            }
            if (szResult.Length > 0)
            {
                return szResult.ToString();
            }

            return null;
        }

        public static byte[] FileReadAllBytesSafe(string szfName)
        {
            byte[] toReturn = null;
            int iMaxTries = 0;
            // Makes up to 50 attempts, pausing 50 ms after each IOException such as a sharing
            // violation. FileNotFoundException is caught first because it derives from
            // IOException; it stops the loop at once, so the generic exception below is thrown as
            // for a locked file. Other exception types propagate directly.
            while (toReturn == null && iMaxTries < 50)
            {
                iMaxTries++;
                try
                {
                    toReturn = File.ReadAllBytes(szfName);
                }
                catch (FileNotFoundException fe)
                {
                    break;
                }
                catch (IOException ioe)
                {
                    Thread.Sleep(50);
                }
            }

            if (toReturn == null)
            {
                throw new Exception("Couldnt read locked file - retried for 50*50 millisecs");
            }

            return toReturn;
        }
    }
}
