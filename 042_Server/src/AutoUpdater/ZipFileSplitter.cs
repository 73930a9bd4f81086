/*
 * Moves chosen entries out of one zip archive into a new one. Each source entry whose file name is
 * in the exclusion list is copied, under its full path, into a freshly created destination
 * archive. The entry is then removed from the source, which is opened in update mode and so is
 * rewritten in place when it is disposed.
 */
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;

namespace Server.AutoUpdater
{
    public class ZipFileSplitter
    {
        public static void RemoveSelectedFilesFromZipAndPlaceInAnotherZipFile(IEnumerable<string> filesToExclude, string sourceFile, string destFile)
        {
            // ZipArchiveMode.Create throws if the destination file already exists, so any earlier
            // file is removed first.
            File.Delete(destFile);

            using (var output = ZipFile.Open(destFile, ZipArchiveMode.Create))
            {
                using (var source = ZipFile.Open(sourceFile, ZipArchiveMode.Update))
                {
                    var entriesToDelete = new List<ZipArchiveEntry>();
                    foreach (var entry in source.Entries)
                    {
                        // The match uses Name, not FullName. An excluded "a.dll" therefore matches
                        // both "a.dll" and "bin/a.dll".
                        if (filesToExclude.Contains(entry.Name))
                        {
                            using (var openEntry = entry.Open())
                            {
                                using (var newEntry = output.CreateEntry(entry.FullName).Open())
                                {
                                    openEntry.CopyTo(newEntry);
                                }
                            }

                            entriesToDelete.Add(entry);
                        }
                    }

                    // Deleting inside the first loop would change Entries while it is being
                    // enumerated, so deletion waits until copying is done.
                    foreach (var entry in entriesToDelete)
                    {
                        entry.Delete();
                    }
                }
            }
        }
    }
}
