/*
 * Models a geolocation service reply: a status, a message and a result count, a Datos block of
 * request counters, and a list of per-address matches.
 */
using System.Collections.Generic;

namespace NorroRo.Common.GeoLOC
{
    /// <summary>
    /// One match, with its address broken into string parts; only the ID and the coordinates are
    /// numeric.
    /// </summary>
    public class ItemResponseGeoLoc
    {
        public int ID { get; set; }
        public string Direccion { get; set; }
        public double Latitud { get; set; }
        public double Longitud { get; set; }
        public string Calle { get; set; }
        public string Numero { get; set; }
        public string Colonia { get; set; }
        public string CP { get; set; }
        public string Localidad { get; set; }
        public string Estado { get; set; }
        public string Pais { get; set; }
        /// <summary>
        /// Confiabilidad is a free string, not a number.
        /// </summary>
        public string Confiabilidad { get; set; }
    }
    public class ResponseGeoLoc
    {
        /// <summary>
        /// TotalResultados is a separate value from Resultados.Count, and nothing here keeps the
        /// two equal.
        /// </summary>
        public int TotalResultados { get; set; }
        public int Estatus { get; set; }
        public string Mensaje { get; set; }
        public Datos Datos { get; set; }
        public List<ItemResponseGeoLoc> Resultados { get; set; }

    }
    /// <summary>
    /// Counts results, null results, requests and API requests for one reply.
    /// </summary>
    public class Datos
    {
        public int Resultados { get; set; }
        public int Nulos { get; set; }
        public int Peticiones { get; set; }
        public int PeticionesAPI { get; set; }
    }
}
