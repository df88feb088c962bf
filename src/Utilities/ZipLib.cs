/*
 * Packs the files of one folder, and optionally of every folder below it, into one new zip archive
 * at the given level. ZipDirectory adds the top-level files and then passes each subfolder to
 * ZipChildren. ZipChildren adds that folder's files and recurses depth-first into its own
 * subfolders, and a single Save follows at the end.
 */
using Ionic.Zip;
using Ionic.Zlib;

namespace CrmSynchAddIn.Utilities
{
    class ZipLib
    {
        public static void ZipDirectory(string sourceDirectory, string destinationFile, int level, bool recursive)
        {
            // A new archive each time: an archive left from an earlier run is replaced, not added to.
            using (var zip = new ZipFile())
            {
                zip.CompressionLevel = (CompressionLevel)level;
                foreach (var file in System.IO.Directory.GetFiles(sourceDirectory))
                {
                    zip.AddFile(file);
                }
                // When recursive is false, files in subfolders are left out.
                if (recursive)
                {
                    foreach (var directory in System.IO.Directory.GetDirectories(sourceDirectory))
                    {
                        ZipChildren(zip, directory);
                    }
                }
                
                zip.Save(destinationFile);
            }
        }

        
        /// <summary>
        /// The files in each folder are added before its subfolders are descended into.
        /// </summary>
        private static void ZipChildren(ZipFile zip, string directory)
        {
            foreach (var file in System.IO.Directory.GetFiles(directory))
            {
                zip.AddFile(file);
            }
            foreach (var dir in System.IO.Directory.GetDirectories(directory))
            {
                ZipChildren(zip, dir);
            }
        }
    }
}
