/*
 * Maps one row of the Sismo regulatory source into a TB_Inciso, including the structural-trait
 * columns named in TB_IncisosSismo. The constructor stores base-class fields and fills the layer,
 * general-data, inciso and Sismo column lists. Each call to the override reads the row's
 * valuation, limit, deductible, coinsurance, location and trait columns. On the first call it also
 * scans the reader for the optional OCUPANTES and RESERVA columns and caches the result in
 * CamposEspeciales for later rows. It then stores the dynamic fields and, if configured, assigns a
 * tariff before returning; failures are logged with the record number and rethrown.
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
    public class InsertRegulatorioSismo : InsertFile
    {
        /// <summary>
        /// Null until the first row is processed; after that it holds the optional columns found in
        /// the reader, so later rows skip the scan. An instance reused with a reader that has
        /// different columns keeps the first reader's list.
        /// </summary>
        public List<string> CamposEspeciales;
        public InsertRegulatorioSismo(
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

            // CLASE_SISMO takes the place of a construction-type entry, and its row value is
            // stored into TIPO_CONSTRUCCION.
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
                "CLASE_SISMO", "USO_INMUEBLE", "NUM_PISOS", "IRRE_PLANTA"
            };

            // Names keep the source spelling with Ñ (AÑO_, DAÑOS_), while the matching entity
            // properties use ANIO_ and DANIOS_.
            TB_IncisosSismo = new List<string>()
            {
                "AÑO_CONSTRUCCION", "COLUMNAS_CORTAS", "SOBREPESO", "GOLPETEO", "ESQUINA", "IRRE_ELEVACION", "HUNDIMIENTOS", "DAÑOS_PREVIOS", "FUE_REPARADO", "FUE_REFORZADO", "AÑO_REFUERZO"
            };
        }

        /// <summary>
        /// The ramo comes from the caller. Columns read with the helper's false flag and .Value are
        /// required: a null result makes .Value throw InvalidOperationException, which ends in the
        /// catch. Columns read with true are stored as the nullable value the helper returns.
        /// </summary>
        override public TB_Inciso Inserta_TB_Inciso_Sismo(DbDataReader data, int numReg, RAMO ramo)
        {
            try
            {
                TB_Inciso inciso = new TB_Inciso();
                inciso.RAMO = ramo;
                inciso.KeyPair = 0;
                inciso.NUM_REGISTRO = GetIntValue(data["NUM_REGISTRO"], false).Value;
                // Indexed only when the base reports the column, because a missing name throws on
                // a DbDataReader. DBNull becomes null, and any other value is trimmed.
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
                // stored as "" rather than null; the same holds for CLASE_SISMO below.
                inciso.TIPO_PRIMER_RIESGO = data["TIPO_PRIMER_RIESGO"].ToString().Trim();
                inciso.COMB_LIMITE_MAXIMO = GetDoubleValue(data["COMB_LIMITE_MAXIMO"], true);
                inciso.INM_LIMITE_MAXIMO = GetDoubleValue(data["INM_LIMITE_MAXIMO"], true);
                inciso.CONT_LIMITE_MAXIMO = GetDoubleValue(data["CONT_LIMITE_MAXIMO"], true);
                inciso.CONSEC_LIMITE_MAXIMO = GetDoubleValue(data["CONSEC_LIMITE_MAXIMO"], true);
                inciso.CONVENIO_LIMITE_MAXIMO = GetDoubleValue(data["CONVENIO_LIMITE_MAXIMO"], true);
                inciso.COMB_DEDUCIBLE = GetDoubleValue(data["COMB_DEDUCIBLE"], true);
                inciso.INM_DEDUCIBLE = GetDoubleValue(data["INM_DEDUCIBLE"], true);
                inciso.CONT_DEDUCIBLE = GetDoubleValue(data["CONT_DEDUCIBLE"], true);
                inciso.CONSEC_DEDUCIBLE = GetDoubleValue(data["CONSEC_DEDUCIBLE"], true);
                inciso.CONVENIO_DEDUCIBLE = GetDoubleValue(data["CONVENIO_DEDUCIBLE"], true);
                inciso.COMB_COASEGURO = GetDoubleValue(data["COMB_COASEGURO"], true);
                inciso.INM_COASEGURO = GetDoubleValue(data["INM_COASEGURO"], true);
                inciso.CONT_COASEGURO = GetDoubleValue(data["CONT_COASEGURO"], true);
                inciso.CONSEC_COASEGURO = GetDoubleValue(data["CONSEC_COASEGURO"], true);
                inciso.CONVENIO_COASEGURO = GetDoubleValue(data["CONVENIO_COASEGURO"], true);
                // Unlike the Hidro mapping, only DBNull maps to 0 here. An empty or blank string
                // goes to int.Parse and throws FormatException, while " 52 " gives 52.
                inciso.CLAVE_PAIS = data["CLAVE_PAIS"].Equals(DBNull.Value) ? 0 : int.Parse(data["CLAVE_PAIS"].ToString().Trim());
                inciso.CODIGO_LOCALIZACION = GetIntValue(data["CODIGO_LOCALIZACION"], true);
                inciso.LONGITUD = GetDoubleValue(data["LONGITUD"], true);
                inciso.LATITUD = GetDoubleValue(data["LATITUD"], true);
                inciso.TIPO_CONSTRUCCION = data["CLASE_SISMO"].ToString().Trim();
                inciso.USO_INMUEBLE = GetShortValue(data["USO_INMUEBLE"], false).Value;
                inciso.NUM_PISOS = GetShortValue(data["NUM_PISOS"], false).Value;
                inciso.IRRE_PLANTA = GetShortValue(data["IRRE_PLANTA"], true);
                inciso.ANIO_CONSTRUCCION = GetShortValue(data["AÑO_CONSTRUCCION"], true);
                inciso.COLUMNAS_CORTAS = GetShortValue(data["COLUMNAS_CORTAS"], true);
                inciso.SOBREPESO = GetShortValue(data["SOBREPESO"], true);
                inciso.GOLPETEO = GetShortValue(data["GOLPETEO"], true);
                inciso.ESQUINA = GetShortValue(data["ESQUINA"], true);
                inciso.IRRE_ELEVACION = GetShortValue(data["IRRE_ELEVACION"], true);
                inciso.HUNDIMIENTOS = GetShortValue(data["HUNDIMIENTOS"], true);
                inciso.DANIOS_PREVIOS = GetShortValue(data["DAÑOS_PREVIOS"], true);
                inciso.FUE_REPARADO = GetShortValue(data["FUE_REPARADO"], true);
                inciso.FUE_REFORZADO = GetShortValue(data["FUE_REFORZADO"], true);
                inciso.ANIO_REFUERZO = GetShortValue(data["AÑO_REFUERZO"], true);
                // The column names are scanned only on the first row. Equals is ordinal and
                // case-sensitive, so "Ocupantes" would not match. If neither column exists the
                // list stays empty but non-null, so the scan is not repeated. For example, a
                // reader whose columns include RESERVA but not OCUPANTES yields ["RESERVA"], and
                // only RESERVA is read below.
                if (CamposEspeciales == null)
                {
                    CamposEspeciales = new List<string>();
                    for (int i = 0; i < data.FieldCount; i++)
                    {
                        if (data.GetName(i).Equals(@"OCUPANTES"))
                        {
                            CamposEspeciales.Add(@"OCUPANTES");
                        }
                        if (data.GetName(i).Equals("RESERVA"))
                        {
                            CamposEspeciales.Add("RESERVA");
                        }
                    }
                }
                // Each optional column is indexed only when the scan found it, because indexing
                // the reader by a missing name throws.
                if (CamposEspeciales.Count > 0)
                {
                    if (CamposEspeciales.Contains("OCUPANTES"))
                    {
                        inciso.OCUPANTES = GetIntValue(data["OCUPANTES"], true);
                    }
                    if (CamposEspeciales.Contains("RESERVA"))
                    {
                        inciso.RESERVA = GetShortValue(data["RESERVA"], true);
                    }
                }
                // Dynamic fields are collected after all fixed and optional columns are set, and
                // the result is stored in EXTRA_DATA.
                inciso.EXTRA_DATA = GuardaCamposDinamicos(data, numReg);
                // The tariff flag is read from configuration on each row, and AsignaTarifa runs
                // last so it receives the fully filled inciso.
                if (ConfigManager.GetConfig().TARIFAS_AMIS)
                {
                    AsignaTarifa(inciso);
                }

                return inciso;
            }
            catch (Exception e)
            {
                // The record number and original exception reach only the log; the caller gets a
                // new Exception carrying neither.
                _logger.LogError(e, @"Problemas en el registro: " + numReg);
                throw new Exception();
            }
        }
    }
}
