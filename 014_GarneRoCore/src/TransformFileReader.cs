/*
 * Reads all lines of a fixed file path and passes each line through a caller-supplied string
 * transform, mirroring TransformFileWriter.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace GarneRo.Core
{
    public class TransformFileReader : IFileReader
    {
        private readonly string _path;
        private readonly Func<string, string> _transform;

        public TransformFileReader(string path, Func<string, string> transform)
        {
            _path = path;
            _transform = transform;
        }

        #region IFileReader members

        public IEnumerable<string> ReadAllLines()
        {
            // The file is read in one call, but the transform runs lazily and runs again on each
            // enumeration of the result.
            return File.ReadAllLines(_path).Select(_transform);
        }

        #endregion
    }
}
