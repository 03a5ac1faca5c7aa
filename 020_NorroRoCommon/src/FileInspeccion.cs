/*
 * FileInspeccion carries a file's bytes for an inspection; System.Text.Json writes them as a
 * base64 string. FileStore keeps only the names.
 */
namespace NorroRo.Common
{
    public class FileInspeccion
    {
        public int InspeccionId { get; set; }
        public string FileName { get; set; }
        public byte[] FileBase64 { get; set; }
        public string InternalName { get; set; }
    }

    public class FileStore
    {
        public string FileName { get; set; }
        public string InternalName { get; set; }
    }
}
