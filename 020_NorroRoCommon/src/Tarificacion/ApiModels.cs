using NorroRo.Common.Plus;
using NorroRo.Common.Resultados;
using NorroRo.Common.ViewsModels;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.Json.Serialization;
using System.Xml.Serialization;

namespace NorroRo.Common.Tarificacion
{
    /// <summary>
    /// Empty class; it only gives the file its name.
    /// </summary>
    public class ApiModels
    {
    }

    /// <summary>
    /// [Serializable] only matters to runtime binary serialization. It does not change JSON or XML
    /// output.
    /// </summary>
    [Serializable]
    public class ListaCotizacion : ListDataTable
    {
        public string ID { get; set; }
        public string Moneda { get; set; }
        public string Cotizacion { get; set; }
        public string Autor { get; set; }
        public string TipoCartera { get; set; }
        public string FechaCreacion { get; set; }
        public string TotalIncisos { get; set; }
        public int IDCliente { get; set; }
        public string Cliente { get; set; }
    }
    /// <summary>
    /// The quote arrives as raw XML bytes, and Ramo selects the line it is loaded under.
    /// </summary>
    public class AltaCotizacionModel
    {
        public string Ramo { get; set; }
        public byte[] xml_cotizacion { get; set; }
    }
    public class XmlCapaModel
    {
        public byte[] xml_capa { get; set; }
    }
    public class XmlIncisoModel
    {
        public byte[] xml_inciso { get; set; }
    }

    /// <summary>
    /// Estatus is a numeric code separate from the success flag in GenericResponse. StackError
    /// carries error detail for the caller.
    /// </summary>
    public class EdicionResponse : GenericResponse
    {
        public string StackError { get; set; }
        public int Estatus { get; set; }
    }

    public class CalculaCotizacionModel
    {
        public int cotizacionId { get; set; }
    }
    /// <summary>
    /// Asks for the PML of one quote at a single period (Periodo) for one line.
    /// </summary>
    public class ObtenPMLModel
    {
        public int CotizacionId { get; set; }
        public int Periodo { get; set; }
        public string Ramo { get; set; }
    }
    public class PMLResult : GenericResponse
    {
        public PMLItem Resultado { get; set; }
        public int Estatus { get; set; }
    }
    /// <summary>
    /// Full quote detail. The result blocks are nullable because a quote can be priced for only one
    /// line, or not at all yet.
    /// </summary>
    public class DetalleCotizacion
    {
        public int IDCotizacion { get; set; }
        public int IDCliente { get; set; }
        public string? Mensaje { get; set; }
        public int Estatus { get; set; }
        public string? Moneda { get; set; }
        public double TipoCambio { get; set; }
        public string? Cotizacion { get; set; }
        public string? FechaAlta { get; set; }
        public string? TipoCartera { get; set; }
        public string? TipoCalculo { get; set; }
        public string? Ramo { get; set; }
        /// <summary>
        /// Each line has its own AMIS and technical results: HIDRO for flood and SISMO for
        /// earthquake.
        /// </summary>
        public ResultadoAMIS? AMIS_HIDRO { get; set; }
        public ResultadoAMIS? AMIS_SISMO { get; set; }
        public ResultadoEscenario? Resultado_Escenario { get; set; }
        public ResultadoTecnico? Resultado_Sismo { get; set; }
        public ResultadoTecnico? Resultado_Hidro { get; set; }
        public List<string>? Notificaciones { get; set; }
        public List<string>? Advertencias { get; set; }
        public List<string>? Errores { get; set; }
        public List<Capa_Tariff>? Capas { get; set; }
        public List<Inciso_Tariff>? Incisos { get; set; }
    }
    /// <summary>
    /// A reinsurance layer. Null amounts mean the value was not given, which is not the same as
    /// zero.
    /// </summary>
    public class Capa_Tariff
    {
        /// <summary>
        /// Número de capa.
        /// </summary>
        public string NumeroCapa { get; set; }
        /// <summary>
        /// Retención de la capa.
        /// </summary>
        public double? Retencion { get; set; }
        /// <summary>
        /// Límite máximo de la capa.
        /// </summary>
        public double? LimiteMaximo { get; set; }
        /// <summary>
        /// Coaseguro de la capa.
        /// </summary>
        public double? Coaseguro { get; set; }
        /// <summary>
        /// Identificador único de la capa.
        /// </summary>
        public int IDCapa { get; set; }
    }

