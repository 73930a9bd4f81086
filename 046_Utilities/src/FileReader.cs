/*
 * Reads a whole file as UTF-8 text and returns an empty string on any failure, so a missing file
 * looks the same as an empty one.
 */
using System.IO;
using System.Text;

namespace Utilities
{
    public static class FileReader
    {
        public static string ReadFileAsUtf8(string path)
        {
            try
            {
                var fileData = File.ReadAllBytes(path);
                return Encoding.UTF8.GetString(fileData);
            }
            catch
            {
                return string.Empty;
            }
        }
    }
}
