/*
 * Maps one row of the Hidro regulatory source into a TB_Inciso, including the building-trait
 * columns named in TB_IncisosHidro. The constructor fills base-class fields, the layer,
 * general-data, inciso and Hidro column lists, and creates one CatalogoRegulatorio that every row
 * reuses. Each call to the override reads the row's valuation, limit, deductible, coinsurance,
 * location and trait columns, then stores the dynamic fields in EXTRA_DATA. When the configuration
 * enables it, a tariff is assigned. Any failure is logged with the record number and rethrown as a
 * fresh Exception.
 */
using NorroRo.Common;
using NorroRo.Common.Regulatorio;
using NorroRo.Config;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Data.Common;

namespace NorroRo.Database.Data
{
    public class InsertRegulatorioHidro : InsertFile
    {
        /// <summary>
        /// Created once per instance, so every row's construction-type lookup shares the same
        /// catalog object.
        /// </summary>
        CatalogoRegulatorio catalogo;
        public InsertRegulatorioHidro(
            ILogger logger,
            TB_Cartera cartera, TypeImportDB type,
            ApplicationDbContext applicationDbContext, IConfiguration configuration,
            IHubService noticationService = null,
            NorroRo.Common.Tarifas.ITarifaService tarifaService = null) : base(applicationDbContext)
        {
            _logger = logger;
            this.cartera = cartera;
            _type = type;
            this.noticationService = noticationService;
            this.tarifaService = tarifaService;
            catalogo = new CatalogoRegulatorio();

            FieldsTB_Capas = new List<string>()
            {
                "NumeroPoliza",
                "NumeroCapa",
                "Retencion",
                "LimiteMaximo",
                "Coaseguro"
            };

            FieldsTB_DatosGenerales = new List<string>()
            {
                "NumeroPoliza",
                "TipoPoliza",
                "FechaInicio",
                "FechaFin",
                "Ramo"
            };

            // Unlike the Sismo list, this one has no COMB_LIMITE_MAXIMO, COMB_DEDUCIBLE or
            // construction-class entry.
            FieldsTB_Incisos = new List<string>()
            {
                "NUM_REGISTRO",
                "NUM_POLIZA",
                "RAMO",
                "FECHA_INICIO",
                "FECHA_FIN",
                "INM_VALOR_ASEGURABLE", "CONT_VALOR_ASEGURABLE", "CONSEC_VALOR_ASEGURABLE", "CONVENIO_VALOR_ASEGURABLE",
                "PORCENTAJE_RETENCION", "TIPO_PRIMER_RIESGO",
                "INM_LIMITE_MAXIMO", "CONT_LIMITE_MAXIMO", "CONSEC_LIMITE_MAXIMO", "CONVENIO_LIMITE_MAXIMO",
                "INM_DEDUCIBLE", "CONT_DEDUCIBLE", "CONSEC_DEDUCIBLE", "CONVENIO_DEDUCIBLE",
                "COMB_COASEGURO", "INM_COASEGURO", "CONT_COASEGURO", "CONSEC_COASEGURO", "CONVENIO_COASEGURO",
                "CLAVE_PAIS", "CODIGO_LOCALIZACION",
                "LONGITUD", "LATITUD",
                "USO_INMUEBLE", "NUM_PISOS","IRRE_PLANTA"
            };

            // Trait column names are spelled as in the source, so TAMAÑO_CRISTAL keeps the Ñ even
            // though the entity property is TAMANIO_CRISTAL.
            TB_IncisosHidro = new List<string>()
            {
                "SOBREELEVACION_DESPLANTE", "PRIMERA_LINEA_MAR", "PRIMERA_LINEA_LAGO", "RUGOSIDAD", "PISO", "TIPO_CUBIERTA", "FORMA_CUBIERTA", "OBJETOS_CERCA", "AZOTEA",
                "TAMAÑO_CRISTAL", "TIPO_VENTANAS", "TIPO_DOMOS", "SOPORTE_VENTANA", "PORCENTAJE_CRISTAL_FACHADAS", "PORCENTAJE_DOMOS", "OTROS_FACHADA", "MUROS_CONTENCION"
            };
            this.configuration = configuration;
        }