    /// <summary>
    /// One insured item. The JSON names match the property names exactly. System.Text.Json matches
    /// them case-sensitively by default, so renaming a property does not change the wire name while
    /// the attribute stays.
    /// </summary>
    public class Inciso_Tariff
    {
        [JsonPropertyName("NUM_REGISTRO")]
        public int NUM_REGISTRO { get; set; }

        /// <summary>
        /// IsNullable makes XmlSerializer write a nil element for null instead of leaving the
        /// element out, so readers always see the tag.
        /// </summary>
        [JsonPropertyName("NUM_POLIZA")]
        [XmlElement(IsNullable = true)]
        public string NUM_POLIZA { get; set; }

        [JsonPropertyName("RAMO")]
        [XmlElement(IsNullable = true)]
        public string RAMO { get; set; }

        [JsonPropertyName("FECHA_INICIO")]
        public DateTime? FECHA_INICIO { get; set; }

        [JsonPropertyName("FECHA_FIN")]
        public DateTime? FECHA_FIN { get; set; }

        /// <summary>
        /// The insurable values are not nullable, so a missing value deserializes as 0, not null.
        /// </summary>
        [JsonPropertyName("INM_VALOR_ASEGURABLE")]
        public double INM_VALOR_ASEGURABLE { get; set; }

        [JsonPropertyName("CONT_VALOR_ASEGURABLE")]
        public double CONT_VALOR_ASEGURABLE { get; set; }

        [JsonPropertyName("CONSEC_VALOR_ASEGURABLE")]
        public double CONSEC_VALOR_ASEGURABLE { get; set; }
        /// <summary>
        /// Valor asegurable 'Convenio' de bienes muebles: 
        /// Valor de acuerdo a los límites impuestos por el cliente a pérdidas en maquinaria y/o contenidos. 
        /// (Equivalente a Valor Reportado del inmueble para bienes muebles)
        /// En caso de no contar con estos límites, el programa adoptará el Valor Asegurable del inmueble.
        /// </summary>
        [JsonPropertyName("CONVENIO_VALOR_ASEGURABLE")]
        public double CONVENIO_VALOR_ASEGURABLE { get; set; }

        /// <summary>
        /// Nullable: null means no retention was sent. A 0 would mean zero retention.
        /// </summary>
        [JsonPropertyName("PORCENTAJE_RETENCION")]
        public double? PORCENTAJE_RETENCION { get; set; }

        [JsonPropertyName("TIPO_PRIMER_RIESGO")]
        [XmlElement(IsNullable = true)]
        public string TIPO_PRIMER_RIESGO { get; set; }

        /// <summary>
        /// COMB is the combined value across property, contents and consequential loss. The INM,
        /// CONT, CONSEC and CONVENIO fields split the same term by part.
        /// </summary>
        [JsonPropertyName("COMB_LIMITE_MAXIMO")]
        public double? COMB_LIMITE_MAXIMO { get; set; }

        [JsonPropertyName("INM_LIMITE_MAXIMO")]
        public double? INM_LIMITE_MAXIMO { get; set; }

        [JsonPropertyName("CONT_LIMITE_MAXIMO")]
        public double? CONT_LIMITE_MAXIMO { get; set; }

        [JsonPropertyName("CONSEC_LIMITE_MAXIMO")]
        public double? CONSEC_LIMITE_MAXIMO { get; set; }
        
        /// <summary>
        /// Si no aplica, esta columna se puede omitir.
        /// Nota: Equivalente a LÍMITE DE RESPONSABILIDAD para maquinaria y/o contenidos con pérdidas y daños pactados en convenio (operatividad).
        /// </summary>
        [JsonPropertyName("CONVENIO_LIMITE_MAXIMO")]
        public double? CONVENIO_LIMITE_MAXIMO { get; set; }

        [JsonPropertyName("COMB_DEDUCIBLE")]
        public double? COMB_DEDUCIBLE { get; set; }

