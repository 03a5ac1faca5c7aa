using System.IO.Compression;

namespace NorroRo.Core
{
    public static class ZipArchiveExtensions
    {
        /// <summary>
        /// Adds every file under sourceDirectory to the archive, below a folder named entryName,
        /// keeping the subfolders.
        /// </summary>
        public static void CreateEntryFromDirectory(this ZipArchive archive, string sourceDirectory, string entryName)
        {
            foreach (string file in Directory.GetFiles(sourceDirectory, "*", SearchOption.AllDirectories))
            {
                string relative = Path.GetRelativePath(sourceDirectory, file).Replace('\\', '/');
                archive.CreateEntryFromFile(file, entryName + "/" + relative);
            }
        }
    }
}
