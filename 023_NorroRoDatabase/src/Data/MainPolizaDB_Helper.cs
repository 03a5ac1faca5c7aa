/*
 * Builds literal SQL INSERT statements for policies, layers and line items from entity objects,
 * with one SQL dialect per database engine. Each QueryInsert_ method walks an entity's properties
 * and calls addInfoToList once per column. That call appends the column name and its rendered
 * value to two parallel lists, and the matching builder method then joins both lists into the
 * final statement. The base class fixes which columns go in and in what order, while the MySQL and
 * Oracle subclasses decide identifier quoting, string escaping and table name syntax. Nothing here
 * runs the statements; only GetSchema calls into the database context.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;

using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;

namespace NorroRo.Database.Data
{
    /// <summary>
    /// The column selection lives here, but addInfoToList and the three builders throw
    /// NotImplementedException unless overridden. Any concrete helper must therefore override all
    /// four before a QueryInsert_ call can return a statement; both engine helpers below do.
    /// </summary>
    public abstract class MainDB_Helper
    {
        /// <summary>
        /// Contexto de la BD que se está usando
        /// </summary>
        protected ApplicationDbContext _applicationDbContext { get; }

        /// <summary>
        /// Objeto usado para registrar los cambios en el sistema
        /// </summary>
        protected ILogger _logger { get; }

        /// <summary>
        /// Constructor por default, solo para efecto de interface
        /// </summary>
        protected MainDB_Helper()
        {

        }

        /// <summary>
        /// Constructor principal
        /// </summary>
        /// <param name="applicationDbContext"> Contexto de la BD</param>
        /// <param name="logger"> Clase para generar el logging </param>
        protected MainDB_Helper(ApplicationDbContext applicationDbContext, ILogger logger)
        {
            // Stores the dependencies as given, without null checks. A null context only surfaces
            // later, when GetSchema dereferences it.
            _applicationDbContext = applicationDbContext;
            _logger = logger;
        }

        /// <summary>
        /// Método para cargar los valores de las secuencias en memoria
        /// </summary>
        public void GetSchema()
        {
            // Passes the policy table name to the context. It needs an instance built with the
            // two-argument constructor, because the parameterless one leaves _applicationDbContext
            // null and this line would then throw NullReferenceException.
            _applicationDbContext.GetOracleSquence("TB_Poliza");
        }

        #region Poliza

        /// <summary>
        /// Método para obtener el query para insertar una póliza
        /// </summary>
        /// <param name="poliza"></param>
        /// <returns></returns>
        public virtual string QueryInsert_Poliza(TB_Poliza poliza)
        {
            // The two lists are parallel: index i of _colums names the column whose rendered value
            // sits at index i of _informationToInsert. The engine helpers keep them in step by
            // adding to both lists or to neither.
            List<string> _informationToInsert = new List<string>();
            List<string> _colums = new List<string>();

            // Strings use the default quoted form, so the engine's addInfoToList wraps them in
            // single quotes and escapes them. A null NumPoliza drops the column entirely instead
            // of inserting NULL.
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.NumPoliza), poliza.NumPoliza);
            // Enums are stored by their integer value and passed unquoted, so a TipoPoliza member
            // whose value is 2 is written as the bare literal 2.
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.TipoPoliza), (int)poliza.TipoPoliza, false);
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.Ramo), (int)poliza.Ramo, false);
            // The date is preformatted as a TIMESTAMP literal that already contains its own quoted
            // text, and it is passed with quoting off. Quoting it again would turn the whole
            // expression into a plain string value.
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.FechaInicio), string.Format("TIMESTAMP '{0}'", poliza.FechaInicio.ToString("yyyy-MM-dd HH:mm:ss")), false);
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.FechaFin), string.Format("TIMESTAMP '{0}'",poliza.FechaFin.ToString("yyyy-MM-dd HH:mm:ss")), false);
            // Any value other than false becomes 1, so if IsValid is nullable, a null counts as
            // valid. The flag is written as a numeric 0 or 1.
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.IsValid), poliza.IsValid != false ? 1 : 0, false);
            // The user id goes in as its ToString text inside quotes; the Oracle helper overrides
            // this whole method to send a hex form instead.
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.AppUserId), poliza.AppUserId.ToString());
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.CarteraId), poliza.CarteraId, false);

            // Dispatches to the engine's builder, which in the base class throws, so this method
            // only yields SQL on a subclass that overrides PolizaQueryBuilder.
            return PolizaQueryBuilder(_colums, _informationToInsert);
        }

        /// <summary>
        /// Metodo para obtener el query que insertara los datos, a cada uno de los
        /// motores de la base de datos les corresponde un insert diferente (La creacion de este se hace dentro de las clase que implementan esta clase)
        /// </summary>
        /// <param name="colu"> Columnas </param>
        /// <param name="info"> Informacion de insert de las columnas </param>
        public virtual string PolizaQueryBuilder(List<string> colu, List<string> info)
        {
            throw new NotImplementedException("Este metodo debe ser implementado");
        }


        #endregion Poliza

        #region Capa
        /// <summary>
        /// Metodo para obtener el query que generara la insercion de capas
        /// </summary>
        /// <param name="capa"></param>
        /// <returns></returns>
        public string QueryInsert_Capa(TB_Capa capa)
        {
            List<string> _informationToInsert = new List<string>();
            List<string> _colums = new List<string>();

            // NumeroCapa is always attempted and quoted. The optional amounts below are added only
            // when they have a value, so an absent limit leaves its column out of the statement
            // and the table's default or NULL applies instead.
            addInfoToList(_colums,_informationToInsert, nameof(TB_Capa.NumeroCapa), capa.NumeroCapa);

            if (capa.Retencion.HasValue)
            {
                // Numbers are passed unquoted and rendered with the invariant culture by the
                // engine helpers. A value of 1500.75 therefore stays 1500.75 even under a culture
                // that uses a decimal comma, which would otherwise split the comma-separated value
                // list.
                addInfoToList(_colums, _informationToInsert, nameof(TB_Capa.Retencion), capa.Retencion, false);
            }

            if (capa.LimiteMaximo.HasValue)
            {
                addInfoToList(_colums, _informationToInsert, nameof(TB_Capa.LimiteMaximo), capa.LimiteMaximo, false);
            }

            if (capa.Coaseguro.HasValue)
            {
                addInfoToList(_colums, _informationToInsert, nameof(TB_Capa.Coaseguro), capa.Coaseguro, false);
            }

            //AÑADE EL ID DE LA POLIZA
            addInfoToList(_colums, _informationToInsert, nameof(TB_Capa.PolizaId), capa.PolizaId, false);

            // PolizaId is appended last. With only NumeroCapa "C1" and PolizaId 7 set, the MySQL
            // helper returns INSERT INTO TB_Capa (NumeroCapa,PolizaId) VALUES ('C1',7).
            return CapaQueryBuilder(_colums,_informationToInsert);
        }

        /// <summary>
        /// Método para obtener el query definitivo para la insercion de capas
        /// </summary>
        /// <param name="colu"> Columnas </param>
        /// <param name="info"> Informacion de insert de las columnas </param>
        public virtual string CapaQueryBuilder(List<string> colu, List<string> info)
        {
            // Receives the paired lists from QueryInsert_Capa; an override has to join both in the
            // same order so that each value stays under its own column.
            throw new NotImplementedException("Este metodo debe ser implementado");
        }
        #endregion Capa

        #region Configuracion addInfoToList

        /// <summary>
        /// Método para agregar la información de las columnas
        /// </summary>
        /// <param name="colu"> Contiene las columnas de la tabla a insertar </param>
        /// <param name="info"> Contiene la información que será insertada </param>
        /// <param name="key"> Nombre de la columna </param>
        /// <param name="value"> Valor que será guardado </param>
        /// <param name="useSipleQuotes">Indica si se le colocaran las comillas simples al valor</param>
        public virtual void addInfoToList(List<string> colu, List<string> info, string key, object value, bool useSipleQuotes = true)
        {
            // Overrides add nothing when the value is null and otherwise exactly one entry to each
            // list. The builders rely on both lists having equal length and matching order.
            throw new NotImplementedException("Este metodo debe ser implementado");
        }

        #endregion Configuracion addInfoToList

        #region Inciso

        /// <summary>
        /// Lists the line-item columns in a fixed order. A few are always attempted; the rest are
        /// guarded by HasValue or null checks, so unset risk attributes are left out of the
        /// statement rather than written as zero or empty text.
        /// </summary>
        public virtual string QueryInsert_Inciso(TB_Inciso inciso)
        {
            List<string> _informationToInsert = new List<string>();
            List<string> _colums = new List<string>();

            //Necesarios por el web service
            addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.NUM_REGISTRO), inciso.NUM_REGISTRO);
            // NUM_REGISTRO and KeyPair are quoted text. They are attempted unconditionally, but
            // addInfoToList still omits either one when it is null.
            addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.KeyPair), inciso.KeyPair);

            //Datos necesarios para las lineas adicionales
            addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.RAMO), (int)inciso.RAMO, false);

            //Para guardar los numeros en colones y en dolares
            if (inciso.IDENTIFICADOR != null)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.IDENTIFICADOR), inciso.IDENTIFICADOR);
            // The four insurable values have no HasValue guard. If their properties are nullable,
            // only the engine helper's null check drops an unset one; otherwise each is always
            // written as a bare number.
            addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.INM_VALOR_ASEGURABLE), inciso.INM_VALOR_ASEGURABLE, false);
            addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CONT_VALOR_ASEGURABLE), inciso.CONT_VALOR_ASEGURABLE, false);
            addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CONSEC_VALOR_ASEGURABLE), inciso.CONSEC_VALOR_ASEGURABLE, false);
            addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CONVENIO_VALOR_ASEGURABLE), inciso.CONVENIO_VALOR_ASEGURABLE, false);
            // PORCENTAJE_RETENCION is written as a bare number and TIPO_PRIMER_RIESGO as quoted
            // text; each is included only when set.
            if (inciso.PORCENTAJE_RETENCION.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.PORCENTAJE_RETENCION), inciso.PORCENTAJE_RETENCION, false);
            if (inciso.TIPO_PRIMER_RIESGO != null)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.TIPO_PRIMER_RIESGO), inciso.TIPO_PRIMER_RIESGO);

            //Para colones y dolores usados como limite maximo
            if (inciso.COMB_LIMITE_MAXIMO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.COMB_LIMITE_MAXIMO), inciso.COMB_LIMITE_MAXIMO, false);
            if (inciso.INM_LIMITE_MAXIMO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.INM_LIMITE_MAXIMO), inciso.INM_LIMITE_MAXIMO, false);
            if (inciso.CONT_LIMITE_MAXIMO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CONT_LIMITE_MAXIMO), inciso.CONT_LIMITE_MAXIMO, false);
            if (inciso.CONSEC_LIMITE_MAXIMO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CONSEC_LIMITE_MAXIMO), inciso.CONSEC_LIMITE_MAXIMO, false);
            if (inciso.CONVENIO_LIMITE_MAXIMO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CONVENIO_LIMITE_MAXIMO), inciso.CONVENIO_LIMITE_MAXIMO, false);

            //Para colones y dolores para el deducible
            if (inciso.COMB_DEDUCIBLE.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.COMB_DEDUCIBLE), inciso.COMB_DEDUCIBLE, false);
            if (inciso.INM_DEDUCIBLE.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.INM_DEDUCIBLE), inciso.INM_DEDUCIBLE, false);
            if (inciso.CONT_DEDUCIBLE.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CONT_DEDUCIBLE), inciso.CONT_DEDUCIBLE, false);
            if (inciso.CONSEC_DEDUCIBLE.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CONSEC_DEDUCIBLE), inciso.CONSEC_DEDUCIBLE, false);
            if (inciso.CONVENIO_DEDUCIBLE.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CONVENIO_DEDUCIBLE), inciso.CONVENIO_DEDUCIBLE, false);

            //Para colones y dolores para Coaseguro
            if (inciso.COMB_COASEGURO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.COMB_COASEGURO), inciso.COMB_COASEGURO, false);
            if (inciso.INM_COASEGURO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.INM_COASEGURO), inciso.INM_COASEGURO, false);
            if (inciso.CONT_COASEGURO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CONT_COASEGURO), inciso.CONT_COASEGURO, false);
            if (inciso.CONSEC_COASEGURO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CONSEC_COASEGURO), inciso.CONSEC_COASEGURO, false);
            if (inciso.CONVENIO_COASEGURO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CONVENIO_COASEGURO), inciso.CONVENIO_COASEGURO, false);

            //Ubicación
            addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CLAVE_PAIS), inciso.CLAVE_PAIS, false);
            // CLAVE_PAIS, just above, is always attempted and written unquoted, so it has to
            // render as a numeric literal. The location code and coordinates follow only when
            // present, and invariant formatting keeps a longitude such as -99.13 with its dot.
            if (inciso.CODIGO_LOCALIZACION.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CODIGO_LOCALIZACION), inciso.CODIGO_LOCALIZACION, false);
            if (inciso.LONGITUD.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.LONGITUD), inciso.LONGITUD, false);
            if (inciso.LATITUD.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.LATITUD), inciso.LATITUD, false);

            //Primera línea
            if (inciso.PRIMERA_LINEA_MAR.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.PRIMERA_LINEA_MAR), inciso.PRIMERA_LINEA_MAR, false);
            if (inciso.PRIMERA_LINEA_LAGO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.PRIMERA_LINEA_LAGO), inciso.PRIMERA_LINEA_LAGO, false);

            //Construcción
            if (inciso.TIPO_CONSTRUCCION != null)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.TIPO_CONSTRUCCION), inciso.TIPO_CONSTRUCCION);
            // TIPO_CONSTRUCCION, just above, is checked for null and quoted as text. The
            // construction attributes from here on are numeric and written as bare literals.
            if (inciso.USO_INMUEBLE.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.USO_INMUEBLE), inciso.USO_INMUEBLE, false);
            if (inciso.IRRE_PLANTA.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.IRRE_PLANTA), inciso.IRRE_PLANTA, false);
            if (inciso.NUM_PISOS.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.NUM_PISOS), inciso.NUM_PISOS, false);
            if (inciso.ANIO_CONSTRUCCION.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.ANIO_CONSTRUCCION), inciso.ANIO_CONSTRUCCION, false);
            if (inciso.COLUMNAS_CORTAS.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.COLUMNAS_CORTAS), inciso.COLUMNAS_CORTAS, false);
            if (inciso.SOBREPESO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.SOBREPESO), inciso.SOBREPESO, false);
            if (inciso.GOLPETEO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.GOLPETEO), inciso.GOLPETEO, false);
            if (inciso.ESQUINA.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.ESQUINA), inciso.ESQUINA, false);

            //Riesgos geológicos
            if (inciso.IRRE_ELEVACION.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.IRRE_ELEVACION), inciso.IRRE_ELEVACION, false);
            if (inciso.HUNDIMIENTOS.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.HUNDIMIENTOS), inciso.HUNDIMIENTOS, false);
            if (inciso.DANIOS_PREVIOS.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.DANIOS_PREVIOS), inciso.DANIOS_PREVIOS, false);
            if (inciso.FUE_REPARADO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.FUE_REPARADO), inciso.FUE_REPARADO, false);
            if (inciso.FUE_REFORZADO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.FUE_REFORZADO), inciso.FUE_REFORZADO, false);
            if (inciso.ANIO_REFUERZO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.ANIO_REFUERZO), inciso.ANIO_REFUERZO, false);

            //Riesgos hidrometereológicos
            if (inciso.RUGOSIDAD.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.RUGOSIDAD), inciso.RUGOSIDAD, false);
            if (inciso.PISO.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.PISO), inciso.PISO, false);
            if (inciso.SOBREELEVACION_DESPLANTE.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.SOBREELEVACION_DESPLANTE), inciso.SOBREELEVACION_DESPLANTE, false);

            //Si tiene cubierta de techo
            if (inciso.TIPO_CUBIERTA.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.TIPO_CUBIERTA), inciso.TIPO_CUBIERTA, false);
            if (inciso.FORMA_CUBIERTA.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.FORMA_CUBIERTA), inciso.FORMA_CUBIERTA, false);
            if (inciso.OBJETOS_CERCA.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.OBJETOS_CERCA), inciso.OBJETOS_CERCA, false);
            if (inciso.AZOTEA.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.AZOTEA), inciso.AZOTEA, false);

            //Vidrios y cristales
            if (inciso.TAMANIO_CRISTAL.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.TAMANIO_CRISTAL), inciso.TAMANIO_CRISTAL, false);
            if (inciso.TIPO_VENTANAS.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.TIPO_VENTANAS), inciso.TIPO_VENTANAS, false);
            if (inciso.TIPO_DOMOS.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.TIPO_DOMOS), inciso.TIPO_DOMOS, false);
            if (inciso.SOPORTE_VENTANA.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.SOPORTE_VENTANA), inciso.SOPORTE_VENTANA, false);
            if (inciso.PORCENTAJE_CRISTAL_FACHADAS.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.PORCENTAJE_CRISTAL_FACHADAS), inciso.PORCENTAJE_CRISTAL_FACHADAS, false);
            if (inciso.PORCENTAJE_DOMOS.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.PORCENTAJE_DOMOS), inciso.PORCENTAJE_DOMOS, false);

            //Construcción
            if (inciso.FACHADA.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.FACHADA), inciso.FACHADA, false);
            if (inciso.MUROS_CONTENCION.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.MUROS_CONTENCION), inciso.MUROS_CONTENCION, false);

            //Protección
            if (inciso.OCUPANTES.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.OCUPANTES), inciso.OCUPANTES, false);
            if (inciso.RESERVA.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.RESERVA), inciso.RESERVA, false);
            if (inciso.CP.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.CP), inciso.CP, false);

            //Daño o pérdida consecuencial
            if (inciso.X1.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.X1), inciso.X1, false);

            //Coberturas especiales sísmico
            if (inciso.X2.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.X2), inciso.X2, false);
            if (inciso.FAC.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.FAC), inciso.FAC, false);

            if (inciso.DANO_CONSECUENCIAL.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.DANO_CONSECUENCIAL), inciso.DANO_CONSECUENCIAL, false);
            if (inciso.DISASTER_CASH.HasValue)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.DISASTER_CASH), inciso.DISASTER_CASH, false);
            // EXTRA_DATA goes in as quoted text when present, so the engine helper escapes any
            // single quotes inside it before it is placed in the statement.
            if (inciso.EXTRA_DATA != null)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.EXTRA_DATA), inciso.EXTRA_DATA);
            // TARIFA_AMIS has no guard here. It is omitted only through the null check in
            // addInfoToList and is otherwise inserted as quoted text.
            addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.TARIFA_AMIS), inciso.TARIFA_AMIS);

            if (inciso.TIPO_INMUEBLE_AMIS != null)
                addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.TIPO_INMUEBLE_AMIS), inciso.TIPO_INMUEBLE_AMIS);

            //AÑADE EL ID DE LA POLIZA
            addInfoToList(_colums, _informationToInsert, nameof(TB_Inciso.PolizaId), inciso.PolizaId, false);

            // Whatever PolizaId holds, just above, is written as is, so the parent policy's id has
            // to be assigned before this call; nothing here looks it up.
            return IncisoQueryBuilder(_colums, _informationToInsert);
        }

        /// <summary>
        /// Método para obtener el query definitivo para la insercion de incisos
        /// </summary>
        /// <param name="colu"> Columnas </param>
        /// <param name="info"> Informacion de insert de las columnas </param>
        public virtual string IncisoQueryBuilder(List<string> colu, List<string> info)
        {
            throw new NotImplementedException("Este metodo debe ser implementado");
        }
        #endregion Inciso
    }

    #region Motor MySQL
    /// <summary>
    /// Referencias al Helper para MySQL
    /// </summary>
    public class MySQLDB_Helper : MainDB_Helper
    {
        /// <summary>
        /// This constructor leaves the context and logger null. Query building still works, because
        /// none of this class's overrides use them.
        /// </summary>
        public MySQLDB_Helper() : base()
        {
        }

        public MySQLDB_Helper(ApplicationDbContext applicationDbContext, ILogger logger) : base(applicationDbContext, logger)
        {
        }

        /// <summary>
        /// Emits identifiers without quoting. With NumPoliza "P1" and Ramo 3 as the only columns,
        /// the result is INSERT INTO TB_Poliza (NumPoliza,Ramo) VALUES ('P1',3).
        /// </summary>
        public override string PolizaQueryBuilder(List<string> colu, List<string> info)
        {
            StringBuilder insertQuey = new StringBuilder();
            insertQuey.AppendFormat("INSERT INTO {0} ({1}) VALUES ({2})", nameof(TB_Poliza), string.Join(",", colu), string.Join(",", info));

            return insertQuey.ToString();
        }

        /// <summary>
        /// Definicion de como asignar la data para usar el comando de INSERT
        /// </summary>
        /// <param name="colu"></param>
        /// <param name="info"></param>
        /// <param name="key"></param>
        /// <param name="value"></param>
        public override void addInfoToList(List<string> colu, List<string> info, string key, object value, bool useSipleQuotes = true)
        {
            // A null value is skipped for both lists together, which keeps column and value
            // positions aligned and leaves that column to its default.
            if (value == null)
                return;

            colu.Add(key);

            // Quoted values get backslashes doubled and single quotes doubled, because MySQL
            // treats backslash as an escape in string literals by default. O'Brien becomes
            // 'O''Brien' and a\b becomes 'a\\b'; if ToString returns null, the chain
            // short-circuits and the value becomes ''. Unquoted values use invariant formatting.
            if (useSipleQuotes)  info.Add(string.Format("'{0}'", value.ToString()?.Replace("\\", "\\\\").Replace("'", "''")));
            else  info.Add(Convert.ToString(value, CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// Same shape as the policy builder, with the table name given as a literal string. Column
        /// order comes straight from QueryInsert_Capa.
        /// </summary>
        public override string CapaQueryBuilder(List<string> colu, List<string> info)
        {
            StringBuilder insertQuey = new StringBuilder();
            insertQuey.AppendFormat("INSERT INTO {0} ({1}) VALUES ({2})", "TB_Capa", string.Join(",", colu), string.Join(",", info ));

            return insertQuey.ToString();
        }

        /// <summary>
        /// Joins the line-item lists unchanged, so the statement can hold dozens of columns or only
        /// a few, depending on which optional fields were set.
        /// </summary>
        public override string IncisoQueryBuilder(List<string> colu, List<string> info)
        {
            StringBuilder insertQuey = new StringBuilder();
            insertQuey.AppendFormat("INSERT INTO {0} ({1}) VALUES ({2})", "TB_Inciso", string.Join(",", colu), string.Join(",", info));
            return insertQuey.ToString();
        }
    }
    #endregion Motor MySQL

    #region Motor Oracle
    /// <summary>
    /// Referencias al Helper para Oracle
    /// </summary>
    public class OracleDB_Helper : MainDB_Helper
    {
        public OracleDB_Helper() : base()
        {
        }

        /// <summary>
        /// Passes the dependencies to the base class; none of the query methods in this class read
        /// them.
        /// </summary>
        public OracleDB_Helper(ApplicationDbContext applicationDbContext, ILogger logger) : base(applicationDbContext, logger)
        {
        }

        /// <summary>
        /// Wraps the table name in double quotes, and addInfoToList does the same for each column.
        /// Oracle then matches them case-sensitively against mixed-case names such as "TB_Poliza"
        /// instead of folding them to upper case.
        /// </summary>
        public override string PolizaQueryBuilder(List<string> colu, List<string> info)
        {
            StringBuilder insertQuey = new StringBuilder();
            insertQuey.AppendFormat("INSERT INTO \"{0}\" ({1}) VALUES ({2})", nameof(TB_Poliza), string.Join(",", colu), string.Join(",", info));

            return insertQuey.ToString();
        }

        /// <summary>
        /// Turns a GUID's text into 32 uppercase hex digits in the byte order of Guid.ToByteArray,
        /// where the first three groups are little-endian. For example,
        /// 00112233-4455-6677-8899-aabbccddeeff becomes 33221100554477668899AABBCCDDEEFF. Text that
        /// is not a valid GUID makes the Guid constructor throw FormatException.
        /// </summary>
        private  static string DotNetToOracle(string text)
        {
            var guid = new Guid(text);

            return BitConverter.ToString(guid.ToByteArray()).Replace("-", "");
        }

        /// <summary>
        /// Nueva implementacion para insertar una poliza en Oracle
        /// </summary>
        /// <param name="poliza"></param>
        /// <returns></returns>
        public override string QueryInsert_Poliza(TB_Poliza poliza)
        {
            // Uses the same columns and order as the base version; the only difference is how
            // AppUserId is rendered.
            List<string> _informationToInsert = new List<string>();
            List<string> _colums = new List<string>();

            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.NumPoliza), poliza.NumPoliza);
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.TipoPoliza), (int)poliza.TipoPoliza, false);
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.Ramo), (int)poliza.Ramo, false);
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.FechaInicio), string.Format("TIMESTAMP '{0}'", poliza.FechaInicio.ToString("yyyy-MM-dd HH:mm:ss")), false);
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.FechaFin), string.Format("TIMESTAMP '{0}'", poliza.FechaFin.ToString("yyyy-MM-dd HH:mm:ss")), false);
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.IsValid), poliza.IsValid != false ? 1 : 0, false);
            // The hex text from DotNetToOracle is sent quoted, so the user id reaches Oracle as a
            // 32-character string literal rather than in the hyphenated GUID form.
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.AppUserId), DotNetToOracle(poliza.AppUserId.ToString()));
            addInfoToList(_colums, _informationToInsert, nameof(TB_Poliza.CarteraId), poliza.CarteraId, false);
            return PolizaQueryBuilder(_colums, _informationToInsert);
        }

        /// <summary>
        /// Definicion de como asignar la data para usar el comando de INSERT
        /// </summary>
        /// <param name="colu"></param>
        /// <param name="info"></param>
        /// <param name="key"></param>
        /// <param name="value"></param>
        public override void addInfoToList(List<string> colu, List<string> info, string key, object value, bool useSipleQuotes = true)
        {
            // As in the MySQL helper, a null skips both lists so that columns and values stay
            // paired.
            if (value == null)
                return;

            // Each column name is wrapped in double quotes, so NumPoliza is written as
            // "NumPoliza". The key passed in must therefore match the column name's case exactly.
            colu.Add($"\"{key}\"");

            // Only single quotes are doubled here. Backslashes are kept as is because Oracle
            // string literals do not treat them as escapes, so a\b stays 'a\b'. Unquoted values,
            // including the preformatted TIMESTAMP literals, pass through with invariant
            // formatting.
            if(useSipleQuotes)  info.Add(string.Format("'{0}'", value.ToString()?.Replace("'", "''")));
            else  info.Add(Convert.ToString(value, CultureInfo.InvariantCulture));
            
        }

        public override string CapaQueryBuilder(List<string> colu, List<string> info)
        {
            StringBuilder insertQuey = new StringBuilder();
            // The table name is double-quoted like the column names, so "TB_Capa" must exist with
            // exactly that case.
            insertQuey.AppendFormat("INSERT INTO \"{0}\" ({1}) VALUES ({2})", "TB_Capa", string.Join(",", colu), string.Join(",", info));

            return insertQuey.ToString();
        }

        public override string IncisoQueryBuilder(List<string> colu, List<string> info)
        {
            StringBuilder insertQuey = new StringBuilder();
            // Produces the same statement shape as the MySQL version, except that the identifiers
            // are double-quoted.
            insertQuey.AppendFormat("INSERT INTO \"{0}\" ({1}) VALUES ({2})", "TB_Inciso", string.Join(",", colu), string.Join(",", info));
            return insertQuey.ToString();
        }
    }
    #endregion Motor Oracle
}