        [JsonPropertyName("INM_DEDUCIBLE")]
        public double? INM_DEDUCIBLE { get; set; }

        [JsonPropertyName("CONT_DEDUCIBLE")]
        public double? CONT_DEDUCIBLE { get; set; }

        [JsonPropertyName("CONSEC_DEDUCIBLE")]
        public double? CONSEC_DEDUCIBLE { get; set; }
        /// <summary>
        /// Si no aplica, esta columna se puede omitir.
        /// Nota: Equivalente a DEDUCIBLE para maquinaria y/o contenidos con pérdidas y daños pactados en convenio (operatividad).
        /// </summary>
        [JsonPropertyName("CONVENIO_DEDUCIBLE")]
        public double? CONVENIO_DEDUCIBLE { get; set; }

        [JsonPropertyName("COMB_COASEGURO")]
        public double? COMB_COASEGURO { get; set; }

        [JsonPropertyName("INM_COASEGURO")]
        public double? INM_COASEGURO { get; set; }

        [JsonPropertyName("CONT_COASEGURO")]
        public double? CONT_COASEGURO { get; set; }

        [JsonPropertyName("CONSEC_COASEGURO")]
        public double? CONSEC_COASEGURO { get; set; }

        [JsonPropertyName("CONVENIO_COASEGURO")]
        public double? CONVENIO_COASEGURO { get; set; }
        /// <summary>
        /// Por defecto, se toma a México. Capturada por Climatizador como ID Numérico.
        /// </summary>
        [JsonPropertyName("CLAVE_PAIS")]
        public int CLAVE_PAIS { get; set; }
        /// <summary>
        /// Por defecto, se debe enviar Null o no mandar el atributo o propiedad.
        /// </summary>
        [JsonPropertyName("CODIGO_LOCALIZACION")]
        public int? CODIGO_LOCALIZACION { get; set; }
        /// <summary>
        /// Capturadas por Climatizador. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("LONGITUD")]
        public double? LONGITUD { get; set; }
        /// <summary>
        /// Capturadas por Climatizador. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("LATITUD")]
        public double? LATITUD { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. En caso de no haberlas, se envía el valor de 0.
        /// </summary>
        [JsonPropertyName("PRIMERA_LINEA_MAR")]
        public short? PRIMERA_LINEA_MAR { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. En caso de no haberlas, se envía el valor de 0.
        /// </summary>
        [JsonPropertyName("PRIMERA_LINEA_LAGO")]
        public short? PRIMERA_LINEA_LAGO { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. ID Númerico con valor mínimo de 1.
        /// </summary>
        [JsonPropertyName("NUM_PISOS")]
        public short? NUM_PISOS { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. ID Númerico.
        /// </summary>
        [JsonPropertyName("USO_INMUEBLE")]
        public short? USO_INMUEBLE { get; set; }

        /// <summary>
        /// Capturadas por Climatizador/Cotizador. ID Númerico. Catálogo LKP_IRREGULARIDADES_PLANTA
        /// </summary>
        [JsonPropertyName("IRRE_PLANTA")]
        public short? IRRE_PLANTA { get; set; }

        /// <summary>
        /// Capturada por Climatizador/Cotizador.
        /// </summary>
        [JsonPropertyName("TIPO_CONSTRUCCION")]
        [XmlElement(IsNullable = true)]
        public string TIPO_CONSTRUCCION { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("SOBREELEVACION_DESPLANTE")]
        [XmlElement(IsNullable = true)]
        public double? SOBREELEVACION_DESPLANTE { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("PISO")]
        [XmlElement(IsNullable = true)]
        public short? PISO { get; set; }
        /// <summary>
        /// Capturado por Climatizador/Cotizador. Catálogos: LKP_TIPOS_CUBIERTAS, especifica si aplica, qué material es, p. Ej., Losa de concreto apoyada o colada in situ = 11.
        /// </summary>
        [JsonPropertyName("TIPO_CUBIERTA")]
        public short? TIPO_CUBIERTA { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. Catálogos: LKP_FORMAS_CUBIERTAS, especifica, qué material es, p. Ej., Torres Recto = 2.
        /// </summary>
        [JsonPropertyName("FORMA_CUBIERTA")]
        public short? FORMA_CUBIERTA { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. 1 = Sí / 0 = No. Declaración: Objetos pesados o de esparcimiento cerca de inmueble. En caso de no haberlas, se envía el valor de 0.
        /// </summary>
        [JsonPropertyName("OBJETOS_CERCA")]
        public short? OBJETOS_CERCA { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. 1 = Sí / 0 = No. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("AZOTEA")]
        [XmlElement(IsNullable = true)]
        public short? AZOTEA { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. Catálogo: LKP_TAMANIO_CRISTALES_MICAS, p. Ej., de 1 a 3 metros de longitud su respectiva imagen de “área cristalina” = 3.
        /// </summary>
        [JsonPropertyName("TAMANIO_CRISTAL")]
        public short? TAMANIO_CRISTAL { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. Catálogo: TipoVentana, especifica esto en la base a través de un ID numérico, p. Ej., Aluzinc = 15.
        /// </summary>
        [JsonPropertyName("TIPO_VENTANAS")]
        public short? TIPO_VENTANAS { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. Catálogo: LKP_TIPOS_DOMOS, indicar el material del domo usando el respectivo ID numérico, p. Ej., Polycarbonato = 2.
        /// </summary>
        [JsonPropertyName("TIPO_DOMOS")]
        public short? TIPO_DOMOS { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. Catálogo: LKP_SOPORTES_VENTANAS, indicar el material del soporte que utiliza la ventana, usando el respectivo ID numérico, p. Ej., Dintel de concreto = 30.
        /// </summary>
        [JsonPropertyName("SOPORTE_VENTANA")]
        public short? SOPORTE_VENTANA { get; set; }
        /// <summary>
        /// Que tan seguramente anclado está el material de dintel en concreto con el concreto estructural. Catálogo: LKP_PORCENTAJES_CRISTAL_FACHADA (0% a 100%).
        /// </summary>
        [JsonPropertyName("PORCENTAJE_CRISTAL_FACHADAS")]
        public short? PORCENTAJE_CRISTAL_FACHADAS { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. Catálogo: LKP_PORCENTAJES_DOMOS (0% a 100%).
        /// </summary>
        [JsonPropertyName("PORCENTAJE_DOMOS")]
        public short? PORCENTAJE_DOMOS { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. Indica el material de la fachada del inmueble, mediente un ID numérico tomado de catálogo (LKP_TIPOS_FACHADAS), p. Ej., Aluminio = 2.
        /// </summary>
        [JsonPropertyName("FACHADA")]
        public short? FACHADA { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. 1 = Sí / 0 = No. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("MUROS_CONTENCION")]
        public short? MUROS_CONTENCION { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("ANIO_CONSTRUCCION")]
        public short? ANIO_CONSTRUCCION { get; set; }
        /// <summary>
        /// Capturada por Climatizador/Cotizador. 1 = Sí / 0 = No. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("COLUMNAS_CORTAS")]
        public short? COLUMNAS_CORTAS { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. 1 = Sí / 0 = No. Declaración: Hay sobrepeso en cubierta. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("SOBREPESO")]
        public short? SOBREPESO { get; set; }
        /// <summary>
        /// Declaración 11. Capturadas por Climatizador/Cotizador. 1 = Sí / 0 = No. Indica si los endurecimientos del terreno son mínimos o nulos en el área de desplante del inmueble. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("GOLPETEO")]
        public short? GOLPETEO { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. 1 = Sí / 0 = No. Declaración: La estructura es correcta en todas las esquinas. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("ESQUINA")]
        public short? ESQUINA { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. Catálogo: LKP_IRREGULARIDADES_ELEVACIONES, indica la irregularidad en la elevación del inmueble. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("IRRE_ELEVACION")]
        public short? IRRE_ELEVACION { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. Catálogo: LKP_HUNDIMIENTOS_SUELO, indica dónde y cuánto hundimiento presenta el terreno. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("HUNDIMIENTOS")]
        public short? HUNDIMIENTOS { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. Catálogo: LKP_DANIOS_PREVIOS, en caso de haberlos indica dónde y cuál fue la causa por la que se presentaron. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("DANIOS_PREVIOS")]
        public short? DANIOS_PREVIOS { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. 1 = Sí / 0 = No. Indica si los daños previos fueron reparados. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("FUE_REPARADO")]
        public short? FUE_REPARADO { get; set; }
        /// <summary>
        /// Capturadas por Climatizador/Cotizador. 1 = Sí / 0 = No. Indica si los daños previos fueron reforzados. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("FUE_REFORZADO")]
        public short? FUE_REFORZADO { get; set; }
        /// <summary>
        /// Capturada por Climatizador/Cotizador. Indica el año en el que se reforzó en caso de haberlo hecho. En caso de no haberlas, se envía como Null.
        /// </summary>
        [JsonPropertyName("ANIO_REFUERZO")]
        public int? ANIO_REFUERZO { get; set; }
    }

    /// <summary>
    /// Technical result for one line. The T, R and G suffixes pair total, retained and ground-up
    /// amounts (DesTotal, DesRetenida and DesGrounUp follow the same split).
    /// </summary>
    public class ResultadoTecnico
    {
        public string Ramo { get; set; }
        public double VA { get; set; }

        public double ASEGURADA { get; set; }

        public double RETENIDA { get; set; }

        public double DesTotal { get; set; }

        public double DesRetenida { get; set; }

        public double DesGrounUp { get; set; }

        public double PTT { get; set; }

        public double PTR { get; set; }

        public double PTG { get; set; }

        /// <summary>
        /// The CT fields are strings rather than numbers and are read as given.
        /// </summary>
        public string CTT { get; set; }

        public string CTR { get; set; }

        public double PML_T { get; set; }

        public double PML_R { get; set; }

        public double PML_G { get; set; }

        /// <summary>
        /// PML broken down by period. Each entry repeats the T, R and G split shown in the single
        /// PML fields above.
        /// </summary>
        public List<PMLItem> PML { get; set; }
    }

    /// <summary>
    /// Periodo is the period the PML values apply to, as requested in ObtenPMLModel.
    /// </summary>
    public class PMLItem
    {
        public int Periodo { get; set; }
        public double PML_T { get; set; }
        public double PML_R { get; set; }
        public double PML_G { get; set; }
    }
    /// <summary>
    /// AMIS result for one line: PT for the total, PR for the retained amount, CT as text.
    /// </summary>
    public class ResultadoAMIS
    {
        public double PT { get; set; }
        public double PR { get; set; }
        public string CT { get; set; }
    }

    /// <summary>
    /// Quote as loaded for pricing. Unlike DetalleCotizacion, TotalIncisos is an int, and the dates
    /// are non-nullable DateTime values that default to DateTime.MinValue when absent.
    /// </summary>
    public class InfoCotizacion
    {
        public string Ramo { get; set; }
        public int IDCliente { get; set; }
        public string FechaCreacion { get; set; }
        public string Moneda { get; set; }
        public string Cotizacion { get; set; }
        public string TipoCartera { get; set; }
        public int TotalIncisos { get; set; }
        public DateTime FechaInicio { get; set; }
        public DateTime FechaFin { get; set; }
        public List<Capa_Tariff> Capas { get; set; }
        public List<TB_Inciso_Importacion_XML> Incisos { get; set; }
        public int Estatus { get; set; }
        public string Mensaje { get; set; }
    }
    public class TariffConfig
    {
        /// <summary>
        /// Uses System.Text.Json defaults: case-sensitive names, and the enum read as a number. The
        /// literal "null" returns null, and malformed text throws JsonException.
        /// </summary>
        public static TariffConfig Deserialize(string config)
        {
            return JsonSerializer.Deserialize<TariffConfig>(config);
        }

        public static string Serialize(TariffConfig config)
        {
            // WriteIndented false is already the default. The enum is written as its numeric
            // value, so reordering TIPO_CARTERA members changes the meaning of stored settings.
            var options = new JsonSerializerOptions { WriteIndented = false };
            return JsonSerializer.Serialize(config, options);
        }
        public TIPO_CARTERA Tipo_Resultados { get; set; }
        public string Comentarios { get; set; }
    }
}
