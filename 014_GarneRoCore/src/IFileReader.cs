/*
 * Supplies a file's contents as a sequence of lines.
 */
using System.Collections.Generic;

namespace GarneRo.Core
{
    public interface IFileReader
    {
        IEnumerable<string> ReadAllLines();
    }
}
