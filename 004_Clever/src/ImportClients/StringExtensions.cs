/*
 * Turns backslash-separated relative paths into paths under the application base directory, using
 * the platform's separator.
 */
using System;
using System.IO;

namespace Clever.ImportClients
{
    public static class StringExtensions
    {
        public static string PrependApplicationLocationToPath(this string path)
        {
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path.Replace('\\', Path.DirectorySeparatorChar));
        }
    }
}
