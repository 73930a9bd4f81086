/*
 * Writes lines to a fixed path after passing each one through a caller-supplied string transform,
 * and replaces any existing file contents.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace GarneRo.Core.IO
{
    public class TransformFileWriter : IFileWriter
    {
        private readonly string _path;
        private readonly Func<string, string> _transform;

        public TransformFileWriter(string path, Func<string, string> transform)
        {
            _path = path;
            _transform = transform;
        }

        public void WriteLines(IEnumerable<string> lines)
        {
            // Select is lazy, so the transform runs line by line as WriteAllLines enumerates the
            // sequence.
            var transformLines = lines.Select(_transform);
            File.WriteAllLines(_path, transformLines);

        }
    }
}
