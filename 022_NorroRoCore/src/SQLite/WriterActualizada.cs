/*
 * Turns policy, layer and item entities into SQLite insert statements and hands each one to
 * WriterSQLite.WriteRow, casting the connection to SqliteConnection. Every write method starts a
 * new row by replacing the shared info and colu lists, fills them pair by pair through
 * addInfoToList, then joins them into one "insert into" statement. A policy whose line is AMBOS
 * becomes two records, suffixed "_S" and "_H", in both the general-data and the layer tables. The
 * overloads that take no connection or an OpenXmlWriter, and Close, throw NotSupportedException,
 * so callers must use the DbConnection overloads.
 */
using System.Data.Common;
using System.Text;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Microsoft.Extensions.Logging;
using Microsoft.Data.Sqlite;
using NorroRo.Common;
using NorroRo.Config;
using NorroRo.Core.CoreCommon;
using NorroRo.Database.Models.Entity;

namespace NorroRo.Core.SQLite;

/// <summary>
/// Implements IWriterData for the SQLite target only. Because info and colu are instance fields
/// that every write method replaces and fills, one instance must not run two writes at the same
/// time, or one row's columns would mix into the other's.
/// </summary>
public class WriterActualizada : IWriterData
{
    private readonly ILogger logger;
    
    /// <summary>
    /// Receives every finished insert statement through WriteRow and handles database creation and
    /// schema changes.
    /// </summary>
    private readonly WriterSQLite writerSQLite;

    /// <summary>
    /// Quoted values that run parallel to colu: entry n here is the value for column n there. Each
    /// row gets a new list, so values never carry over between rows.
    /// </summary>
    private List<string> info = null!;
    /// <summary>
    /// Column names in the order they were added. The list, and so the column set of each insert,
    /// changes with which optional fields are set.
    /// </summary>
    private List<string> colu = null!;

    public WriterActualizada(ILogger _logger, WriterSQLite writerSQLite)
    {
        logger = _logger;
        this.writerSQLite = writerSQLite;
    }

    /// <summary>
    /// Passes colectiva unchanged to WriterSQLite.CreateDataBase. What the flag changes is decided
    /// there.
    /// </summary>
    public void ConfiguraDataBase(bool colectiva)
    {
        writerSQLite.CreateDataBase(colectiva);
    }

