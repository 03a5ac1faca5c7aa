/*
 * Form model with a Periodo list, a required Recargo value and a flag, plus static helpers that
 * turn the period list into compact JSON and back with System.Text.Json.
 */
using NorroRo.Common.Evaluacion;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Text.Json;

namespace NorroRo.Common
{
    public class BasicConfigurationViewModel
    {
        public List<Periodo> Periodos { get; set; }
        [Required]
        public double Recargo { get; set; }
        public bool DiasConsecuenciales { get; set; }

        /// <summary>
        /// Invalid JSON makes the serializer throw, and a JSON null literal gives back null rather
        /// than an empty list.
        /// </summary>
        public static List<Periodo> DeserializePeriodos(string periodos)
        {
            return JsonSerializer.Deserialize<List<Periodo>>(periodos);
        }
        public static string SerializePeriodos(List<Periodo> periodos)
        {
            // Non-indented output keeps the whole list on one line, the form DeserializePeriodos
            // reads back.
            var options = new JsonSerializerOptions()
            {
                WriteIndented = false
            };
            return JsonSerializer.Serialize<List<Periodo>>(periodos, options);
        }
    }
}