        /// <summary>
        /// The ramo comes from the caller rather than a constant. Columns read with the helper's
        /// false flag and .Value are required: a null result makes .Value throw
        /// InvalidOperationException. Columns read with true are stored as whatever nullable value
        /// the helper returns.
        /// </summary>
        override public TB_Inciso Inserta_TB_Inciso_Hidro(DbDataReader data, int numReg, RAMO ramo)
        {
            try
            {
                TB_Inciso inciso = new TB_Inciso();
                inciso.RAMO = ramo;
                inciso.KeyPair = 0;
                inciso.NUM_REGISTRO = GetIntValue(data["NUM_REGISTRO"], false).Value;
                // Indexed only when the base reports the column, since a missing name throws on a
                // DbDataReader. DBNull becomes null, and any other value is trimmed.
                if (ExisteIdentificador)
                {
                    inciso.IDENTIFICADOR = data["IDENTIFICADOR"].Equals(DBNull.Value) ? null : data["IDENTIFICADOR"].ToString().Trim();
                }
                inciso.INM_VALOR_ASEGURABLE = GetDoubleValue(data["INM_VALOR_ASEGURABLE"], false).Value;
                inciso.CONT_VALOR_ASEGURABLE = GetDoubleValue(data["CONT_VALOR_ASEGURABLE"], false).Value;
                inciso.CONSEC_VALOR_ASEGURABLE = GetDoubleValue(data["CONSEC_VALOR_ASEGURABLE"], false).Value;
                inciso.CONVENIO_VALOR_ASEGURABLE = GetDoubleValue(data["CONVENIO_VALOR_ASEGURABLE"], false).Value;
                inciso.PORCENTAJE_RETENCION = GetDoubleValue(data["PORCENTAJE_RETENCION"], true);
                // DBNull.ToString() returns an empty string, so a missing first-risk type is
                // stored as "" rather than null.
                inciso.TIPO_PRIMER_RIESGO = data["TIPO_PRIMER_RIESGO"].ToString().Trim();
                inciso.COMB_LIMITE_MAXIMO = GetDoubleValue(data["MONTO_PRIMER_RIESGO"], true);
                inciso.INM_LIMITE_MAXIMO = GetDoubleValue(data["CONSEC_PERIODO_COBERTURA"], true);
                inciso.CONSEC_LIMITE_MAXIMO = GetDoubleValue(data["CONSEC_LIMITE_MAXIMO"], true);
                inciso.CONVENIO_LIMITE_MAXIMO = GetDoubleValue(data["CONVENIO_LIMITE_MAXIMO"], true);
                inciso.INM_DEDUCIBLE = GetDoubleValue(data["INM_DEDUCIBLE"], true);
                inciso.CONT_DEDUCIBLE = GetDoubleValue(data["CONT_DEDUCIBLE"], true);
                inciso.CONSEC_DEDUCIBLE = GetDoubleValue(data["CONSEC_DEDUCIBLE"], true);
                inciso.CONVENIO_DEDUCIBLE = GetDoubleValue(data["CONVENIO_DEDUCIBLE"], true);
                inciso.INM_COASEGURO = GetDoubleValue(data["INM_COASEGURO"], true);
                inciso.CONT_COASEGURO = GetDoubleValue(data["CONT_COASEGURO"], true);
                inciso.CONSEC_COASEGURO = GetDoubleValue(data["CONSEC_COASEGURO"], true);
                inciso.CONVENIO_COASEGURO = GetDoubleValue(data["CONVENIO_COASEGURO"], true);
                // DBNull or an empty string gives 0; otherwise the trimmed text goes to int.Parse,
                // so " 9 " gives 9. A value made only of spaces passes the empty test, trims to ""
                // and throws FormatException into the catch.
                inciso.CLAVE_PAIS = data["CLAVE_ESTADO"].Equals(DBNull.Value) || string.IsNullOrEmpty(data["CLAVE_ESTADO"].ToString()) ? 0 : int.Parse(data["CLAVE_ESTADO"].ToString().Trim());
                inciso.CODIGO_LOCALIZACION = GetIntValue(data["CODIGO_POSTAL"], true);
                inciso.LONGITUD = GetDoubleValue(data["LONGITUD"], true);
                inciso.LATITUD = GetDoubleValue(data["LATITUD"], true);
                inciso.PRIMERA_LINEA_MAR = GetShortValue(data["PRIMERA_LINEA_MAR"], true);
                inciso.PRIMERA_LINEA_LAGO = GetShortValue(data["PRIMERA_LINEA_LAGO"], true);
                // The construction type is looked up in the catalog from the use code,
                // independently of the USO_INMUEBLE assignment below. This line and the next both
                // read USO_INMUEBLE as required, so a null from the helper throws here first.
                inciso.TIPO_CONSTRUCCION = catalogo.GetConstruccionHidroRegulatorio((int)GetShortValue(data["USO_INMUEBLE"], false).Value);
                inciso.USO_INMUEBLE = GetShortValue(data["USO_INMUEBLE"], false).Value;
                inciso.NUM_PISOS = GetShortValue(data["NUM_PISOS"], false).Value;
                inciso.IRRE_PLANTA = GetShortValue(data["IRRE_PLANTA"], true);
                inciso.PISO = GetShortValue(data["PISO"], true);
                inciso.RUGOSIDAD = GetShortValue(data["RUGOSIDAD"], true);
                inciso.SOBREELEVACION_DESPLANTE = GetDoubleValue(data["SOBREELEVACION_DESPLANTE"], true);
                inciso.TIPO_CUBIERTA = GetShortValue(data["TIPO_CUBIERTA"], true);
                inciso.FORMA_CUBIERTA = GetShortValue(data["FORMA_CUBIERTA"], true);
                inciso.OBJETOS_CERCA = GetShortValue(data["OBJETOS_CERCA"], true);
                inciso.AZOTEA = GetShortValue(data["AZOTEA"], true);
                inciso.TAMANIO_CRISTAL = GetShortValue(data["TAMAÑO_CRISTAL"], true);
                inciso.TIPO_VENTANAS = GetShortValue(data["TIPO_VENTANAS"], true);
                inciso.TIPO_DOMOS = GetShortValue(data["TIPO_DOMOS"], true);
                inciso.SOPORTE_VENTANA = GetShortValue(data["SOPORTE_VENTANA"], true);
                inciso.PORCENTAJE_CRISTAL_FACHADAS = GetShortValue(data["PORCENTAJE_CRISTAL_FACHADAS"], true);
                inciso.PORCENTAJE_DOMOS = GetShortValue(data["PORCENTAJE_DOMOS"], true);
                // The source column OTROS_FACHADA lands in the FACHADA property, so renaming
                // either side must keep this pairing.
                inciso.FACHADA = GetShortValue(data["OTROS_FACHADA"], true);
                // Like the other trait columns, this one goes through the nullable helper.
                inciso.MUROS_CONTENCION = GetShortValue(data["MUROS_CONTENCION"], true);
                // The dynamic fields are collected after every fixed column is set, and the result
                // is kept in EXTRA_DATA.
                inciso.EXTRA_DATA = GuardaCamposDinamicos(data, numReg);

                // The tariff flag is read from configuration on every row. AsignaTarifa runs only
                // after all fields and EXTRA_DATA are set, so it receives the filled inciso; with
                // the flag off, no tariff is assigned here.
                if (ConfigManager.GetConfig().TARIFAS_AMIS)
                {
                    AsignaTarifa(inciso);
                }   

                return inciso;
            }
            catch (Exception e)
            {
                // The record number and original exception go only to the log; the caller receives
                // a new Exception without them.
                _logger.LogError(e, @"Problemas en el registro: " + numReg);
                throw new Exception();
            }

        }
    }
}
