/*
 * Reads every line of a fixed file path in one call through IFileReader and returns them as an
 * array.
 */
using System.Collections.Generic;
using System.IO;

namespace GarneRo.Core.IO
{
    public class FileReader : IFileReader
    {
        private readonly string _path;
        public FileReader(string path)
        {
            _path = path;
        }

        public IEnumerable<string> ReadAllLines()
        {
            return File.ReadAllLines(_path);
        }
    }
}
