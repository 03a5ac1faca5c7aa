/*
 * Turns each row of a non-valuable-risks source into a TB_Inciso, as a subclass of InsertFile. The
 * constructor stores the logger, portfolio, import type and optional notification and tariff
 * services in base-class fields, and fills the column-name lists. The override then reads one
 * DbDataReader row per call and returns the filled inciso. If any step fails, it logs the record
 * number and throws.
 */
using NorroRo.Common;
using NorroRo.Common.Regulatorio;
using NorroRo.Config;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Data.Common;

namespace NorroRo.Database.Data
{
    public class InsertRNV : InsertFile
    {
        public List<string> CamposEspeciales;
        public InsertRNV(
            ILogger logger,
            TB_Cartera cartera, TypeImportDB type,
            ApplicationDbContext applicationDbContext,
            IHubService noticationService = null,
            NorroRo.Common.Tarifas.ITarifaService tarifaService = null) : base(applicationDbContext)
        {
            _logger = logger;
            this.cartera = cartera;
            _type = type;
            this.noticationService = noticationService;
            this.tarifaService = tarifaService;
            // The layer and general-data lists stay empty in this variant; only the inciso list
            // carries column names.
            FieldsTB_Capas = new List<string>()
            {
            };

            FieldsTB_DatosGenerales = new List<string>()
            {
            };

            FieldsTB_Incisos = new List<string>()
            {
                "NUM_REGISTRO",
                "NUM_POLIZA",
                "RAMO",
                "FECHA_INICIO",
                "FECHA_FIN",
                "INM_VALOR_ASEGURABLE", "CONT_VALOR_ASEGURABLE", "CONSEC_VALOR_ASEGURABLE", "CONVENIO_VALOR_ASEGURABLE",
                "PORCENTAJE_RETENCION", "TIPO_PRIMER_RIESGO",
                "COMB_LIMITE_MAXIMO", "INM_LIMITE_MAXIMO", "CONT_LIMITE_MAXIMO", "CONSEC_LIMITE_MAXIMO", "CONVENIO_LIMITE_MAXIMO",
                "COMB_DEDUCIBLE", "INM_DEDUCIBLE", "CONT_DEDUCIBLE", "CONSEC_DEDUCIBLE", "CONVENIO_DEDUCIBLE",
                "COMB_COASEGURO", "INM_COASEGURO", "CONT_COASEGURO", "CONSEC_COASEGURO", "CONVENIO_COASEGURO",
                "CLAVE_PAIS", "CODIGO_LOCALIZACION",
                "LONGITUD", "LATITUD",
                "TIPO_CONSTRUCCION", "USO_INMUEBLE", "NUM_PISOS", "IRRE_PLANTA"
            };
        }

        /// <summary>
        /// The ramo is fixed to RIESGOSNOVALUABLES whatever the caller passes, and only a few
        /// source columns are read. SUMA_ASEGURADA, PRIMA_EMITIDA and FACTOR_RETENCION go into the
        /// valuation and retention fields; TIPO_RIESGO and DESCRIPCION go into the floor-count and
        /// use fields.
        /// </summary>
        override public TB_Inciso Inserta_TB_RiesgosNoValuables(DbDataReader data, int numReg)
        {
            try
            {
                TB_Inciso inciso = new TB_Inciso();
                inciso.RAMO = RAMO.RIESGOSNOVALUABLES;
                inciso.NUM_REGISTRO = GetIntValue(data["NUM_REGISTRO"], false).Value;
                inciso.KeyPair = 0;
                // The identifier column is indexed only when the base reports that it exists,
                // because indexing a DbDataReader by an absent name throws; a DBNull identifier is
                // stored as null.
                if (ExisteIdentificador)
                {
                    inciso.IDENTIFICADOR = data["IDENTIFICADOR"].Equals(DBNull.Value) ? null : data["IDENTIFICADOR"].ToString();
                }
                // These helpers return nullable values; if one yields null, .Value throws
                // InvalidOperationException, which the catch below turns into a logged failure.
                inciso.INM_VALOR_ASEGURABLE = GetDoubleValue(data["SUMA_ASEGURADA"], false).Value;
                inciso.CONT_VALOR_ASEGURABLE = GetDoubleValue(data["PRIMA_EMITIDA"], false).Value;
                inciso.PORCENTAJE_RETENCION = GetDoubleValue(data["FACTOR_RETENCION"], false).Value;
                inciso.TIPO_CONSTRUCCION = "-";
                // DBNull becomes 0. Otherwise short.Parse needs a whole number in -32768..32767,
                // so "12" gives 12, while "40000" or text throws and ends in the catch.
                inciso.NUM_PISOS = data["TIPO_RIESGO"].Equals(DBNull.Value) ? (short)0 : short.Parse(data["TIPO_RIESGO"].ToString());
                inciso.USO_INMUEBLE = data["DESCRIPCION"].Equals(DBNull.Value) ? (short)0 : short.Parse(data["DESCRIPCION"].ToString());

                return inciso;
            }
            catch (Exception e)
            {
                // Only the log receives the record number and the original exception; the caller
                // gets a new Exception with no message or inner exception.
                _logger.LogError(e, @"Problemas en el registro: " + numReg);
                throw new Exception();
            }

        }
    }
}
