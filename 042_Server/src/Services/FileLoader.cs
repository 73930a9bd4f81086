/*
 * Opens an existing file as a stream; FileMode.Open throws if the file is missing, and the caller
 * must dispose the stream.
 */
using System.IO;

namespace Server.Services
{
    public class FileLoader: IFileLoader
    {
        public Stream Open(string filename)
        {
            return File.Open(filename, FileMode.Open);
        }
    }
}
