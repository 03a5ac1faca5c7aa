/*
 * An Inciso has an identifier, an id, a Coordinates location and a list of InspeccionItem entries.
 * Each entry refers to one inspection by TIPO_INSPECCION and id, and CampaniaId is nullable, so an
 * inspection may have no campaign. InspeccionListItem repeats those fields and adds the creation
 * date both as text and as a DateTime.
 */
namespace NorroRo.Common
{
    using System;
    using System.Collections.Generic;

    public class Inciso
    {
        public string Identificador { get; set; }
        public int IncisoId { get; set; }
        public Coordinates Localizacion { get; set; }
        public List<InspeccionItem> Inspecciones { get; set; }

    }

    public class InspeccionItem
    {
        public TIPO_INSPECCION TipoInspeccion { get; set; }
        public int InspeccionId { get; set; }
        public int? CampaniaId { get; set; }
        public string IdentificadorCampania { get; set; }
        public string Identificador { get; set; }
    }

    public class InspeccionListItem
    {
        public TIPO_INSPECCION TipoInspeccion { get; set; }
        public int InspeccionId { get; set; }
        public int? CampaniaId { get; set; }
        public string IdentificadorCampania { get; set; }
        public string Identificador { get; set; }
        public string FechaCreacion { get; set; }
        public DateTime Fecha { get; set; }
    }
}
