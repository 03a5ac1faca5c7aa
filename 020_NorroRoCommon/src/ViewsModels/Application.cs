using NorroRo.Common.Evaluacion;
using NorroRo.Common.Interfaces;
using NorroRo.Common.Resultados;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace NorroRo.Common.ViewsModels
{
    /// <summary>
    /// Modelo de presentación para lista de evaluaciones
    /// </summary>
    public class DataTableModel
    {
        /// <summary>
        /// DataTables sends draw with each request, and the reply echoes it in DataTableData.draw
        /// so the client can drop replies that arrive out of order.
        /// </summary>
        public int draw { get; set; }
        /// <summary>
        /// start is a zero-based row offset and length is the page size. For example start=20 and
        /// length=10 asks for rows 21 to 30. DataTables sends length=-1 when the user picks "all",
        /// so paging code must handle a negative value.
        /// </summary>
        public int start { get; set; }
        public int length { get; set; }
        /// <summary>
        /// The property names are lower case and match the DataTables request fields by name.
        /// Renaming them breaks binding of the incoming request.
        /// </summary>
        public List<Column> columns { get; set; }
        public Search search { get; set; }
        /// <summary>
        /// Each Order.column is an index into columns, not a column name. Several entries mean a
        /// multi-column sort, applied in list order.
        /// </summary>
        public List<Order> order { get; set; }
        public int estatus { get; set; }
        /// <summary>
        /// ramo picks the branch used for the TOP N listing.
        /// </summary>
        public RAMO ramo { get; set; } // TOP N
        /// <summary>
        /// A non-zero evaluacionId limits the outputs to one evaluation. 0 means no evaluation was
        /// chosen.
        /// </summary>
        public int evaluacionId { get; set; } // Filtrar salidas a momentos en que hubo cambios

        /// <summary>
        /// Indica que reservas, PMLs y SP seran por tipo de calculo convencional
        /// </summary>
        public TIPO_CALCULO TIPO_CALCULO { get; set; }

        /// <summary>
        /// Indica que reservas, PMLs y SP seran por tipo de cartera
        /// </summary>
        public TIPO_CARTERA TIPO_CARTERA { get; set; }

        /// <summary>
        /// Indica si la reserva se tomara en cuenta la parte de fronteras
        /// </summary>
        public bool ExcludeRNV { get; set; }

        /// <summary>
        /// Indica si se excluyen los cumulos
        /// </summary>
        public bool ExcludeCUMULOS { get; set; }
    }

    /// <summary>
    /// Columns del crudo que llega al server
    /// </summary>
    public class Column
    {
        public string data { get; set; }
        public string name { get; set; }
        public bool searchable { get; set; }
        public bool orderable { get; set; }
        public Search search { get; set; }
    }

    /// <summary>
    /// Search del crudo que llega al server
    /// no definir de regerse en dataTableData
    /// </summary>
    public class Search
    {
        public string value { get; set; }
        public string regex { get; set; }
    }

    /// <summary>
    /// Order del crudo que llega al servidor
    /// no definir de regerse en dataTableData
    /// </summary>
    public class Order
    {
        /// <summary>
        /// column is a zero-based position in DataTableModel.columns. dir is the direction text
        /// sent by the client.
        /// </summary>
        public int column { get; set; }
        public string dir { get; set; }
    }

    /// <summary>
    /// Clase para resultado de datatable.js desde controlador
    /// </summary>
    public class DataTableData
    {
        /// <summary>
        /// recordsTotal counts rows before the search filter and recordsFiltered counts them after
        /// it. The client builds its pager from recordsFiltered.
        /// </summary>
        public int draw { get; set; }
        public int recordsTotal { get; set; }
        public int recordsFiltered { get; set; }
        /// <summary>
        /// data is a non-generic IList, so any row type, such as the ListDataTable subclasses, can
        /// be returned without changing this class.
        /// </summary>
        public IList data { get; set; }
    }

    /// <summary>
    /// Clase abstracta. Hace referencia a un elemento del listado mostrado en datatable.js
    /// </summary>
    [Serializable]
    public abstract class ListDataTable
    {
    }

    /// <summary>
    /// VM que almacena informacion relevante toda evaluacion
    /// </summary>
    public class EvaluacionViewModel
    {
        public bool IsJustAnalisis { get; set; }
        /// <summary>
        /// <see cref="TIPO_MONEDA"/>
        /// </summary>
        public TIPO_MONEDA Moneda { get; set; }
        /// <summary>
        /// Fecha de la evaluacion. La fecha en la que se pide la estimacion de las perdidas
        /// </summary>
        public DateTime FechaEvaluacion { get; set; }
        /// <summary>
        /// Fecha en que finaliza la evaluacion
        /// </summary>
        public DateTime? FechaFinalizacion { get; set; }

        /// <summary>
        /// Define si el analisis se tiene que lanzar al momento de enviar a ingresar o esperara una ejecucion posterior
        /// </summary>
        public bool LaunchDirect { get; set; }

        /// <summary>
        /// Id universal de la evaluacion
        /// </summary>
        public int EvaluacionId { get; set; }

        /// <summary>
        /// Nombre dado a la evaluacion
        /// </summary>
        [Display(Name = "Identificador")]
        public string? Identificador { get; set; }

        /// <summary>
        /// fecha en que se realiza la ejecucion. Se refiere a la fecha del analisis no de la ejecucion
        /// </summary>
        public DateTime? FechaCorte { get; set; }

        /// <summary>
        /// Factor de recargo. Afecta la perdida total
        /// </summary>
        public double Recargo { get; set; }

        /// <summary>
        /// Identificador asociado a el escenario que se cargo para la evaluacion. No confundir con <see cref="Escenario"/>
        /// </summary>
        public int CarteraId { get; set; }

        /// <summary>
        /// Polizas seleccionadas de la cartera que se evaluaron
        /// </summary>
        public int[]? Polizas { get; set; }

        /// <summary>
        /// Cartera de polizas
        /// </summary>
        [NotMapped]
        public Dictionary<int, string>? Polizas_ { get; set; }

        /// <summary>
        /// <see cref="Temporalidad"/>
        /// </summary>
        public List<Temporalidad> Temporalidades { get; set; }

        /// <summary>
        /// <see cref="Periodo"/>
        /// </summary>
        public List<Periodo> Periodos { get; set; }

        /// <summary>
        /// Nombre del escenario usado durante la ejecucion
        /// </summary>
        public string? Escenario { get; set; }

        /// <summary>
        /// <see cref="RAMO"/>
        /// </summary>
        public RAMO Ramos { get; set; }

        /// <summary>
        /// <see cref="TIPO_CARTERA"/>
        /// </summary>
        public TIPO_CARTERA TIPO_CARTERA { get; set; }

        /// <summary>
        /// <see cref="ESTATUS_EVALUACION"/>
        /// </summary>
        public ESTATUS_EVALUACION Estatus { get; set; }

        /// <summary>
        /// <see cref="ESTATUS"/>
        /// </summary>
        public ESTATUS Regulatoria { get; set; } // SI/NO

        /// <summary>
        /// <see cref="TotalIncisos"/>
        /// </summary>
        public TotalIncisos totalIncisos { get; set; }

        /// <summary>
        /// <see cref="ResultadosEscenarioViewModel"/>
        /// </summary>
        public ResultadosEscenarioViewModel ResumenResultadosEscenario { get; set; }

        /// <summary>
        /// Lista de zonas de agrupacion
        /// </summary>
        public List<ZonasAgrupacion> zonasAgrupacion { get; set; }
        public string? ZonaAgrupacionSismo { get; set; }
        public string? ZonaAgrupacionHidro { get; set; }
        public bool Configuracion_Especial { get; set; }

        /// <summary>
        /// reescritura configuraciones
        /// </summary>
        public bool? conseqLosses { get; set; }
        public bool? reserve { get; set; }
        public bool? pmlZAGR { get; set; }
        public bool? DisasterCash { get; set; }
        public bool? pctRet { get; set; }
        public bool? evalDetCont { get; set; }
        public bool? lossEscPol { get; set; }
        public bool? HumanLosses { get; set; }
        public bool? AEP { get; set; }
        public bool? SP { get; set; }
        
        /// <summary>
        /// Cartera adicional
        /// </summary>
        public int? CarteraAdicional { get; set; }

        public string? NombreCarteraAdicional { get; set; }

        /// <summary>
        /// <see cref="MensajePATM"/>
        /// </summary>
        public List<MensajePATM> MensajesPATM { get; set; }

        /// <summary>
        /// Indica si ya existen resultados en la bd para esta evaluacion y asi evitar mostrar mensajes innecesarios
        /// </summary>
        public bool HasResults { get; set; }

        /// <summary>
        /// <see cref="ResultadosViewModel"/>
        /// </summary>
        public ResultadosViewModel ResultadosView { get; set; }
    }

    /// <summary>
    /// Modelo de presentación para lista de evaluaciones
    /// </summary>
    public class EvaluacionItemViewModel : ListDataTable
    {
        public TIPO_CARTERA Tipo_Cartera { get; set; }
        public int EvaluacionId { get; set; }
        public int CarteraId { get; set; }
        public string? Cartera { get; set; }
        public string? Autor { get; set; }
        public string? Identificador { get; set; }
        public ESTATUS_EVALUACION Estatus { get; set; }
        public SCOPE_EVALUACION Scope { get; set; }

        public DateTime FechaEvaluacion { get; set; }
        public DateTime FechaCreacion { get; set; }
        public DateTime? FechaFinalizacion { get; set; }
        public RAMO Ramo { get; set; }
        public TIPO_CALCULO TipoCalculo { get; set; }
        public string? Escenario { get; set; }
    }

    public class LayerViewModel
    {
        /// <summary>
        /// Retencion and Coaseguro are not nullable here, while CapasModel has nullable versions of
        /// them. Copying from CapasModel needs an explicit default for null.
        /// </summary>
        public int CapaId { get; set; } //ID la tabla de informacion aseg
        public double LimiteMaximo { get; set; } // limite maximo de la capa
        public double Retencion { get; set; } // retencion de la capa 
        public double Coaseguro { get; set; } //porcentaje coaseguro

        public string NumeroCapa { get; set; } //número/nombre de la capa
        /// <summary>
        /// CP, X1, X2 and FAC are nullable, so a layer can leave out any of them.
        /// </summary>
        public double? CP { get; set; }
        public double? X1 { get; set; }
        public double? X2 { get; set; }
        public double? FAC { get; set; }
    }

    public class ManagerViewModel
    {
        /// <summary>
        /// <see cref="SP.Core.EvaluacionCore"/>
        /// </summary>
        public CORE_EVALUACION Core { get; set; }
        public CORE_EVALUACION RHCore { get; set; }
        /// <summary>
        /// When this is true, deleting an evaluation removes it physically instead of only marking
        /// it.
        /// </summary>
        public bool PhysicalDelete { get; set; } //Borrado fisico al eliminar evaluacion
        public bool ValidateExhaustive { get; set; }
        public bool ValidateAssignCoordinates { get; set; }
    }

    internal class MonitoreoViewModel
    {
    }

    public class FiltroViewModel
    {
        public List<ItemFiltro> Items { get; set; }
        public string Field { get; set; }
        /// <summary>
        /// isNumber tells how Items.Value_ should be compared. The values are strings either way
        /// and must be parsed when the flag is set.
        /// </summary>
        public bool isNumber { get; set; }
    }

    public class ItemFiltro
    {
        public string Value_ { get; set; }
        public string Display_ { get; set; }
    }

    public class InmuebleViewModel
    {
        public int A { get; set; }
        public string? B { get; set; }
        public double C { get; set; }
        public double D { get; set; }
        public double E { get; set; }
        public double F { get; set; }
        public RAMO R { get; set; }
    }

    public class AnalisisRegistroViewModel : ListDataTable
    {
        public int A { get; set; }
        public string? B { get; set; }

        /// <summary>
        /// No caudad m3
        /// </summary>
        [Display(Name = "No. Caudad m3/s")]
        public double C { get; set; }

        /// <summary>
        /// Elevacion msnm
        /// </summary>
        [Display(Name = "Elevación msnm")]
        public double D { get; set; }

        /// <summary>
        /// Velocidad m3
        /// </summary>
        [Display(Name = "Velocidad m3/s")]
        public double E { get; set; }

        /// <summary>
        /// Precipitacion
        /// </summary>
        [Display(Name = "Precipitación")]
        public double F { get; set; }

        /// <summary>
        /// Factor
        /// </summary>
        [Display(Name = "Factor")]
        public double G { get; set; }

        /// <summary>
        /// Info 1
        /// </summary>
        [Display(Name = "Info 1")]
        public double H { get; set; }

        /// <summary>
        /// Info2
        /// </summary>
        [Display(Name = "Info 2")]
        public double I { get; set; }

        /// <summary>
        /// Profundidad
        /// </summary>
        [Display(Name = "Profundidad")]
        public double J { get; set; }

        /// <summary>
        /// Latitud
        /// </summary>
        [Display(Name = "Latitud")]
        public double K { get; set; }

        /// <summary>
        /// Longitud
        /// </summary>
        [Display(Name = "Longitud")]
        public double L { get; set; }

        /// <summary>
        /// Calificacion distancia
        /// </summary>
        [Display(Name = "Calificacion Distancia")]
        public double M { get; set; }

        /// <summary>
        /// Exposicion
        /// </summary>
        [Display(Name = "Exposicion")]
        public double N { get; set; }

        /// <summary>
        /// Caida factor
        /// </summary>
        [Display(Name = "Caida Factor")]
        public double O { get; set; }

        /// <summary>
        /// Externa
        /// </summary>
        [Display(Name = "Externa")]
        public double P { get; set; }

        /// <summary>
        /// Mitigacion
        /// </summary>
        [Display(Name = "Mitigacion")]
        public double Q { get; set; }

        /// <summary>
        /// <see cref="RAMO.HIDROMETEOROLOGICO"/>
        /// </summary>
        public RAMO R { get; set; }

        /// <summary>
        /// Identificador a comparar numerico en uso de factores rc
        /// </summary>
        public int Y { get; set; }

        /// <summary>
        /// CP o X1 en uso de factores rc
        /// </summary>
        public string? Z { get; set; }
    }

    public class ViewPortExtension
    {
        public double MinLat { get; set; }
        public double MinLon { get; set; }
        public double MaxLat { get; set; }
        public double MaxLon { get; set; }
        public int Cluster { get; set; }
        public int Type { get; set; }
        public int EvaluacionId { get; set; }
        public int ResultadoId { get; set; }

        /// <summary>
        /// <see cref="RAMO"/>
        /// </summary>
        public RAMO Ramo { get; set; }

        /// <summary>
        /// <see cref="TIPO_CALCULO"/>
        /// </summary>
        public TIPO_CALCULO TIPO_CALCULO { get; set; }

        /// <summary>
        /// Each Filtro narrows the map points inside the MinLat/MinLon to MaxLat/MaxLon box.
        /// </summary>
        public List<Filtro> filtros { get; set; } // aplica filtros para mapa
    }

    public class Filtro
    {
        /// <summary>
        /// Description of column db in inmueble
        /// </summary>
        public string? Name { get; set; }
        public bool isNumeric { get; set; }
        /// <summary>
        /// Val1 and Val2 are strings even for numeric filters. When isNumeric is set they must be
        /// parsed before comparing.
        /// </summary>
        public string? Val1 { get; set; }
        public string? Val2 { get; set; }
    }

    public class NotificationModel
    {
        public Guid NotificationId { get; set; }

        public string? Mensaje { get; set; }
        public int IdReferencia { get; set; }
        /// <summary>
        /// <see cref="TIPO_NOTIFICATION"/>
        /// </summary>
        public TIPO_NOTIFICATION Tipo { get; set; }
        public int? CarteraId { get; set; }
    }

    public class PolicyViewModel
    {
        /// <summary>
        /// The pattern allows only characters outside &amp; &lt; &gt; " ' and /.
        /// RegularExpressionAttribute requires the match to cover the whole value, so a single
        /// forbidden character anywhere fails. For example "POL-001" passes and "POL/001" fails. A
        /// null or empty value is not checked by this attribute.
        /// </summary>
        private const string RegExInvalidCharacters = @"[^&<>\""'/]*$";

        public int PolizaId { get; set; }

        [StringLength(250)]
        [RegularExpression(RegExInvalidCharacters, ErrorMessage = "Se detectaron caracteres no válidos")]
        public string NumPoliza { get; set; }

        /// <summary>
        /// Tipo de poliza, facultativa o automatico.
        /// <see cref="TIPO_POLIZA"/>
        /// </summary>
        public TIPO_POLIZA TipoPoliza { get; set; }

        public TIPO_CARTERA TipoResultados { get; set; }

        /// <summary>
        /// <see cref="RAMO"/>
        /// </summary>
        public RAMO Ramo { get; set; }

        /// <summary>
        /// DataType.Date only hints how the value is shown and entered. It does not check the value
        /// or remove the time part.
        /// </summary>
        [DataType(DataType.Date)]
        public DateTime FechaInicio { get; set; }

        [DataType(DataType.Date)]
        public DateTime FechaFin { get; set; }
    }

    public class IncisosModel
    {
        public int IncisoId { get; set; } // newid
        public int NUM_REGISTRO { get; set; } // NUM_REGI
        public double ValorAsegurable { get; set; } // VALOR_ASEG
        public string USO_INMUEBLE { get; set; } // USO_INMUEB
        public string TIPO_CONSTRUCCION { get; set; } // TIPO_CONST
    }

    /// <summary>
    /// Retencion and Coaseguro are nullable because they may be left out when rc factors are used.
    /// Code that reads them must handle null.
    /// </summary>
    public class CapasModel
    {
        /// <summary>
        /// Identificador de la tabla de capas
        /// </summary>
        public int CapaId { get; set; }

        /// <summary>
        /// Numero/nombre de la capa
        /// </summary>
        public string? NumeroCapa { get; set; }

        /// <summary>
        /// Limite maximo de la capa
        /// </summary>
        public double LimiteMaximo { get; set; }

        /// <summary>
        /// Retencion de la capa. 
        /// En uso de factores rc no es obligatoria
        /// </summary>
        public double? Retencion { get; set; }

        /// <summary>
        /// Porcentaje coaseguro
        /// En uso de factores rc no es obligatoria
        /// </summary>
        public double? Coaseguro { get; set; }
    }

    public class ConfigHazard
    {
        public string? url_option1 { get; set; }
        public string? url_option2 { get; set; }
        public string? workspace { get; set; }
        public string? layer_1 { get; set; }
        public string? layer_2 { get; set; }
    }

    /// <summary>
    /// VM que incluye infromacion de una poliza
    /// </summary>
    public class PolicyDetailsView
    {
        /// <summary>
        /// This copy of the pattern is private to this class. Changing the one in PolicyViewModel
        /// does not change it here.
        /// </summary>
        private const string RegExInvalidCharacters = @"[^&<>\""'/]*$";
        public bool IsCotizacion { get; set; }
        public string NumPoliza { get; set; }
        public int PolizaId { get; set; }

        /// <summary>
        /// <see cref="TIPO_POLIZA"/>
        /// </summary>
        public TIPO_POLIZA TipoPoliza { get; set; }

        /// <summary>
        /// <see cref="RAMO"/>
        /// </summary>
        public RAMO Ramo { get; set; }

        /// <summary>
        /// Indica si la poliza es valida para las reglas que se ejecutan del negocio
        /// </summary>
        public bool IsValid { get; set; }


        /// <summary>
        /// Fecha en que inicia la poliza
        /// </summary>
        public DateTime FechaInicio { get; set; }

        /// <summary>
        /// Fecha en que termina la poliza
        /// </summary>
        public DateTime FechaFin { get; set; }

        /// <summary>
        /// Resumen que muestra los errores de carga de los archivos
        /// </summary>
        public string? ValidationResumen { get; set; }

        /// <summary>
        /// Indica el tipo de cartera al que se puede asociar la cartera
        /// </summary>
        public TIPO_CARTERA TipoCartera { get; set; }

        /// <summary>
        /// <see cref="ESTATUS"/>
        ///Habilita la opción de configurar de manera manual los límites de capa 
        /// </summary>
        public ESTATUS DiasConsecuenciales { get; set; }

        /// <summary>
        /// Paises configurados en el tema de div-adm
        /// </summary>
        public List<SelectListItem>? Paises { get; set; }

        /// <summary>
        /// Numero total de incisos
        /// </summary>
        public int NumeroIncisos { get;  set; }

        /// <summary>
        /// Suma total de valores asegurables
        /// </summary>
        public double ValorAsegurable { get;  set; }
    }

    public class SubsectionView
    {
        public PolicyDetailsView PolicyDetailsView { get; set; }
        /// <summary>
        /// <see cref="ConfigHazard"/>
        /// </summary>
        public ConfigHazard? configHazard { get; set; }

        /// <summary>
        /// <see cref="ITB_Inciso_Importacion"/> Objeto utilizado para ingresar incisos temporales: configHazard
        /// </summary>
        public ITB_Inciso_Importacion? IncisoNormaliza { get; set; }
    }

    public class RegistrationViewModel
    {
        public string Email { get; set; }

        public string Password { get; set; }

        public string FirstName { get; set; }

        public string LastName { get; set; }

        public string? Location { get; set; }
    }

    public class ReporteViewModel
    {
    }

    public class Tipo_Construccion : Asegurables
    {
        /// <summary>
        /// Clave numérica asignada por la aseguradora a los diferentes tipos de construcción. Se almacena como texto para soportar claves numéricas, alfabéticas y mixtas.
        /// </summary>
        public string? TIPO_CONST { get; set; }
    }

    public class Uso : Asegurables
    {
        /// <summary>
        /// USO_INMUEB is an int here, while IncisosModel.USO_INMUEBLE is a string. Mapping between
        /// the two needs parsing.
        /// </summary>
        public int USO_INMUEB { get; set; }
    }

    public class Asegurables
    {
        /// <summary>
        /// The AVG_ fields sit next to their totals, but nothing here derives one from the other.
        /// Each must be filled by the producer.
        /// </summary>
        public int NUMS_REG { get; set; }
        public double ASEGURABLE { get; set; }
        public double AVG_ASEGURABLE { get; set; }
        public double ASEGURADA { get; set; }
        public double AVG_ASEGURADA { get; set; }
        public double RETENIDA { get; set; }
        public double AVG_RETENIDA { get; set; }
        public double PR_T { get; set; }
        public double PR_R { get; set; }
    }

    public class ZAGR_Item
    {
        public int NUMS_REG { get; set; }
        public double ASEGURABLE { get; set; }
        public double ASEGURADA { get; set; }
        public double RETENIDA { get; set; }
        public double PR_T { get; set; }
        public double PR_R { get; set; }
        public string? ZAGR { get; set; }
    }

    public class TOP_Item
    {
        /// <summary>
        /// Zona de agrupación. Identificador geográfico.
        /// </summary>
        public string? ZAGR { get; set; }
        /// <summary>
        /// Número de póliza
        /// </summary>
        public string? NUM_POLIZA { get; set; }
        /// <summary>
        /// Número de registro del inmueble
        /// </summary>
        public string? NUM_REG { get; set; }
        /// <summary>
        /// Columna NUMREG de las consultas: llena NUM_REG
        /// </summary>
        public int NUMREG { set => NUM_REG = value.ToString(); }
        /// <summary>
        /// Valor numérico del Valor asegurable correspondiente a un inmueble
        /// </summary>
        public double TOTAL { get; set; }
        /// <summary>
        /// Valor numérico que representa el valor retenido asociado a un inmueble
        /// </summary>
        public double RETENIDA { get; set; }
        /// <summary>
        /// Campo identificador del tipo de construcción que define las características constructivas del inmueble en riesgo
        /// </summary>
        public string? TIPO_CONSTRUCCION { get; set; }
        /// <summary>
        /// Campo numérico que representa el número de pisos del inmueble asegurado
        /// </summary>
        public int NUM_PISOS { get; set; }
        /// <summary>
        /// Campo identificador del uso que se le da al inmueble
        /// </summary>
        public int USO_INMUEBLE { get; set; }
    }

    public class AnalisisRamoPolizas
    {
        /// <summary>
        /// <see cref="RAMO"/>
        /// </summary>
        public RAMO Ramo { get; set; }
    }

    public class ResultadosEscenarioViewModel
    {
        public int EvaluacionId { get; set; }

        /// <summary>
        /// <see cref="RAMO"/>
        /// </summary>
        public RAMO Ramo { get; set; }

        public string Identificador { get; set; }

        public SimpleResultadosViewModel ResumenResultados { get; set; }
        public List<ItemTecnico> Perdidas { get; set; }
        public int TotalIncisos { get; set; }
        public List<MensajePATM> Mensajes { get; set; }
        public List<MensajePATM> MensajesAnalisis { get; set; }
    }

    public class ResultadosViewModel
    {
        /// <summary>
        /// HasResults is false whenever ResumenResultados is null. Otherwise the || sits inside the
        /// false branch of the ternary, so it is true when any one of HIDRO, SISMO or RNV is set,
        /// or when Escenario is set. The FAC, CP, X1 and X2 entries are never looked at, so a
        /// summary holding only those reads as having no results.
        /// </summary>
        public bool HasResults { get => ResumenResultados == null ? false : !(ResumenResultados.HIDRO == null && ResumenResultados.SISMO == null && ResumenResultados.RNV == null) || ResumenResultados.Escenario != null; }

        /// <summary>
        /// Inicio de la evaluacion
        /// </summary>
        public DateTime FechaInicioEvaluacion { get; set; }

        /// <summary>
        /// Final de la evaluacion
        /// </summary>
        public DateTime FechaFinEvaluacion { get; set; }

        /// <summary>
        /// Campo utilizado en el analisis
        /// </summary>
        public DateTime FechaCorte { get; set; }

        /// <summary>
        /// <see cref="MensajePATM"/>
        /// </summary>
        public List<MensajePATM> MensajesPATM { get; set; }

        /// <summary>
        /// <see cref="MensajePATM"/>
        /// </summary>
        public List<MensajePATM> MensajesAnalisis { get; set; }

        /// <summary>
        /// Recargo aplicado en la evaluacion
        /// </summary>
        public double Recargo { get; set; }

        public TIPO_CARTERA TipoCartera { get; set; }
        public int EvaluacionId { get; set; }
        public TIPO_MONEDA Moneda { get; set; }

        /// <summary>
        /// <see cref="RAMO"/>
        /// </summary>
        public RAMO Ramo { get; set; }
        /// <summary>
        /// RamoToDisplay is set apart from Ramo, so what is shown can differ from the branch that
        /// was evaluated.
        /// </summary>
        public RAMO RamoToDisplay { get; set; } // antes RamoPaging
        public string Identificador { get; set; }
        public SimpleResultadosViewModel ResumenResultados { get; set; }
        /// <summary>
        /// Each Periodos list is nullable. A null list means that branch or that layer kind was not
        /// produced, which is different from an empty list.
        /// </summary>
        public List<Periodo>? PeriodosSismo { get; set; }
        public List<Periodo>? PeriodosHidro { get; set; }
        public List<Periodo>? PeriodosSismoFAC { get; set; }
        public List<Periodo>? PeriodosHidroFAC { get; set; }
        public List<Periodo>? PeriodosSismoCP { get; set; }
        public List<Periodo>? PeriodosHidroCP { get; set; }
        public List<Periodo>? PeriodosSismoX1 { get; set; }
        public List<Periodo>? PeriodosHidroX1 { get; set; }
        public List<Periodo>? PeriodosSismoX2 { get; set; }
        public List<Periodo>? PeriodosHidroX2 { get; set; }
        public List<ItemTecnico> TecnicosSismo { get; set; }
        public List<ItemTecnico> TecnicosHidro { get; set; }
        public List<NorroRo.Common.PDF.Conceptos> ConceptosSismo { get; set; }
        public List<NorroRo.Common.PDF.Conceptos> ConceptosHidro { get; set; }
        public NorroRo.Common.PDF.Conceptos ValoresTotalesSismo { get; set; }
        public NorroRo.Common.PDF.Conceptos ValoresTotalesHidro { get; set; }
        public NorroRo.Common.PDF.Top TopPolizasSismo { get; set; }
        public NorroRo.Common.PDF.Top TopPolizasHidro { get; set; }
        public NorroRo.Common.PDF.Top TopIncisosSismo { get; set; }
        public NorroRo.Common.PDF.Top TopIncisosHidro { get; set; }
    }

    /// <summary>
    /// Modelo de datos que se envía a la aplicación para la visualiación de estadísticas
    /// </summary>
    public class ItemTecnico
    {
        /// <summary>
        /// Tipo del item, Sismo o Hidro
        /// </summary>
        public int Tipo { get; set; }
        /// <summary>
        /// Valor total asegurable
        /// </summary>
        public double Asegurable { get; set; }
        /// <summary>
        /// Valor total asegurado (dan igual al asegurable en modalidad terremoto)
        /// </summary>
        public double Asegurada { get; set; }
        /// <summary>
        /// Valor total retenido
        /// </summary>
        public double Retenida { get; set; }
        /// <summary>
        /// Cantidad total de incisos o registros en el archivo de entrada (edificios)
        /// </summary>
        public int NUMREG { get; set; }
        /// <summary>
        /// Zona de agrupación utilizada para posteriomente mostrar resultados por dicho campo, en la modalidad terremoto
        /// </summary>
        public string ZAGR { get; set; }
        /// <summary>
        /// Número de polizas en la evaluación
        /// </summary>
        public string NUM_POLIZA { get; set; }
        /// <summary>
        /// Reservas
        /// Prima equivalente en riesgo total según la tasa bruta obtenida en la distribución final de las pérdidas. Su cálculo está sujeto al método de prorrateo utilizado.
        /// </summary>
        public double PR_T { get; set; }
        /// <summary>
        /// Reservas
        /// Prima equivalente en riesgo retenido según la tasa bruta obtenida en la distribución final de las pérdidas. Su cálculo está sujeto al método de prorrateo utilizado.
        /// </summary>
        public double PR_R { get; set; }
        /// <summary>
        /// Reservas
        /// Prima equivalente Amortizada por el periodo computado de garantía hasta la fecha del analisis - riesgo total según la tasa bruta obtenida en la distribución final de las pérdidas.
        /// </summary>
        public double PR_T_AM { get; set; }
        /// <summary>
        /// Reservas
        /// Prima equivalente Amortizada por el periodo computado de garantía hasta la fecha del analisis - riesgo retenido según la tasa bruta obtenida en la distribución final de las pérdidas.
        /// </summary>
        public double PR_R_AM { get; set; }
        /// <summary>
        /// Reservas:
        /// Prima equivalente en riesgo total Devengada según la tasa bruta obtenida en la distribución final de las pérdidas.
        /// </summary>
        public double PR_T_DEV { get; set; }
        /// <summary>
        /// Reservas:
        /// Prima equivalente en riesgo retenido Devengada según la tasa bruta obtenida en la distribución final de las pérdidas.
        /// </summary>
        public double PR_R_DEV { get; set; }
        /// <summary>
        /// Reservas:
        /// Prima equivalente en riesgo total No Devengada según la tasa bruta obtenida en la distribución final de las pérdidas.
        /// </summary>
        public double PR_T_NODEV { get; set; }
        /// <summary>
        /// Reservas:
        /// Prima equivalente en riesgo retenido No Devengada según la tasa bruta obtenida en la distribución final de las pérdidas.
        /// </summary>
        public double PR_R_NODEV { get; set; }
        /// <summary>
        /// PML
        /// Máxima Pérdida Posible riesgo total
        /// </summary>
        public double PMAX_T { get; set; }
        /// <summary>
        /// PML
        /// Máxima Pérdida Posible riesgo retenido
        /// </summary>
        public double PMAX_R { get; set; }
        public double GroundUp { get; set; }
    }

    /// <summary>
    /// Modelo de datos que se envía a la aplicación para la visualiación de estadísticas
    /// </summary>
    public class SimpleResultadosViewModel
    {
        public int EvaluacionId { get; set; }
        /// <summary>
        /// Only the SISMO entries are nullable. The HIDRO entries and RNV are not, yet HasResults
        /// still compares HIDRO and RNV with null.
        /// </summary>
        public ResultadoModel? SISMO { get; set; }
        public ResultadoModel? FAC_SISMO { get; set; }
        public ResultadoModel? CP_SISMO { get; set; }
        public ResultadoModel? X1_SISMO { get; set; }
        public ResultadoModel? X2_SISMO { get; set; }
        public ResultadoModel HIDRO { get; set; }
        public ResultadoModel FAC_HIDRO { get; set; }
        public ResultadoModel CP_HIDRO { get; set; }
        public ResultadoModel X1_HIDRO { get; set; }
        public ResultadoModel X2_HIDRO { get; set; }
        public ResultadoModel RNV { get; set; }

        public NorroRo.Common.Resultados.ResultadoEscenario Escenario { get; set; }
        public TIPO_CARTERA Tipo_cartera { get; set; }
    }

    public class ResultadoModel
    {
        public List<Evaluacion.ZonaAgrupacion> zonaAgrupacion { get; set; }
        /// <summary>
        /// <see cref="RAMO"/>
        /// </summary>
        public RAMO Ramo { get; set; }

        public double ValorAsegurable { get; set; }
        /// <summary>
        /// "C2" formats with the current culture's currency symbol and two decimals. For example
        /// 1234.5 gives "$1,234.50" under en-US, and other cultures change the symbol and
        /// separators. These text properties are read-only and always follow the number.
        /// </summary>
        public string ValorAsegurableS => ValorAsegurable.ToString("C2");
        public double ValorAsegurado { get; set; }
        public string ValorAseguradoS => ValorAsegurado.ToString("C2");
        public double ValorRetenido { get; set; }
        public string ValorRetenidoS => ValorRetenido.ToString("C2");

        public double DevengadoTotal { get; set; }
        public string DevengadoTotalS => DevengadoTotal.ToString("C2");
        public double DevengadoRetenido { get; set; }
        public string DevengadoRetenidoS => DevengadoRetenido.ToString("C2");
        /// <summary>
        /// The GrounUp spelling here and in the properties below is part of the property names.
        /// Renaming it changes the serialized field names.
        /// </summary>
        public double DevengadoGrounUp { get; set; }
        public string DevengadoGrounUpS => DevengadoGrounUp.ToString("C2");

        public double NoDevengadoTotal { get; set; }
        public string NoDevengadoTotalS => NoDevengadoTotal.ToString("C2");
        public double NoDevengadoRetenido { get; set; }
        public string NoDevengadoRetenidoS => NoDevengadoRetenido.ToString("C2");
        public double NoDevengadoGrounUp { get; set; }
        public string NoDevengadoGrounUpS => NoDevengadoGrounUp.ToString("C2");

        /// <summary>
        /// Reservas is nullable, so code must handle null as well as an empty list.
        /// </summary>
        public List<NorroRo.Common.Evaluacion.Reserva>? Reservas { get; set; } // Antes siniestros (4 meses))

        /* PMLs TOTAL: REPORTE 23*/
        public double PrimaTotal { get; set; }
        public string PrimaTotalS => PrimaTotal.ToString("C2");

        /* PMLs RETENIDO: REPORTE 24*/
        public double PrimaRetenida { get; set; }
        public string PrimaRetenidaS => PrimaRetenida.ToString("C2");
        public double PrimaGrounUp { get; set; }
        public string PrimaGrounUpS => PrimaGrounUp.ToString("C2");

        /* PMLs TOTAL: REPORTE 41*/
        public double PMLTotal { get; set; }
        public string PMLTotalS => PMLTotal.ToString("C2");

        /* PMLs RETENIDO: REPORTE 42*/
        public double PMLRetenido { get; set; }
        public string PMLRetenidoS => PMLRetenido.ToString("C2");
        public double PMLGroundUp { get; set; }
        public string PMLGroundUpS => PMLGroundUp.ToString("C2");

        public double SPTotal { get; set; }
        public string SPTotalS => SPTotal.ToString("C2");

        public double SPRetenido { get; set; }
        public string SPRetenidoS => SPRetenido.ToString("C2");
        public double SPGroundUp { get; set; }
        public string SPGroundUpS => SPGroundUp.ToString("C2");

        public double AEPTotal { get; set; }
        public string AEPTotalS => AEPTotal.ToString("C2");

        public double AEPRetenido { get; set; }
        public string AEPRetenidoS => AEPRetenido.ToString("C2");
        public double AEPGroundUp { get; set; }
        public string AEPGroundUpS => AEPGroundUp.ToString("C2");

        /* PERDIDAS PROBABLES MAXIMAS*/
        public string? CTT { get; set; }

        /* PERDIDAS PROBABLES MAXIMAS*/
        public string? CTR { get; set; }

        /* PERDIDAS PROBABLES MAXIMAS*/
        public double CTT_Real { get; set; }

        /* PERDIDAS PROBABLES MAXIMAS*/
        public double CTR_Real { get; set; }

        /// <summary>
        /// Numero de incisos evaluados (reporte 5)
        /// </summary>
        public int TotalIncisosEvaluados { get; set; }

        /// <summary>
        /// Identificador de version del motor
        /// </summary>
        public string Version { get; set; }
    }

    /// <summary>
    /// ViewModel for administering a single user.
    /// </summary>
    public class AdminUserViewModel
    {
        /// <summary>
        /// User and Password are validated as nested objects, so their own rules apply when this
        /// model is bound.
        /// </summary>
        public UserViewModel User { get; set; }

        public UpdatePasswordViewModel Password { get; set; }

        public string? StatusMessage { get; set; }
    }

    /// <summary>
    /// ViewModel for creating a new user.
    /// </summary>
    public class NewUserViewModel
    {
        /// <summary>
        /// Required rejects null, empty and whitespace-only values by default. The ^\S*$ pattern
        /// then rules out any whitespace inside the name. Together they require at least one
        /// non-space character and no spaces at all.
        /// </summary>
        [Required(ErrorMessage = "El campo \"{0}\" es obligatorio.")]
        [RegularExpression(@"^\S*$", ErrorMessage = "Los espacios en blanco no estan permitidos")]
        [Display(Name = "Nombre de usuario")]
        public string UserName { get; set; }

        [Required(ErrorMessage = "Campo obligatorio")]
        public string Nombre { get; set; }

        public string Apellido { get; set; }

        [Display(Name = "Teléfono")]
        [MaxLength(20, ErrorMessage = "La cantidad máxima de caracteres es de {0}")]
        public string? Telefono { get; set; }

        public string Iniciales { get; set; }

        /// <summary>
        /// <see cref="ESTATUS"/>
        /// </summary>
        public ESTATUS Estatus { get; set; }

        public string Rol { get; set; }

        public string? StatusMessage { get; set; }

        /// <summary>
        /// In the StringLength message, {0} is the display name, {1} the maximum (100) and {2} the
        /// minimum. No minimum is set, so {2} shows 0. For example: "La Contraseña debe ser al
        /// menos 0 y el máximo 100 caracteres de longitud."
        /// </summary>
        [Required(ErrorMessage = "El campo \"{0}\" es obligatorio.")]
        [StringLength(100, ErrorMessage = "La {0} debe ser al menos {2} y el máximo {1} caracteres de longitud.")]
        [RegularExpression(@"^\S*$", ErrorMessage = "Los espacios en blanco no estan permitidos")]
        [Display(Name = "Contraseña")]
        [DataType(DataType.Password)]
        public string? Password { get; set; }

        /// <summary>
        /// Compare checks this value against the Password property by name, so renaming Password
        /// without updating the string breaks the check. Required still reports an empty
        /// confirmation on its own.
        /// </summary>
        [DataType(DataType.Password)]
        [Display(Name = "Confirme la contraseña")]
        [Required(ErrorMessage = "El campo \"{0}\" es obligatorio.")]
        [Compare("Password", ErrorMessage = "La contraseña y la confirmación no coinciden.")]
        [RegularExpression(@"^\S*$", ErrorMessage = "Los espacios en blanco no estan permitidos")]
        public string? ConfirmPassword { get; set; }
    }

    /// <summary>
    /// ViewModel for listing multiple users.
    /// </summary>
    public class UserViewModel
    {
        public Guid UserId { get; set; }

        public string UserName { get; set; }

        /// <summary>
        /// Nombre is the only field marked Required here. UserName has no validation on this model,
        /// unlike in NewUserViewModel.
        /// </summary>
        [Required(ErrorMessage = "El {0} es obligatorio")]
        public string Nombre { get; set; }

        public string Apellido { get; set; }

        [Display(Name = "Teléfono")]
        [MaxLength(20, ErrorMessage = "La cantidad máxima de caracteres es de {0}")]
        public string? Telefono { get; set; }

        public string Iniciales { get; set; }

        /// <summary>
        /// <see cref="ESTATUS"/>
        /// </summary>
        public ESTATUS Estatus { get; set; }

        public string Rol { get; set; }

        /// <summary>
        /// Roles holds all of the user's roles, while Rol holds a single one. Nothing here keeps
        /// the two consistent.
        /// </summary>
        public string[] Roles { get; set; }

        public string? StatusMessage { get; set; }
    }
}
