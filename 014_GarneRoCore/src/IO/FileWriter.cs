/*
 * Writes lines to a fixed file path through IFileWriter, creating the file or overwriting it on
 * each call.
 */
using System.Collections.Generic;
using System.IO;

namespace GarneRo.Core.IO
{
    public class FileWriter : IFileWriter
    {
        private string _path;

        public FileWriter(string path)
        {
            _path = path;
        }

        public void WriteLines(IEnumerable<string> lines)
        {
            File.WriteAllLines(_path, lines);
        }
    }
}
