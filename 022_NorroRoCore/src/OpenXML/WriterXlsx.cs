/*
 * Keeps a TIPO_CARTERA value, a file path and a logger, all set once by the constructor and
 * read-only afterwards.
 */
using Microsoft.Extensions.Logging;
using NorroRo.Common;

namespace NorroRo.Core.OpenXML
{
    public class WriterXlsx
    {
        private readonly TIPO_CARTERA tipo;
        private readonly string pathFile;
        private readonly ILogger _logger;

        /// <summary>
        /// No argument is checked, so a null path or logger is stored as given.
        /// </summary>
        public WriterXlsx(TIPO_CARTERA tipo, string pathFile, ILogger logger)
        {
            this.tipo = tipo;
            this.pathFile = pathFile;
            _logger = logger;
        }
    }
}