    /// <summary>
    /// Writes one TB_Capas row per layer, or two rows per layer when the line is AMBOS. Retencion,
    /// LimiteMaximo and, for AGRUPADA, Coaseguro are read with .Value, so a null in any of them
    /// throws InvalidOperationException.
    /// </summary>
    public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, DbConnection dbConnection)
    {
        // Sorts ascending by limit into a new list, so the caller's collection keeps its order.
        // The position after sorting decides the layer number and which layer is the AGRUPADA
        // "Capa 0". For example, limits 200, 50 and 100 are processed as 50, 100, 200. A null
        // limit sorts first and then throws at LimiteMaximo.Value.
        capas = capas.OrderBy(i => i.LimiteMaximo).ToList();
        var tableName = "TB_Capas";
        // An AMBOS policy is split into two record sets. Rows tagged "_S" and rows tagged "_H" get
        // identical layer data, which matches the split in WriteTB_DatosGenerales.
        if (poliza.Ramo == RAMO.AMBOS)
        {
            // Each pass writes the "_S" row first and then the "_H" row for the same layer, so
            // with n layers the table gets 2n rows.
            for (int i = 0; i < capas.Count; i++)
            {
                // For AGRUPADA the first, lowest layer is written as "Capa 0" with only its limit
                // and no retention or coinsurance. With the limits 50, 100 and 200 the rows become
                // Capa 0 (limit 50), Capa 1 and Capa 2.
                if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0)
                {
                    info = new List<string>();
                    colu = new List<string>();
                    addInfoToList("NumeroPoliza", poliza.NumPoliza + "_S");
                    addInfoToList("NumeroCapa", "Capa " + i);
                    addInfoToList(nameof(TB_Capa.LimiteMaximo),
                        capas.ElementAt(i).LimiteMaximo.Value);
                    StringBuilder sb = new StringBuilder();
                    // Produces a statement such as insert into TB_Capas
                    // (NumeroPoliza,NumeroCapa,LimiteMaximo) values ("P1_S","Capa 0","50"); where
                    // every value, numbers included, has been quoted by addInfoToList.
                    sb.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                    // If dbConnection is not a SqliteConnection, the as cast yields null and null
                    // is what WriteRow receives.
                    writerSQLite.WriteRow(sb.ToString(), dbConnection as SqliteConnection);
                    
                    // New lists are needed before the "_H" row. Without them the "_S" row's
                    // columns and values would be repeated in the second statement.
                    info = new List<string>();
                    colu = new List<string>();
                    addInfoToList("NumeroPoliza", poliza.NumPoliza + "_H");
                    addInfoToList("NumeroCapa", "Capa " + i);
                    addInfoToList(nameof(TB_Capa.LimiteMaximo),
                        capas.ElementAt(i).LimiteMaximo.Value);
                    sb = new StringBuilder();
                    sb.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                    writerSQLite.WriteRow(sb.ToString(), dbConnection as SqliteConnection);
                    // Skips the full-layer rows so that the first AGRUPADA layer is not written a
                    // second time.
                    continue;
                }
                
                // New lists start the "_S" row for a full layer, so nothing is left over from the
                // previous layer's "_H" row.
                info = new List<string>();
                colu = new List<string>();
                addInfoToList("NumeroPoliza", poliza.NumPoliza + "_S");
                // SEMIAGRUPADA numbers layers from 1, while every other type numbers them from 0.
                // Three SEMIAGRUPADA layers become Capa 1, 2 and 3.
                addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? (i + 1) : i));
                // Retencion and LimiteMaximo are part of every full-layer row. Only the first
                // AGRUPADA layer leaves Retencion out.
                addInfoToList(nameof(TB_Capa.Retencion),
                    capas.ElementAt(i).Retencion.Value);
                addInfoToList(nameof(TB_Capa.LimiteMaximo),
                    capas.ElementAt(i).LimiteMaximo.Value);
                // Only AGRUPADA rows carry a Coaseguro column. Rows for SEMIAGRUPADA and other
                // types have no such column at all.
                if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                    addInfoToList(nameof(TB_Capa.Coaseguro),
                        capas.ElementAt(i).Coaseguro.Value);
                // CP, X1, X2 and FAC are added only when set. A layer with none of them gives a
                // shorter column list, and the missing columns take whatever the table supplies.
                if (capas.ElementAt(i).CP != null)
                    addInfoToList(nameof(TB_Capa.CP), 
                        capas.ElementAt(i).CP!);
                if (capas.ElementAt(i).X1 != null)
                    addInfoToList(nameof(TB_Capa.X1),
                        capas.ElementAt(i).X1!);
                if (capas.ElementAt(i).X2 != null)
                    addInfoToList(nameof(TB_Capa.X2),
                        capas.ElementAt(i).X2!);
                if (capas.ElementAt(i).FAC != null)
                    addInfoToList(nameof(TB_Capa.FAC),
                        capas.ElementAt(i).FAC!);
                StringBuilder sb2 = new StringBuilder();
                sb2.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                writerSQLite.WriteRow(sb2.ToString(), dbConnection as SqliteConnection);
                
                // The "_H" row repeats the "_S" row field for field. Only the policy-number suffix
                // differs.
                info = new List<string>();
                colu = new List<string>();
                addInfoToList("NumeroPoliza", poliza.NumPoliza + "_H");
                addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? (i + 1) : i));
                addInfoToList(nameof(TB_Capa.Retencion),
                    capas.ElementAt(i).Retencion.Value);
                addInfoToList(nameof(TB_Capa.LimiteMaximo),
                    capas.ElementAt(i).LimiteMaximo.Value);
                if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                    addInfoToList(nameof(TB_Capa.Coaseguro),
                        capas.ElementAt(i).Coaseguro.Value);
                if (capas.ElementAt(i).CP != null)
                    addInfoToList(nameof(TB_Capa.CP), 
                        capas.ElementAt(i).CP!);
                if (capas.ElementAt(i).X1 != null)
                    addInfoToList(nameof(TB_Capa.X1),
                        capas.ElementAt(i).X1!);
                if (capas.ElementAt(i).X2 != null)
                    addInfoToList(nameof(TB_Capa.X2),
                        capas.ElementAt(i).X2!);
                if (capas.ElementAt(i).FAC != null)
                    addInfoToList(nameof(TB_Capa.FAC),
                        capas.ElementAt(i).FAC!);
                sb2 = new StringBuilder();
                sb2.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                writerSQLite.WriteRow(sb2.ToString(), dbConnection as SqliteConnection);
            }
        }
        else
        {
            // Policies that are not AMBOS keep their policy number unchanged and get one row per
            // layer. They follow the same AGRUPADA and SEMIAGRUPADA numbering rules as above.
            for (int i = 0; i < capas.Count; i++)
            {
                // The same "Capa 0" limit-only row as in the AMBOS branch, written once under the
                // plain policy number.
                if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0)
                {
                    info = new List<string>();
                    colu = new List<string>();
                    addInfoToList("NumeroPoliza", poliza.NumPoliza);
                    addInfoToList("NumeroCapa", "Capa " + i);
                    addInfoToList(nameof(TB_Capa.LimiteMaximo),
                        capas.ElementAt(i).LimiteMaximo.Value);
                    StringBuilder sb = new StringBuilder();
                    sb.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                    writerSQLite.WriteRow(sb.ToString(), dbConnection as SqliteConnection);
                    // Skips the full-layer row for this first AGRUPADA layer, as in the AMBOS
                    // branch.
                    continue;
                }
                info = new List<string>();
                colu = new List<string>();
                addInfoToList("NumeroPoliza", poliza.NumPoliza);
                // The same numbering as above. SEMIAGRUPADA layers at positions 0, 1 and 2 become
                // Capa 1, 2 and 3. The other types use Capa 0, 1 and 2.
                addInfoToList("NumeroCapa",  "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? (i + 1) : i));
                addInfoToList(nameof(TB_Capa.Retencion),
                    capas.ElementAt(i).Retencion.Value);
                addInfoToList(nameof(TB_Capa.LimiteMaximo),
                    capas.ElementAt(i).LimiteMaximo.Value);
                if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                    addInfoToList(nameof(TB_Capa.Coaseguro),
                        capas.ElementAt(i).Coaseguro.Value);
                if (capas.ElementAt(i).CP != null)
                    addInfoToList(nameof(TB_Capa.CP), 
                        capas.ElementAt(i).CP!);
                if (capas.ElementAt(i).X1 != null)
                    addInfoToList(nameof(TB_Capa.X1),
                        capas.ElementAt(i).X1!);
                if (capas.ElementAt(i).X2 != null)
                    addInfoToList(nameof(TB_Capa.X2),
                        capas.ElementAt(i).X2!);
                if (capas.ElementAt(i).FAC != null)
                    addInfoToList(nameof(TB_Capa.FAC),
                        capas.ElementAt(i).FAC!);
                StringBuilder sb2 = new StringBuilder();
                sb2.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                writerSQLite.WriteRow(sb2.ToString(), dbConnection as SqliteConnection);
            }
        }
    }

    /// <summary>
    /// Writes the general policy row. An AMBOS policy gives two rows: "_S" is stored with line
    /// SISMO and "_H" with line HIDRO, whatever its own line is.
    /// </summary>
    public void WriteTB_DatosGenerales(TB_Poliza poliza, DbConnection dbConnection)
    {
        var tableName = "TB_DatosGenerales";
        // Both branches rely on these lists starting empty. The AMBOS branch replaces them again
        // before its second row.
        info = new List<string>();
        colu = new List<string>();
        if (poliza.Ramo == RAMO.AMBOS)
        {
            addInfoToList("NumeroPoliza", poliza.NumPoliza + "_S");
            // The cast stores the enum's number. Ramo below is passed as an enum object, so
            // ToString stores the member name instead.
            addInfoToList(nameof(TB_Poliza.TipoPoliza), (int)poliza.TipoPoliza);
            // The custom format gives date and time with a literal T separator, with no fractional
            // seconds and no offset. Every date column in this class uses this same pattern.
            addInfoToList(nameof(TB_Poliza.FechaInicio), poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList(nameof(TB_Poliza.FechaFin), poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            // The "_S" row is stored as SISMO even though the policy itself is AMBOS. The second
            // row below uses HIDRO, so neither row keeps the AMBOS value.
            addInfoToList(nameof(TB_Poliza.Ramo), RAMO.SISMO);
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
            writerSQLite.WriteRow(sb.ToString(), dbConnection as SqliteConnection);
            info = new List<string>();
            colu = new List<string>();
            addInfoToList("NumeroPoliza", poliza.NumPoliza + "_H");
            addInfoToList(nameof(TB_Poliza.TipoPoliza), (int)poliza.TipoPoliza);
            addInfoToList(nameof(TB_Poliza.FechaInicio), poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList(nameof(TB_Poliza.FechaFin), poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList(nameof(TB_Poliza.Ramo), RAMO.HIDRO);
            sb = new StringBuilder();
            sb.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
            writerSQLite.WriteRow(sb.ToString(), dbConnection as SqliteConnection);
        }
        else
        {
            addInfoToList("NumeroPoliza", poliza.NumPoliza);
            addInfoToList(nameof(TB_Poliza.TipoPoliza), (int)poliza.TipoPoliza);
            addInfoToList(nameof(TB_Poliza.FechaInicio), poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList(nameof(TB_Poliza.FechaFin), poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            // For policies that are not AMBOS, the policy's own line is stored under its enum
            // member name.
            addInfoToList(nameof(TB_Poliza.Ramo), poliza.Ramo);
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
            writerSQLite.WriteRow(sb.ToString(), dbConnection as SqliteConnection);
        }
    }
    
    /// <summary>
    /// Writes a single general row under the unchanged policy number, with the line chosen by the
    /// caller. Unlike the overload above, it never splits AMBOS, so the caller decides the line and
    /// any suffix.
    /// </summary>
    public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, DbConnection dbConnection)
    {
        var tableName = "TB_DatosGenerales";
        info = new List<string>();
        colu = new List<string>();
        addInfoToList("NumeroPoliza", poliza.NumPoliza);
        addInfoToList(nameof(TB_Poliza.TipoPoliza), (int)poliza.TipoPoliza);
        addInfoToList(nameof(TB_Poliza.FechaInicio), poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
        addInfoToList(nameof(TB_Poliza.FechaFin), poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
        addInfoToList(nameof(TB_Poliza.Ramo), ramo);
        StringBuilder sb = new StringBuilder();
        sb.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
        writerSQLite.WriteRow(sb.ToString(), dbConnection as SqliteConnection);
    }

    /// <summary>
    /// Converts the value with ToString, doubles every embedded double quote, and wraps the result
    /// in double quotes. For example, ab"c becomes "ab""c". A null value becomes an empty quoted
    /// value, not a missing column.
    /// </summary>
    private void addInfoToList(string key, object value)
    {
        colu.Add(key);
        info.Add($"\"{value?.ToString()?.Replace("\"", "\"\"")}\"");
    }

    /// <summary>
    /// Writes one TB_Incisos row per call. The policy number and record number come from the caller
    /// rather than from poliza, so the caller can pass a suffixed number. The start and end dates
    /// come from poliza.
    /// </summary>
    public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, DbConnection dbConnection)
    {
        var tableName = "TB_Incisos";
        
        info = new List<string>();
        colu = new List<string>();
        // The identifying columns and the four insurable values below are written for every item.
        // When one of these values is null, it is stored as an empty quoted value.
        addInfoToList("IDENTIFICADOR",inciso.Id);
        addInfoToList("NUM_REGISTRO", numReg);
        addInfoToList("NUM_POLIZA", numPoliza);
        addInfoToList("RAMO", inciso.RAMO);
        addInfoToList("FECHA_INICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
        addInfoToList("FECHA_FIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
        
        addInfoToList(nameof(TB_Inciso.INM_VALOR_ASEGURABLE), inciso.INM_VALOR_ASEGURABLE);
        addInfoToList(nameof(TB_Inciso.CONT_VALOR_ASEGURABLE), inciso.CONT_VALOR_ASEGURABLE);
        addInfoToList(nameof(TB_Inciso.CONSEC_VALOR_ASEGURABLE), inciso.CONSEC_VALOR_ASEGURABLE);
        addInfoToList(nameof(TB_Inciso.CONVENIO_VALOR_ASEGURABLE), inciso.CONVENIO_VALOR_ASEGURABLE);
        // The percentage is added only when it has a value.
        if (inciso.PORCENTAJE_RETENCION != null) addInfoToList(nameof(TB_Inciso.PORCENTAJE_RETENCION), inciso.PORCENTAJE_RETENCION.GetValueOrDefault());
        // The column appears only when the field is non-null.
        if (inciso.TIPO_PRIMER_RIESGO != null) addInfoToList("TIPO_PRIMER_RIESGO", inciso.TIPO_PRIMER_RIESGO ?? "0000");
        if (inciso.COMB_LIMITE_MAXIMO != null) addInfoToList("COMB_LIMITE_MAXIMO", inciso.COMB_LIMITE_MAXIMO.Value);
        // A missing limit is written as 0 unless TIPO_PRIMER_RIESGO is exactly "0000", in which
        // case the column is left out. A null TIPO_PRIMER_RIESGO is not equal to "0000", so a
        // missing limit with no type also gets 0. For example, INM_LIMITE_MAXIMO null with type
        // "0000" leaves no column; the same null with any other type writes "0".
        if (inciso.INM_LIMITE_MAXIMO != null) addInfoToList(nameof(TB_Inciso.INM_LIMITE_MAXIMO), inciso.INM_LIMITE_MAXIMO.GetValueOrDefault());
        else if(inciso.TIPO_PRIMER_RIESGO != "0000") addInfoToList("INM_LIMITE_MAXIMO", 0);
        if (inciso.CONT_LIMITE_MAXIMO != null) addInfoToList(nameof(TB_Inciso.CONT_LIMITE_MAXIMO), inciso.CONT_LIMITE_MAXIMO.GetValueOrDefault());
        else if(inciso.TIPO_PRIMER_RIESGO != "0000") addInfoToList("CONT_LIMITE_MAXIMO", 0);
        if (inciso.CONSEC_LIMITE_MAXIMO != null) addInfoToList(nameof(TB_Inciso.CONSEC_LIMITE_MAXIMO), inciso.CONSEC_LIMITE_MAXIMO.GetValueOrDefault());
        else if(inciso.TIPO_PRIMER_RIESGO != "0000") addInfoToList("CONSEC_LIMITE_MAXIMO", 0);
        if (inciso.CONVENIO_LIMITE_MAXIMO != null) addInfoToList(nameof(TB_Inciso.CONVENIO_LIMITE_MAXIMO), inciso.CONVENIO_LIMITE_MAXIMO.GetValueOrDefault());
        else if(inciso.TIPO_PRIMER_RIESGO != "0000") addInfoToList("CONVENIO_LIMITE_MAXIMO", 0);
        if (inciso.COMB_DEDUCIBLE != null) addInfoToList("COMB_DEDUCIBLE", inciso.COMB_DEDUCIBLE.Value);
        if (inciso.COMB_DEDUCIBLE != null) addInfoToList(nameof(TB_Inciso.COMB_DEDUCIBLE), inciso.COMB_DEDUCIBLE.Value);
        // Deductibles follow the same rule as the limits: the value if set, otherwise 0 unless the
        // type is "0000".
        if (inciso.INM_DEDUCIBLE != null) addInfoToList(nameof(TB_Inciso.INM_DEDUCIBLE), inciso.INM_DEDUCIBLE.GetValueOrDefault());
        else if(inciso.TIPO_PRIMER_RIESGO != "0000") addInfoToList("INM_DEDUCIBLE", 0);
        if (inciso.CONT_DEDUCIBLE != null) addInfoToList(nameof(TB_Inciso.CONT_DEDUCIBLE), inciso.CONT_DEDUCIBLE.GetValueOrDefault());
        else if(inciso.TIPO_PRIMER_RIESGO != "0000") addInfoToList("CONT_DEDUCIBLE", 0);
        if (inciso.CONSEC_DEDUCIBLE != null) addInfoToList(nameof(TB_Inciso.CONSEC_DEDUCIBLE), inciso.CONSEC_DEDUCIBLE.GetValueOrDefault());
        else if(inciso.TIPO_PRIMER_RIESGO != "0000") addInfoToList("CONSEC_DEDUCIBLE", 0);
        if (inciso.CONVENIO_DEDUCIBLE != null) addInfoToList(nameof(TB_Inciso.CONVENIO_DEDUCIBLE), inciso.CONVENIO_DEDUCIBLE.GetValueOrDefault());
        else if(inciso.TIPO_PRIMER_RIESGO != "0000") addInfoToList("CONVENIO_DEDUCIBLE", 0);
        // The combined coinsurance has no zero fallback. The four coinsurance fields after it use
        // the same 0-or-omit rule as limits and deductibles.
        if (inciso.COMB_COASEGURO != null) addInfoToList(nameof(TB_Inciso.COMB_COASEGURO), inciso.COMB_COASEGURO.Value);
        if (inciso.INM_COASEGURO != null) addInfoToList(nameof(TB_Inciso.INM_COASEGURO), inciso.INM_COASEGURO.GetValueOrDefault());
        else if(inciso.TIPO_PRIMER_RIESGO != "0000") addInfoToList("INM_COASEGURO", 0);
        if (inciso.CONT_COASEGURO != null) addInfoToList(nameof(TB_Inciso.CONT_COASEGURO), inciso.CONT_COASEGURO.GetValueOrDefault());
        else if(inciso.TIPO_PRIMER_RIESGO != "0000") addInfoToList("CONT_COASEGURO", 0);
        if (inciso.CONSEC_COASEGURO != null) addInfoToList(nameof(TB_Inciso.CONSEC_COASEGURO), inciso.CONSEC_COASEGURO.GetValueOrDefault());
        else if(inciso.TIPO_PRIMER_RIESGO != "0000") addInfoToList("CONSEC_COASEGURO", 0);
        if (inciso.CONVENIO_COASEGURO != null) addInfoToList(nameof(TB_Inciso.CONVENIO_COASEGURO), inciso.CONVENIO_COASEGURO.GetValueOrDefault());
        else if(inciso.TIPO_PRIMER_RIESGO != "0000") addInfoToList("CONVENIO_COASEGURO", 0);
        // The country key is always written. Location code and coordinates appear only when set.
        addInfoToList(nameof(TB_Inciso.CLAVE_PAIS), inciso.CLAVE_PAIS);
        if (inciso.CODIGO_LOCALIZACION != null)
            addInfoToList(nameof(TB_Inciso.CODIGO_LOCALIZACION), inciso.CODIGO_LOCALIZACION.Value);
        if (inciso.LONGITUD != null) addInfoToList(nameof(TB_Inciso.LONGITUD), inciso.LONGITUD.Value);
        if (inciso.LATITUD != null) addInfoToList(nameof(TB_Inciso.LATITUD),inciso.LATITUD.Value);
       // The sea-front, lake-front and foundation-elevation fields are written only for the
       // HIDRO line.
       if (inciso.RAMO == RAMO.HIDRO)
        {
            if (inciso.PRIMERA_LINEA_MAR != null) addInfoToList(nameof(TB_Inciso.PRIMERA_LINEA_MAR), inciso.PRIMERA_LINEA_MAR.Value);
            if (inciso.PRIMERA_LINEA_LAGO != null) addInfoToList(nameof(TB_Inciso.PRIMERA_LINEA_LAGO), inciso.PRIMERA_LINEA_LAGO.Value);
            if (inciso.SOBREELEVACION_DESPLANTE != null) addInfoToList(nameof(TB_Inciso.SOBREELEVACION_DESPLANTE), inciso.SOBREELEVACION_DESPLANTE.Value);
        }
        // These building attributes apply to every line, unlike the HIDRO-only and SISMO-only
        // blocks around them.
        if (inciso.NUM_PISOS != null) addInfoToList(nameof(TB_Inciso.NUM_PISOS), inciso.NUM_PISOS.Value);
        addInfoToList(nameof(TB_Inciso.TIPO_CONSTRUCCION), inciso.TIPO_CONSTRUCCION);
        if (inciso.USO_INMUEBLE != null) addInfoToList(nameof(TB_Inciso.USO_INMUEBLE), inciso.USO_INMUEBLE.Value);
        if (inciso.IRRE_PLANTA != null) addInfoToList(nameof(TB_Inciso.IRRE_PLANTA), inciso.IRRE_PLANTA.Value);
        if (inciso.RAMO == RAMO.HIDRO)
        {
            // Floor, roof and window fields are added only for HIDRO items and only when each one
            // is set.
            if (inciso.PISO != null) addInfoToList(nameof(TB_Inciso.PISO), inciso.PISO.Value);
            if (inciso.TIPO_CUBIERTA != null) addInfoToList(nameof(TB_Inciso.TIPO_CUBIERTA), inciso.TIPO_CUBIERTA.Value);
            if (inciso.FORMA_CUBIERTA != null) addInfoToList(nameof(TB_Inciso.FORMA_CUBIERTA), inciso.FORMA_CUBIERTA.Value);
            // An option value of 3 is treated like null and the column is left out. The same rule
            // applies to AZOTEA and to the SISMO flags below.
            if (inciso.OBJETOS_CERCA != null && inciso.OBJETOS_CERCA.Value != 3) addInfoToList(nameof(TB_Inciso.OBJETOS_CERCA), inciso.OBJETOS_CERCA.Value);
            if (inciso.AZOTEA != null && inciso.AZOTEA.Value != 3) addInfoToList(nameof(TB_Inciso.AZOTEA), inciso.AZOTEA.Value);
            // The column name is written as a literal with Ñ because the property name spells it
            // NI. AÑO_CONSTRUCCION, DAÑOS_PREVIOS and AÑO_REFUERZO below follow the same pattern.
            if (inciso.TAMANIO_CRISTAL != null) addInfoToList("TAMAÑO_CRISTAL", inciso.TAMANIO_CRISTAL.Value);
            if (inciso.TIPO_VENTANAS != null) addInfoToList(nameof(TB_Inciso.TIPO_VENTANAS), inciso.TIPO_VENTANAS.Value);
            if (inciso.TIPO_DOMOS != null) addInfoToList(nameof(TB_Inciso.TIPO_DOMOS), inciso.TIPO_DOMOS.Value);
            if (inciso.SOPORTE_VENTANA != null) addInfoToList(nameof(TB_Inciso.SOPORTE_VENTANA), inciso.SOPORTE_VENTANA.Value);
            if (inciso.PORCENTAJE_CRISTAL_FACHADAS != null) addInfoToList(nameof(TB_Inciso.PORCENTAJE_CRISTAL_FACHADAS), inciso.PORCENTAJE_CRISTAL_FACHADAS.Value);
            if (inciso.PORCENTAJE_DOMOS != null) addInfoToList(nameof(TB_Inciso.PORCENTAJE_DOMOS), inciso.PORCENTAJE_DOMOS.Value);
            if (inciso.FACHADA != null) addInfoToList(nameof(TB_Inciso.FACHADA), inciso.FACHADA.Value);
            if (inciso.MUROS_CONTENCION != null) addInfoToList(nameof(TB_Inciso.MUROS_CONTENCION), inciso.MUROS_CONTENCION.Value);
        }
        // The age, structural-irregularity, damage and retrofit fields are written only for the
        // SISMO line.
        if (inciso.RAMO == RAMO.SISMO)
        {
            if (inciso.ANIO_CONSTRUCCION != null) addInfoToList("AÑO_CONSTRUCCION", inciso.ANIO_CONSTRUCCION.Value);
            if (inciso.COLUMNAS_CORTAS != null && inciso.COLUMNAS_CORTAS.Value != 3) addInfoToList(nameof(TB_Inciso.COLUMNAS_CORTAS), inciso.COLUMNAS_CORTAS.Value);
            if (inciso.SOBREPESO != null && inciso.SOBREPESO.Value != 3) addInfoToList(nameof(TB_Inciso.SOBREPESO), inciso.SOBREPESO.Value);
            // GOLPETEO and IRRE_ELEVACION have no exclusion for option 3, so any value they have
            // is written.
            if (inciso.GOLPETEO != null) addInfoToList(nameof(TB_Inciso.GOLPETEO), inciso.GOLPETEO.Value);
            if (inciso.ESQUINA != null && inciso.ESQUINA.Value != 3) addInfoToList(nameof(TB_Inciso.ESQUINA), inciso.ESQUINA.Value);
            if (inciso.IRRE_ELEVACION != null) addInfoToList(nameof(TB_Inciso.IRRE_ELEVACION), inciso.IRRE_ELEVACION.Value);
            if (inciso.IRRE_PLANTA != null) addInfoToList(nameof(TB_Inciso.IRRE_PLANTA), inciso.IRRE_PLANTA.Value);
            if (inciso.HUNDIMIENTOS != null && inciso.HUNDIMIENTOS.Value != 3) addInfoToList(nameof(TB_Inciso.HUNDIMIENTOS), inciso.HUNDIMIENTOS.Value);
            if (inciso.DANIOS_PREVIOS != null && inciso.DANIOS_PREVIOS.Value != 3) addInfoToList("DAÑOS_PREVIOS", inciso.DANIOS_PREVIOS.Value);
            if (inciso.FUE_REPARADO != null && inciso.FUE_REPARADO.Value != 3) addInfoToList(nameof(TB_Inciso.FUE_REPARADO), inciso.FUE_REPARADO.Value);
            if (inciso.FUE_REFORZADO != null && inciso.FUE_REFORZADO.Value != 3) addInfoToList(nameof(TB_Inciso.FUE_REFORZADO), inciso.FUE_REFORZADO.Value);
            if (inciso.ANIO_REFUERZO != null) addInfoToList("AÑO_REFUERZO", inciso.ANIO_REFUERZO.Value);
        }

        // The configuration is read on every call. When ESPECIALES is on, item-level CP, X1, X2,
        // FAC and the other extra columns are added, each one only when set.
        if (ConfigManager.GetConfig().ESPECIALES)
        {
            if (inciso.OCUPANTES != null) addInfoToList(nameof(TB_Inciso.OCUPANTES), inciso.OCUPANTES.Value);
            if (inciso.RESERVA != null) addInfoToList(nameof(TB_Inciso.RESERVA), inciso.RESERVA.Value);
            if (inciso.CP != null) addInfoToList(nameof(TB_Inciso.CP), inciso.CP.Value);
            if (inciso.X1 != null) addInfoToList(nameof(TB_Inciso.X1), inciso.X1.Value);
            if (inciso.X2 != null) addInfoToList(nameof(TB_Inciso.X2), inciso.X2.Value);
            if (inciso.FAC != null) addInfoToList(nameof(TB_Inciso.FAC), inciso.FAC.Value);
            if (inciso.DANO_CONSECUENCIAL != null) addInfoToList(nameof(TB_Inciso.DANO_CONSECUENCIAL), inciso.DANO_CONSECUENCIAL.Value);
            // Stored as text: 0 becomes "NO" and any other value, such as 2, becomes "YES".
            if (inciso.DISASTER_CASH != null) addInfoToList(nameof(TB_Inciso.DISASTER_CASH), inciso.DISASTER_CASH.Value == 0 ? "NO" : "YES");
        }
        // One insert is issued for the whole item, so its columns are exactly the ones added above
        // for this item's line and settings.
        StringBuilder sb = new StringBuilder();
        sb.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
        writerSQLite.WriteRow(sb.ToString(), dbConnection as SqliteConnection);
    }

    /// <summary>
    /// Without a connection this writer cannot issue statements, so this overload, and the other
    /// overloads that take no connection, throw.
    /// </summary>
    public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza)
    {
        throw new NotSupportedException();
    }

    public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas)
    {
        throw new NotSupportedException();
    }

    public void WriteTB_DatosGenerales(TB_Poliza poliza)
    {
        throw new NotSupportedException();
    }

    public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo)
    {
        throw new NotSupportedException();
    }

    /// <summary>
    /// The OpenXmlWriter overloads belong to a spreadsheet target. Calling them on this SQLite
    /// writer always throws.
    /// </summary>
    public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, OpenXmlWriter writer)
    {
        throw new NotSupportedException();
    }

    public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, OpenXmlWriter writer)
    {
        throw new NotSupportedException();
    }

    public void WriteTB_DatosGenerales(TB_Poliza poliza, OpenXmlWriter writer)
    {
        throw new NotSupportedException();
    }
    
    public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, OpenXmlWriter writer)
    {
        throw new NotSupportedException();
    }

    /// <summary>
    /// Throws, so database setup here goes only through the one-argument ConfiguraDataBase.
    /// </summary>
    public void ConfiguraDataBase(bool colectiva, SpreadsheetDocument document)
    {
        throw new NotSupportedException();
    }

    /// <summary>
    /// Throws, so a caller that treats every IWriterData the same way must not call Close on this
    /// writer.
    /// </summary>
    public void Close()
    {
        throw new NotSupportedException();
    }

    /// <summary>
    /// The REGION setting is read on each call. If the connection is not a SqliteConnection, the as
    /// cast passes null to AddField.
    /// </summary>
    public void ConfigureAdditionalFields(DbConnection dbConnection)
    {
        // Add TIPO_CONSTRUCCION_HIDRO field if the region configuration requires it
        if (ConfigManager.GetConfig().REGION.Contains(51))
        {
            writerSQLite.AddField(dbConnection as SqliteConnection, "TB_Incisos", "TIPO_CONSTRUCCION_HIDRO", "TEXT");
        }
    }
}
