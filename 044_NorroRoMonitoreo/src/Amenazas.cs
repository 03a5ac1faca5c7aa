using System.Text.Json;
using System.Text.Json.Serialization;
using Microsoft.Extensions.Logging;
using NorroRo.Common;

namespace NorroRo.Monitoreo
{
    /// <summary>
    /// The monitor's hazard events, read from the file at path: a JSON list of events
    /// {Ramo, RutaAME, RutaOverlay} in the order they were published, the last one the newest.
    /// </summary>
    public class Amenazas
    {
        private readonly ILogger _logger;
        private readonly string _path;

        public Amenazas(ILogger logger, string path)
        {
            _logger = logger;
            _path = path;
        }

        /// <summary>
        /// Every event, or an empty list when the file is missing or unreadable.
        /// </summary>
        public async Task<List<ItemAmenaza>> GetAllAmenazas()
        {
            try
            {
                if (string.IsNullOrEmpty(_path) || !File.Exists(_path))
                    return new List<ItemAmenaza>();
                await using var stream = File.OpenRead(_path);
                var opciones = new JsonSerializerOptions { PropertyNameCaseInsensitive = true, Converters = { new JsonStringEnumConverter() } };
                return await JsonSerializer.DeserializeAsync<List<ItemAmenaza>>(stream, opciones) ?? new List<ItemAmenaza>();
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "GetAllAmenazas");
                return new List<ItemAmenaza>();
            }
        }

        /// <summary>
        /// The newest event, or null when there is none.
        /// </summary>
        public async Task<ItemAmenaza> GetUltimaAmenaza() => (await GetAllAmenazas()).LastOrDefault();
    }
}
