/*
 * Pairs an open FileStream with its content type and name. Whoever consumes it must close the
 * stream.
 */
namespace NorroRo.Common
{
    using System.IO;

    public class ResponseFile
    {
        public FileStream FileStream { get; set; }
        public string ContentType { get; set; }
        public string NameFile { get; set; }
    }
}
