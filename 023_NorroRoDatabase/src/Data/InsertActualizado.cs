/*
 * Turns one row of an import reader into a TB_Inciso record, with one method for hydro rows and
 * one for seismic rows. Both read the same fixed financial, location and building columns, then
 * the columns for their own peril. Missing coordinates for country 52 are filled from the
 * postal-code table, and a set of optional columns is detected once per instance. The record then
 * gets the dynamic-field text and, if configured, a tariff. Any failure is logged with the record
 * number and rethrown as a plain Exception.
 */
using NorroRo.Common;
using NorroRo.Common.Tarifas;
using NorroRo.Config;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using Microsoft.Data.SqlClient;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Internal;
using Microsoft.Extensions.Logging;
using MySql.Data.MySqlClient;
using Oracle.ManagedDataAccess.Client;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.OleDb;
using System.Linq;

namespace NorroRo.Database.Data;

/// <summary>
/// Importer whose two override methods build one TB_Inciso per reader row and return it without
/// saving it. The base class receives the database context, which both methods use only for the
/// postal-code lookup.
/// </summary>
public class InsertActualizado : InsertFile
{
    /// <summary>
    /// Optional column names found in the reader, or null until the first row is converted. Both
    /// Inserta methods share this list, so whichever runs first fixes it for every later call on
    /// this instance, even with a different reader.
    /// </summary>
    public List<string> CamposEspeciales;
    /// <summary>
    /// Stores the logger, cartera, import type and the optional hub and tariff services in
    /// base-class fields, then fills the expected column-name lists.
    /// </summary>
    public InsertActualizado(ILogger logger, TB_Cartera cartera, TypeImportDB type, ApplicationDbContext applicationDbContext, IHubService? noticationService = null, ITarifaService? tarifaService = null) : base(applicationDbContext)
    {
        _logger = logger;
        this.cartera = cartera;
        _type = type;
        this.noticationService = noticationService;
        this.tarifaService = tarifaService;

        // Column names for capas, datos generales and the incisos columns common to both perils;
        // the reader columns are read by these exact names.
        FieldsTB_Capas = new() { "NumeroPoliza", "NumeroCapa", "Retencion", "LimiteMaximo", "Coaseguro" };
        FieldsTB_DatosGenerales = new() { "NumeroPoliza", "TipoPoliza", "FechaInicio", "FechaFin", "Ramo" };
        FieldsTB_Incisos = new() { "NUM_REGISTRO", "NUM_POLIZA", "RAMO", "FECHA_INICIO", "FECHA_FIN", "INM_VALOR_ASEGURABLE", "CONT_VALOR_ASEGURABLE", "CONSEC_VALOR_ASEGURABLE", "CONVENIO_VALOR_ASEGURABLE", "PORCENTAJE_RETENCION", "TIPO_PRIMER_RIESGO", "COMB_LIMITE_MAXIMO", "INM_LIMITE_MAXIMO", "CONT_LIMITE_MAXIMO", "CONSEC_LIMITE_MAXIMO", "CONVENIO_LIMITE_MAXIMO", "COMB_DEDUCIBLE", "INM_DEDUCIBLE", "CONT_DEDUCIBLE", "CONSEC_DEDUCIBLE", "CONVENIO_DEDUCIBLE", "COMB_COASEGURO", "INM_COASEGURO", "CONT_COASEGURO", "CONSEC_COASEGURO", "CONVENIO_COASEGURO", "CLAVE_PAIS", "CODIGO_LOCALIZACION", "LONGITUD", "LATITUD", "TIPO_CONSTRUCCION", "USO_INMUEBLE", "NUM_PISOS", "IRRE_PLANTA" };

        // Peril-specific column lists for seismic and hydro. Names keep the Ñ spelling
        // (AÑO_CONSTRUCCION, TAMAÑO_CRISTAL) used by the reader columns, while the entity
        // properties use ANIO and TAMANIO.
        TB_IncisosSismo = new List<string> { "AÑO_CONSTRUCCION", "COLUMNAS_CORTAS", "SOBREPESO", "GOLPETEO", "ESQUINA", "IRRE_ELEVACION", "HUNDIMIENTOS", "DAÑOS_PREVIOS", "FUE_REPARADO", "FUE_REFORZADO", "AÑO_REFUERZO" };
        TB_IncisosHidro = new List<string> { "SOBREELEVACION_DESPLANTE", "PRIMERA_LINEA_MAR", "PRIMERA_LINEA_LAGO", "RUGOSIDAD", "PISO", "TIPO_CUBIERTA", "FORMA_CUBIERTA", "OBJETOS_CERCA", "AZOTEA", "TAMAÑO_CRISTAL", "TIPO_VENTANAS", "TIPO_DOMOS", "SOPORTE_VENTANA", "PORCENTAJE_CRISTAL_FACHADAS", "PORCENTAJE_DOMOS", "FACHADA", "MUROS_CONTENCION" };
    }
    /// <summary>
    /// Builds a hydro record from the reader's current row. The caller must already have advanced
    /// the reader, and numReg becomes NUM_REGISTRO and is the number given in the error log.
    /// </summary>
    public override TB_Inciso Inserta_TB_Inciso_Hidro(DbDataReader data, int numReg, RAMO ramo)
    {
        try
        {
            TB_Inciso tb = new TB_Inciso
            {
                RAMO = ramo,
                NUM_REGISTRO = numReg,
                KeyPair = 0
            };

            // IDENTIFICADOR is read only when ExisteIdentificador is set, because the reader
            // indexer throws for a column name it does not contain. A DBNull value becomes null.
            if (ExisteIdentificador)
            {
                tb.IDENTIFICADOR = data["IDENTIFICADOR"].Equals(DBNull.Value) ? null : data["IDENTIFICADOR"].ToString();
            }

            // These four insured values are read with false and then cast to non-nullable double,
            // unlike the fields below, so a null result would throw and fail this record through
            // the catch.
            tb.INM_VALOR_ASEGURABLE = (double)GetDoubleValue(data["INM_VALOR_ASEGURABLE"], false);
            tb.CONT_VALOR_ASEGURABLE = (double)GetDoubleValue(data["CONT_VALOR_ASEGURABLE"], false);
            tb.CONSEC_VALOR_ASEGURABLE = (double)GetDoubleValue(data["CONSEC_VALOR_ASEGURABLE"], false);
            tb.CONVENIO_VALOR_ASEGURABLE = (double)GetDoubleValue(data["CONVENIO_VALOR_ASEGURABLE"], false);

            // The remaining financial fields use true and stay nullable, so an empty cell leaves
            // the property without a value.
            tb.PORCENTAJE_RETENCION = GetDoubleValue(data["PORCENTAJE_RETENCION"], true);
            tb.TIPO_PRIMER_RIESGO = data["TIPO_PRIMER_RIESGO"].ToString();

            tb.COMB_LIMITE_MAXIMO = GetDoubleValue(data["COMB_LIMITE_MAXIMO"], true);
            tb.INM_LIMITE_MAXIMO = GetDoubleValue(data["INM_LIMITE_MAXIMO"], true);
            tb.CONT_LIMITE_MAXIMO = GetDoubleValue(data["CONT_LIMITE_MAXIMO"], true);
            tb.CONSEC_LIMITE_MAXIMO = GetDoubleValue(data["CONSEC_LIMITE_MAXIMO"], true);
            tb.CONVENIO_LIMITE_MAXIMO = GetDoubleValue(data["CONVENIO_LIMITE_MAXIMO"], true);

            tb.COMB_DEDUCIBLE = GetDoubleValue(data["COMB_DEDUCIBLE"], true);
            tb.INM_DEDUCIBLE = GetDoubleValue(data["INM_DEDUCIBLE"], true);
            tb.CONT_DEDUCIBLE = GetDoubleValue(data["CONT_DEDUCIBLE"], true);
            tb.CONSEC_DEDUCIBLE = GetDoubleValue(data["CONSEC_DEDUCIBLE"], true);
            tb.CONVENIO_DEDUCIBLE = GetDoubleValue(data["CONVENIO_DEDUCIBLE"], true);

            tb.COMB_COASEGURO = GetDoubleValue(data["COMB_COASEGURO"], true);
            tb.INM_COASEGURO = GetDoubleValue(data["INM_COASEGURO"], true);
            tb.CONT_COASEGURO = GetDoubleValue(data["CONT_COASEGURO"], true);
            tb.CONSEC_COASEGURO = GetDoubleValue(data["CONSEC_COASEGURO"], true);
            tb.CONVENIO_COASEGURO = GetDoubleValue(data["CONVENIO_COASEGURO"], true);

            // With exactly one configured region, that code is used for every row and any
            // CLAVE_PAIS column is ignored. With several, the row's column decides, DBNull gives
            // 0, and non-numeric text makes int.Parse throw and fail the record.
            if (ConfigManager.GetConfig().REGION.Length == 1)
            {
                tb.CLAVE_PAIS = ConfigManager.GetConfig().REGION[0];
            }
            else
            {
                tb.CLAVE_PAIS = data["CLAVE_PAIS"].Equals(DBNull.Value) ? 0 : int.Parse(data["CLAVE_PAIS"].ToString());
            }

            // CLAVE_PAIS, CODIGO_LOCALIZACION and both coordinates must be set before the
            // coordinate fallback below, which tests all of them.
            tb.CODIGO_LOCALIZACION = GetIntValue(data["CODIGO_LOCALIZACION"], true);
            tb.LONGITUD = GetDoubleValue(data["LONGITUD"], true);
            tb.LATITUD = GetDoubleValue(data["LATITUD"], true);
           
            // PRIMERA_LINEA_MAR is also needed by the fallback, where a value of 1 selects the
            // postal code's alternate coordinate pair.
            tb.PRIMERA_LINEA_MAR = GetShortValue(data["PRIMERA_LINEA_MAR"], true);
            tb.PRIMERA_LINEA_LAGO = GetShortValue(data["PRIMERA_LINEA_LAGO"], true);
            tb.TIPO_CONSTRUCCION = data["TIPO_CONSTRUCCION"].ToString();
            tb.USO_INMUEBLE = (short)GetShortValue(data["USO_INMUEBLE"], false);
            tb.NUM_PISOS = (short)GetShortValue(data["NUM_PISOS"], false);
            tb.IRRE_PLANTA = GetShortValue(data["IRRE_PLANTA"], true);
            tb.PISO = GetShortValue(data["PISO"], true);

            tb.SOBREELEVACION_DESPLANTE = GetDoubleValue(data["SOBREELEVACION_DESPLANTE"], true);
            tb.TIPO_CUBIERTA = GetShortValue(data["TIPO_CUBIERTA"], true);
            tb.FORMA_CUBIERTA = GetShortValue(data["FORMA_CUBIERTA"], true);
            tb.OBJETOS_CERCA = GetShortValue(data["OBJETOS_CERCA"], true);
            tb.AZOTEA = GetShortValue(data["AZOTEA"], true);
            tb.TAMANIO_CRISTAL = GetShortValue(data["TAMAÑO_CRISTAL"], true);
            tb.TIPO_VENTANAS = GetShortValue(data["TIPO_VENTANAS"], true);
            tb.TIPO_DOMOS = GetShortValue(data["TIPO_DOMOS"], true);
            tb.SOPORTE_VENTANA = GetShortValue(data["SOPORTE_VENTANA"], true);
            tb.PORCENTAJE_CRISTAL_FACHADAS = GetShortValue(data["PORCENTAJE_CRISTAL_FACHADAS"], true);
            tb.PORCENTAJE_DOMOS = GetShortValue(data["PORCENTAJE_DOMOS"], true);
            tb.FACHADA = GetShortValue(data["FACHADA"], true);
            tb.MUROS_CONTENCION = GetShortValue(data["MUROS_CONTENCION"], true);

            // Fallback runs when either coordinate is null or exactly 0, region 52 is configured
            // and the row's country is 52. For example LATITUD 19.4 with LONGITUD 0 qualifies, and
            // both values are then replaced, not only the zero.
            if((tb.LATITUD is null || tb.LONGITUD is null || tb.LATITUD == 0 || tb.LONGITUD == 0) && ConfigManager.GetConfig().REGION.Contains(52) && tb.CLAVE_PAIS == 52) 
            {
                // Finds the first postal-code row whose CP equals CODIGO_LOCALIZACION.
                // AsNoTracking keeps the lookup entity out of the context, and if nothing matches
                // the coordinates stay as read.
                TB_CodigoPostal? cp = _applicationDbContext.TB_CodigoPostal.AsNoTracking().FirstOrDefault(i => i.CP == tb.CODIGO_LOCALIZACION);
                if (cp != null)
                {
                    // Beachfront rows (PRIMERA_LINEA_MAR == 1) take the EPL coordinates. Any other
                    // value, including null, takes the FPL pair.
                    if (tb.PRIMERA_LINEA_MAR == 1)
                    {
                        tb.LATITUD = cp.LatitudEPL;
                        tb.LONGITUD = cp.LongitudEPL;
                    }
                    else
                    {
                        tb.LATITUD = cp.LatitudFPL;
                        tb.LONGITUD = cp.LongitudFPL;
                    }
                }
            }
           
            // The column scan runs only once per instance. An empty but non-null list also stops
            // later rescans, so optional columns that appear in a later reader are never picked
            // up.
            if (CamposEspeciales is null)
            {
                CamposEspeciales = new List<string>();

                // Name matching is exact and case-sensitive, so a column named "ocupantes" would
                // not be detected.
                for (int o = 0; o < data.FieldCount; o++)
                {
                    if (data.GetName(o).Equals("OCUPANTES"))
                        CamposEspeciales.Add("OCUPANTES");
                    if (data.GetName(o).Equals("RESERVA"))
                        CamposEspeciales.Add("RESERVA");
                    if (data.GetName(o).Equals("CP"))
                        CamposEspeciales.Add("CP");
                    if (data.GetName(o).Equals("1X"))
                        CamposEspeciales.Add("1X");
                    if (data.GetName(o).Equals("X1"))
                        CamposEspeciales.Add("X1");
                    if (data.GetName(o).Equals("2X"))
                        CamposEspeciales.Add("2X");
                    if (data.GetName(o).Equals("X2"))
                        CamposEspeciales.Add("X2");
                    if (data.GetName(o).Equals("FAC"))
                        CamposEspeciales.Add("FAC");
                    if (data.GetName(o).Equals("DANO_CONSECUENCIAL"))
                        CamposEspeciales.Add("DANO_CONSECUENCIAL");
                    if (data.GetName(o).Equals("DISASTER_CASH"))
                        CamposEspeciales.Add("DISASTER_CASH");
                }
            }

            // Each optional property is read only when its column was detected, which keeps the
            // indexer from throwing on readers without it.
            if (CamposEspeciales.Count > 0)
            {
                if (CamposEspeciales.Contains("OCUPANTES"))
                    tb.OCUPANTES = GetIntValue(data["OCUPANTES"], true);
                if (CamposEspeciales.Contains("RESERVA"))
                    tb.RESERVA = GetShortValue(data["RESERVA"], true);
                if (CamposEspeciales.Contains("CP"))
                    tb.CP = GetDoubleValue(data["CP"], true);
                // "1X" and "X1" both feed X1, and "2X" and "X2" both feed X2. When both spellings
                // exist, the later check wins, so the X1 and X2 columns override 1X and 2X.
                if (CamposEspeciales.Contains("1X"))
                    tb.X1 = GetDoubleValue(data["1X"], true);
                if (CamposEspeciales.Contains("X1"))
                    tb.X1 = GetDoubleValue(data["X1"], true);
                if (CamposEspeciales.Contains("2X"))
                    tb.X2 = GetDoubleValue(data["2X"], true);
                if (CamposEspeciales.Contains("X2"))
                    tb.X2 = GetDoubleValue(data["X2"], true);
                if (CamposEspeciales.Contains("FAC"))
                    tb.FAC = GetDoubleValue(data["FAC"], true);
                if (CamposEspeciales.Contains("DANO_CONSECUENCIAL"))
                    tb.DANO_CONSECUENCIAL = GetIntValue(data["DANO_CONSECUENCIAL"], true);
                // DBNull gives null. Lowercased text equal to "false", "falso" or "no" gives 0,
                // and any other text such as "TRUE", "si" or "1" gives 1.
                if (CamposEspeciales.Contains("DISASTER_CASH"))
                    tb.DISASTER_CASH = data["DISASTER_CASH"].Equals(DBNull.Value) ? null : (data["DISASTER_CASH"].ToString().ToLower() == "false" || data["DISASTER_CASH"].ToString().ToLower() == "falso" || data["DISASTER_CASH"].ToString().ToLower() == "no") ? 0 : 1;
            }

            // The result of GuardaCamposDinamicos for this row and record number is stored in
            // EXTRA_DATA after all fixed and optional fields are set.
            tb.EXTRA_DATA = GuardaCamposDinamicos(data, numReg);

            // The tariff is assigned last and only when TARIFAS_AMIS is on, so AsignaTarifa
            // receives the fully populated record, including any fallback coordinates.
            if (ConfigManager.GetConfig().TARIFAS_AMIS)
            {
                AsignaTarifa(tb);
            }

            return tb;
        }
        catch (Exception er)
        {
            // The cause and record number appear only in this log entry. Callers get a new
            // Exception with no message or inner exception.
            _logger.LogError(er, "Problemas en el registro: " + numReg);
            throw new Exception();
        }
    }
    /// <summary>
    /// Builds a seismic record from the reader's current row, using the same base columns, country
    /// rule, optional-column cache, dynamic fields and tariff step as the hydro method. It differs
    /// in the peril columns and the coordinate fallback.
    /// </summary>
    public override TB_Inciso Inserta_TB_Inciso_Sismo(DbDataReader data, int numReg, RAMO ramo)
    {
        try
        {
            TB_Inciso tb = new TB_Inciso
            {
                RAMO = ramo,
                NUM_REGISTRO = numReg,
                KeyPair = 0
            };

            if (ExisteIdentificador)
            {
                tb.IDENTIFICADOR = data["IDENTIFICADOR"].Equals(DBNull.Value) ? null : data["IDENTIFICADOR"].ToString();
            }

            // As in the hydro method, the four insured values are cast to non-nullable double, so
            // a null result fails the record, while the fields that follow stay nullable.
            tb.INM_VALOR_ASEGURABLE = (double)GetDoubleValue(data["INM_VALOR_ASEGURABLE"], false);
            tb.CONT_VALOR_ASEGURABLE = (double)GetDoubleValue(data["CONT_VALOR_ASEGURABLE"], false);
            tb.CONSEC_VALOR_ASEGURABLE = (double)GetDoubleValue(data["CONSEC_VALOR_ASEGURABLE"], false);
            tb.CONVENIO_VALOR_ASEGURABLE = (double)GetDoubleValue(data["CONVENIO_VALOR_ASEGURABLE"], false);

            tb.PORCENTAJE_RETENCION = GetDoubleValue(data["PORCENTAJE_RETENCION"], true);
            tb.TIPO_PRIMER_RIESGO = data["TIPO_PRIMER_RIESGO"].ToString();

            tb.COMB_LIMITE_MAXIMO = GetDoubleValue(data["COMB_LIMITE_MAXIMO"], true);
            tb.INM_LIMITE_MAXIMO = GetDoubleValue(data["INM_LIMITE_MAXIMO"], true);
            tb.CONT_LIMITE_MAXIMO = GetDoubleValue(data["CONT_LIMITE_MAXIMO"], true);
            tb.CONSEC_LIMITE_MAXIMO = GetDoubleValue(data["CONSEC_LIMITE_MAXIMO"], true);
            tb.CONVENIO_LIMITE_MAXIMO = GetDoubleValue(data["CONVENIO_LIMITE_MAXIMO"], true);

            tb.COMB_DEDUCIBLE = GetDoubleValue(data["COMB_DEDUCIBLE"], true);
            tb.INM_DEDUCIBLE = GetDoubleValue(data["INM_DEDUCIBLE"], true);
            tb.CONT_DEDUCIBLE = GetDoubleValue(data["CONT_DEDUCIBLE"], true);
            tb.CONSEC_DEDUCIBLE = GetDoubleValue(data["CONSEC_DEDUCIBLE"], true);
            tb.CONVENIO_DEDUCIBLE = GetDoubleValue(data["CONVENIO_DEDUCIBLE"], true);

            tb.COMB_COASEGURO = GetDoubleValue(data["COMB_COASEGURO"], true);
            tb.INM_COASEGURO = GetDoubleValue(data["INM_COASEGURO"], true);
            tb.CONT_COASEGURO = GetDoubleValue(data["CONT_COASEGURO"], true);
            tb.CONSEC_COASEGURO = GetDoubleValue(data["CONSEC_COASEGURO"], true);
            tb.CONVENIO_COASEGURO = GetDoubleValue(data["CONVENIO_COASEGURO"], true);

            // A single configured region overrides the row's CLAVE_PAIS. Otherwise DBNull gives 0
            // and unparseable text throws into the catch.
            if (ConfigManager.GetConfig().REGION.Length == 1)
            {
                tb.CLAVE_PAIS = ConfigManager.GetConfig().REGION[0];
            }
            else
            {
                tb.CLAVE_PAIS = data["CLAVE_PAIS"].Equals(DBNull.Value) ? 0 : int.Parse(data["CLAVE_PAIS"].ToString());
            }

            tb.CODIGO_LOCALIZACION = GetIntValue(data["CODIGO_LOCALIZACION"], true);
            tb.LONGITUD = GetDoubleValue(data["LONGITUD"], true);
            tb.LATITUD = GetDoubleValue(data["LATITUD"], true);

            tb.TIPO_CONSTRUCCION = data["TIPO_CONSTRUCCION"].ToString();
            tb.USO_INMUEBLE = (short)GetShortValue(data["USO_INMUEBLE"], false);
            tb.NUM_PISOS = (short)GetShortValue(data["NUM_PISOS"], false);
            tb.IRRE_PLANTA = GetShortValue(data["IRRE_PLANTA"], true);

            // The seismic building attributes are read by their Ñ column names (AÑO_CONSTRUCCION,
            // DAÑOS_PREVIOS) into the ANIO and DANIOS properties.
            tb.ANIO_CONSTRUCCION = GetShortValue(data["AÑO_CONSTRUCCION"], true);
            tb.COLUMNAS_CORTAS = GetShortValue(data["COLUMNAS_CORTAS"], true);
            tb.SOBREPESO = GetShortValue(data["SOBREPESO"], true);
            tb.GOLPETEO = GetShortValue(data["GOLPETEO"], true);
            tb.ESQUINA = GetShortValue(data["ESQUINA"], true);
            tb.IRRE_ELEVACION = GetShortValue(data["IRRE_ELEVACION"], true);
            tb.HUNDIMIENTOS = GetShortValue(data["HUNDIMIENTOS"], true);
            tb.DANIOS_PREVIOS = GetShortValue(data["DAÑOS_PREVIOS"], true);
            tb.FUE_REPARADO = GetShortValue(data["FUE_REPARADO"], true);
            tb.FUE_REFORZADO = GetShortValue(data["FUE_REFORZADO"], true);
            // AÑO_REFUERZO goes through the short helper and is then widened to int? for the
            // property.
            tb.ANIO_REFUERZO = (int?)GetShortValue(data["AÑO_REFUERZO"], true);
            
            // Same trigger as the hydro fallback: a missing or zero coordinate, region 52
            // configured, and country 52 on the row.
            if((tb.LATITUD is null || tb.LONGITUD is null || tb.LATITUD == 0 || tb.LONGITUD == 0) && ConfigManager.GetConfig().REGION.Contains(52) && tb.CLAVE_PAIS == 52)
            {
                TB_CodigoPostal? cp = _applicationDbContext.TB_CodigoPostal.AsNoTracking().FirstOrDefault(i => i.CP == tb.CODIGO_LOCALIZACION);
                if (cp is not null)
                {
                    // Seismic rows never read PRIMERA_LINEA_MAR, so the FPL coordinate pair is
                    // always used when a postal code matches.
                    tb.LATITUD = cp.LatitudFPL;
                    tb.LONGITUD = cp.LongitudFPL;
                }
            }
           

            // This shares the cached list with the hydro method. If a hydro row ran first on this
            // instance, its reader's columns decide what is read here.
            if (CamposEspeciales is null)
            {
                CamposEspeciales = new List<string>();

                for (int o = 0; o < data.FieldCount; o++)
                {
                    if (data.GetName(o).Equals("OCUPANTES"))
                        CamposEspeciales.Add("OCUPANTES");
                    if (data.GetName(o).Equals("RESERVA"))
                        CamposEspeciales.Add("RESERVA");
                    if (data.GetName(o).Equals("CP"))
                        CamposEspeciales.Add("CP");
                    if (data.GetName(o).Equals("1X"))
                        CamposEspeciales.Add("1X");
                    if (data.GetName(o).Equals("X1"))
                        CamposEspeciales.Add("X1");
                    if (data.GetName(o).Equals("2X"))
                        CamposEspeciales.Add("2X");
                    if (data.GetName(o).Equals("X2"))
                        CamposEspeciales.Add("X2");
                    if (data.GetName(o).Equals("FAC"))
                        CamposEspeciales.Add("FAC");
                    if (data.GetName(o).Equals("DANO_CONSECUENCIAL"))
                        CamposEspeciales.Add("DANO_CONSECUENCIAL");
                    if (data.GetName(o).Equals("DISASTER_CASH"))
                        CamposEspeciales.Add("DISASTER_CASH");
                }
            }

            // Same optional-column mapping as the hydro method, where X1 overrides 1X and X2
            // overrides 2X when both are present.
            if (CamposEspeciales.Count > 0)
            {
                if (CamposEspeciales.Contains("OCUPANTES"))
                    tb.OCUPANTES = GetIntValue(data["OCUPANTES"], true);
                if (CamposEspeciales.Contains("RESERVA"))
                    tb.RESERVA = GetShortValue(data["RESERVA"], true);
                if (CamposEspeciales.Contains("CP"))
                    tb.CP = GetDoubleValue(data["CP"], true);
                if (CamposEspeciales.Contains("1X"))
                    tb.X1 = GetDoubleValue(data["1X"], true);
                if (CamposEspeciales.Contains("X1"))
                    tb.X1 = GetDoubleValue(data["X1"], true);
                if (CamposEspeciales.Contains("2X"))
                    tb.X2 = GetDoubleValue(data["2X"], true);
                if (CamposEspeciales.Contains("X2"))
                    tb.X2 = GetDoubleValue(data["X2"], true);
                if (CamposEspeciales.Contains("FAC"))
                    tb.FAC = GetDoubleValue(data["FAC"], true);
                if (CamposEspeciales.Contains("DANO_CONSECUENCIAL"))
                    tb.DANO_CONSECUENCIAL = GetIntValue(data["DANO_CONSECUENCIAL"], true);
                // DBNull gives null, "false", "falso" or "no" in any letter case gives 0, and
                // every other value gives 1.
                if (CamposEspeciales.Contains("DISASTER_CASH"))
                    tb.DISASTER_CASH = data["DISASTER_CASH"].Equals(DBNull.Value) ? null : (data["DISASTER_CASH"].ToString().ToLower() == "false" || data["DISASTER_CASH"].ToString().ToLower() == "falso" || data["DISASTER_CASH"].ToString().ToLower() == "no") ? 0 : 1;
            }

            // EXTRA_DATA and the optional tariff are set in the same order as for hydro rows, with
            // the tariff last.
            tb.EXTRA_DATA = GuardaCamposDinamicos(data, numReg);

            if (ConfigManager.GetConfig().TARIFAS_AMIS)
            {
                AsignaTarifa(tb);
            }

            return tb;
        }
        catch (Exception er)
        {
            // This logs the original error with the record number and then throws a new Exception
            // with no details, the same as the hydro path.
            _logger.LogError(er, "Problemas en el registro: " + numReg);
            throw new Exception();
        }
    }
}
