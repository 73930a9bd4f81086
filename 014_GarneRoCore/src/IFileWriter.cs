/*
 * Writes a sequence of lines out to a file.
 */
using System.Collections.Generic;

namespace GarneRo.Core
{
    public interface IFileWriter
    {
        void WriteLines(IEnumerable<string> lines);
    }
}
