/*
 * Writes policy data for RAMO.HIDRO into an Access database, building one SQL insert per row and
 * passing it to WriterAccess.WriteRow over an OLE DB connection. ConfiguraDataBase hands database
 * creation to WriterAccess, and the implemented write methods fill TB_DatosGeneralesCartera,
 * TB_Capas and rrc1 from TB_Poliza, TB_Capa and TB_Inciso entities. Each of these write methods
 * resets the shared colu and info lists and fills them through addInfoToList, which keeps names
 * and literals at matching positions, then joins both into the statement. The overloads without a
 * connection, the spreadsheet overload and Close throw NotImplementedException.
 */
using System;
using System.Text;
using System.Globalization;
using System.Data.Common;
using System.Data.OleDb;
using NorroRo.Common;
using NorroRo.Database.Models.Entity;
using NorroRo.Core.CoreCommon;
using Microsoft.Extensions.Logging;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;

namespace NorroRo.Core.Access;

public class WriterRegulatoriaHidro : IWriterData
{
    private readonly ILogger logger;
    private readonly WriterAccess writerAccess;
    /// <summary>
    /// Shared by every write method: colu holds column names and info the SQL literal at the same
    /// index. Each write method replaces both lists before its first addInfoToList call, so an
    /// instance builds one statement at a time.
    /// </summary>
    private List<string> info;
    private List<string> colu;



    public WriterRegulatoriaHidro(WriterAccess writerAccess, ILogger _logger)
    {
        logger = _logger;
        this.writerAccess = writerAccess;
    }

    /// <summary>
    /// Creation is delegated with the RAMO fixed to HIDRO; only the colectiva flag comes from the
    /// caller.
    /// </summary>
    public void ConfiguraDataBase(bool colectiva)  => writerAccess.CreateDataBase(colectiva, RAMO.HIDRO);

    public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, DbConnection dbConnection)
    {
        // The first layer's LimiteMaximo is the reference, so capas must hold at least one layer
        // and that limit must have a value. If every limit equals it, the stable ascending sort is
        // reversed, so layers A, B, C all at 100 are written C, B, A; otherwise limits 300, 100,
        // 200 are written 100, 200, 300.
        var tempLi = capas.FirstOrDefault().LimiteMaximo;
        if (capas.All(i => i.LimiteMaximo == tempLi.Value))
            capas = capas
                .OrderBy(i => i.LimiteMaximo)
                .Reverse()
                .ToList();
        else
            capas = capas
                .OrderBy(i => i.LimiteMaximo)
                .ToList();
        string tabla = "TB_Capas";
        // The loop index sets the NumeroCapa label: SEMIAGRUPADA counts from Capa 1, every other
        // type from Capa 0, so two SEMIAGRUPADA layers become Capa 1 and Capa 2.
        for (int i = 0; i < capas.Count; i++)
        {
            // For AGRUPADA the first sorted layer gets a reduced row with no Retencion, and
            // continue skips the full row; later layers carry Coaseguro as well.
            if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0)
            {
                info = new();
                colu = new();
                addInfoToList("NumeroPoliza", poliza.NumPoliza);
                addInfoToList("NumeroCapa", $"Capa {i}");
                addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value, forceString: true);
                StringBuilder insertQuery = new StringBuilder();
                insertQuery.AppendFormat("insert into {0} ({1}) values ({2});", tabla,
                                                    string.Join(",", colu),
                                                    string.Join(",", info));
                writerAccess.WriteRow(insertQuery.ToString(), dbConnection as OleDbConnection);
                continue;
            }
            info = new();
            colu = new();
            addInfoToList("NumeroPoliza", poliza.NumPoliza);
            addInfoToList("NumeroCapa", $"Capa {(poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i)}");
            // Retencion, LimiteMaximo and, under AGRUPADA, Coaseguro are read with .Value, so a
            // layer with one of them unset throws InvalidOperationException before its row is
            // written.
            addInfoToList("Retencion", capas.ElementAt(i).Retencion.Value, forceString: true);
            addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value, forceString: true);
            if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                addInfoToList("Coaseguro", capas.ElementAt(i).Coaseguro.Value, forceString: true);
            StringBuilder insertQuery2 = new StringBuilder();
            insertQuery2.AppendFormat("insert into {0} ({1}) values ({2});", tabla,
                                                string.Join(",", colu),
                                                string.Join(",", info));
            // The as cast passes any connection that is not an OleDbConnection to WriteRow as
            // null.
            writerAccess.WriteRow(insertQuery2.ToString(), dbConnection as OleDbConnection);
        }
    }

    /// <summary>
    /// TB_Capas rows are written only through the overload that takes a DbConnection; this one
    /// throws.
    /// </summary>
    public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas)
        => throw new NotImplementedException();

    public void WriteTB_DatosGenerales(TB_Poliza poliza, DbConnection dbConnection)
    {
        string tabla = "TB_DatosGeneralesCartera";
        info = new();
        colu = new();
        addInfoToList("NumeroPoliza", poliza.NumPoliza);
        addInfoToList("TipoPoliza", (int)poliza.TipoPoliza);
        // The # marks are not date specifiers, so they are copied around the formatted date to
        // form an Access date literal; forceString false keeps addInfoToList from quoting it.
        addInfoToList("FechaInicio", poliza.FechaInicio.ToString("#yyyy-MM-dd#"), false);
        addInfoToList("FechaFin", poliza.FechaFin.ToString("#yyyy-MM-dd#"), false);
        StringBuilder insertQuery = new StringBuilder();
        insertQuery.AppendFormat("insert into {0} ({1}) values ({2});", tabla,
                                            string.Join(",", colu),
                                            string.Join(",", info));
        writerAccess.WriteRow(insertQuery.ToString(), dbConnection as OleDbConnection);
    }

    /// <summary>
    /// General data is written only by the overload taking poliza and dbConnection; the RAMO
    /// overloads throw.
    /// </summary>
    public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, DbConnection dbConnection)
        => throw new NotImplementedException();

    /// <summary>
    /// Adds a column and its SQL literal. Strings and RAMO values are wrapped in double quotes,
    /// with any embedded quote doubled; other values are formatted with the invariant culture, so
    /// decimals always use a point separator.
    /// </summary>
    private void addInfoToList(string key, object value, bool forceString = true)
    {
        colu.Add(key);
        // forceString only affects string and RAMO values; numbers passed with forceString: true
        // still go unquoted through the invariant branch. For example, 1234.5m becomes 1234.5 and
        // the text ab"c becomes "ab""c".
        if ((value is string || value is RAMO) && forceString)
            info.Add(string.Format("\"{0}\"", value.ToString().Replace("\"", "\"\"")));
        else
            info.Add(string.Format(CultureInfo.InvariantCulture, "{0}", value));
    }

    public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, DbConnection dbConnection)
    {
        // NUM_POLIZA comes from the numPoliza argument rather than from poliza, while both dates
        // come from poliza.
        string tabla = "rrc1";
        info = new();
        colu = new();
        // A NUM_REGISTRO of 0 on the inciso counts as unset: with numReg 17 it writes 17, while an
        // inciso holding 5 writes 5 whatever numReg is.
        addInfoToList("NUM_REGISTRO", inciso.NUM_REGISTRO == 0 ? numReg : inciso.NUM_REGISTRO);
        addInfoToList("IDENTIFICADOR", inciso.Id);
        addInfoToList("NUM_POLIZA", numPoliza);
        addInfoToList("FECHA_INICIO", poliza.FechaInicio.ToString("#yyyy-MM-dd#"), false);
        addInfoToList("FECHA_FIN", poliza.FechaFin.ToString("#yyyy-MM-dd#"), false);
        addInfoToList("INM_VALOR_ASEGURABLE", inciso.INM_VALOR_ASEGURABLE);
        addInfoToList("CONT_VALOR_ASEGURABLE", inciso.CONT_VALOR_ASEGURABLE);
        addInfoToList("CONSEC_VALOR_ASEGURABLE", inciso.CONSEC_VALOR_ASEGURABLE);
        addInfoToList("CONVENIO_VALOR_ASEGURABLE", inciso.CONVENIO_VALOR_ASEGURABLE);

        // From here a column is added only when its source has a value, so the column list varies
        // per row and an absent value leaves its column out of the insert instead of writing a
        // null literal.
        if (inciso.PORCENTAJE_RETENCION.HasValue) addInfoToList("PORCENTAJE_RETENCION", inciso.PORCENTAJE_RETENCION!.GetValueOrDefault());

        // TIPO_PRIMER_RIESGO is written as a quoted string, and only when it is non-empty.
        if (inciso.TIPO_PRIMER_RIESGO != null && !string.IsNullOrEmpty(inciso.TIPO_PRIMER_RIESGO)) addInfoToList("TIPO_PRIMER_RIESGO", inciso.TIPO_PRIMER_RIESGO ?? "0");
        // Some target columns differ from the property they read: MONTO_PRIMER_RIESGO takes
        // COMB_LIMITE_MAXIMO, CODIGO_POSTAL takes CODIGO_LOCALIZACION and OTROS_FACHADA takes
        // FACHADA.
        if (inciso.COMB_LIMITE_MAXIMO.HasValue) addInfoToList("MONTO_PRIMER_RIESGO", inciso.COMB_LIMITE_MAXIMO!.GetValueOrDefault());
        if (inciso.CONSEC_LIMITE_MAXIMO.HasValue) addInfoToList("CONSEC_LIMITE_MAXIMO", inciso.CONSEC_LIMITE_MAXIMO!.GetValueOrDefault());
        if (inciso.INM_LIMITE_MAXIMO.HasValue) addInfoToList("CONSEC_PERIODO_COBERTURA", inciso.INM_LIMITE_MAXIMO!.GetValueOrDefault());
        if (inciso.CONVENIO_LIMITE_MAXIMO.HasValue) addInfoToList("CONVENIO_LIMITE_MAXIMO", inciso.CONVENIO_LIMITE_MAXIMO!.GetValueOrDefault());
        if (inciso.INM_DEDUCIBLE.HasValue) addInfoToList("INM_DEDUCIBLE", inciso.INM_DEDUCIBLE!.GetValueOrDefault());
        if (inciso.CONT_DEDUCIBLE.HasValue) addInfoToList("CONT_DEDUCIBLE", inciso.CONT_DEDUCIBLE!.GetValueOrDefault());
        if (inciso.CONSEC_DEDUCIBLE.HasValue) addInfoToList("CONSEC_DEDUCIBLE", inciso.CONSEC_DEDUCIBLE!.GetValueOrDefault());
        if (inciso.CONVENIO_DEDUCIBLE.HasValue) addInfoToList("CONVENIO_DEDUCIBLE", inciso.CONVENIO_DEDUCIBLE!.GetValueOrDefault());
        if (inciso.COMB_COASEGURO.HasValue) addInfoToList("COMB_COASEGURO", inciso.COMB_COASEGURO.Value!, forceString: true);
        if (inciso.INM_COASEGURO.HasValue) addInfoToList("INM_COASEGURO", inciso.INM_COASEGURO!.GetValueOrDefault());
        if (inciso.CONT_COASEGURO.HasValue) addInfoToList("CONT_COASEGURO", inciso.CONT_COASEGURO!.GetValueOrDefault());
        if (inciso.CONSEC_COASEGURO.HasValue) addInfoToList("CONSEC_COASEGURO", inciso.CONSEC_COASEGURO!.GetValueOrDefault());
        if (inciso.CONVENIO_COASEGURO.HasValue) addInfoToList("CONVENIO_COASEGURO", inciso.CONVENIO_COASEGURO!.GetValueOrDefault());
        // A CLAVE_PAIS of zero counts as absent and leaves the CLAVE_ESTADO column out.
        if (inciso.CLAVE_PAIS != 0) addInfoToList("CLAVE_ESTADO", inciso.CLAVE_PAIS);
        if (inciso.CODIGO_LOCALIZACION.HasValue) addInfoToList("CODIGO_POSTAL", inciso.CODIGO_LOCALIZACION!.Value!);
        if (inciso.LONGITUD.HasValue) addInfoToList("LONGITUD", inciso.LONGITUD!.Value, forceString: true);
        if (inciso.LATITUD.HasValue) addInfoToList("LATITUD", inciso.LATITUD!.Value, forceString: true);
        if (inciso.PRIMERA_LINEA_MAR.HasValue) addInfoToList("PRIMERA_LINEA_MAR", inciso.PRIMERA_LINEA_MAR!.Value, forceString: true);
        if (inciso.PRIMERA_LINEA_LAGO.HasValue) addInfoToList("PRIMERA_LINEA_LAGO", inciso.PRIMERA_LINEA_LAGO!.Value, forceString: true);
        if (inciso.SOBREELEVACION_DESPLANTE.HasValue) addInfoToList("SOBREELEVACION_DESPLANTE", inciso.SOBREELEVACION_DESPLANTE!.Value, forceString: true);
        if (inciso.RUGOSIDAD.HasValue) addInfoToList("RUGOSIDAD", inciso.RUGOSIDAD!.Value, forceString: true);
        if (inciso.NUM_PISOS.HasValue) addInfoToList("NUM_PISOS", inciso.NUM_PISOS!.Value, forceString: true);
        if (inciso.USO_INMUEBLE.HasValue) addInfoToList("USO_INMUEBLE", inciso.USO_INMUEBLE!.Value, forceString: true);
        if (inciso.IRRE_PLANTA.HasValue) addInfoToList("IRRE_PLANTA", inciso.IRRE_PLANTA.Value, forceString: true);
        if (inciso.PISO.HasValue) addInfoToList("PISO", inciso.PISO.Value, forceString: true);
        if (inciso.TIPO_CUBIERTA.HasValue) addInfoToList("TIPO_CUBIERTA", inciso.TIPO_CUBIERTA.Value, forceString: true);
        if (inciso.FORMA_CUBIERTA.HasValue) addInfoToList("FORMA_CUBIERTA", inciso.FORMA_CUBIERTA.Value, forceString: true);
        // An OBJETOS_CERCA or AZOTEA value of 3 is left out just like a missing one.
        if (inciso.OBJETOS_CERCA.HasValue && inciso.OBJETOS_CERCA.Value != 3) addInfoToList("OBJETOS_CERCA", inciso.OBJETOS_CERCA.Value, forceString: true);
        if (inciso.AZOTEA.HasValue && inciso.AZOTEA.Value != 3) addInfoToList("AZOTEA", inciso.AZOTEA.Value, forceString: true);
        // The column is spelled TAMAÑO_CRISTAL, with Ñ, while the property is TAMANIO_CRISTAL.
        if (inciso.TAMANIO_CRISTAL.HasValue) addInfoToList("TAMAÑO_CRISTAL", inciso.TAMANIO_CRISTAL.Value, forceString: true);
        if (inciso.TIPO_VENTANAS.HasValue) addInfoToList("TIPO_VENTANAS", inciso.TIPO_VENTANAS.Value, forceString: true);
        if (inciso.TIPO_DOMOS.HasValue) addInfoToList("TIPO_DOMOS", inciso.TIPO_DOMOS.Value, forceString: true);
        if (inciso.SOPORTE_VENTANA.HasValue) addInfoToList("SOPORTE_VENTANA", inciso.SOPORTE_VENTANA.Value, forceString: true);
        if (inciso.PORCENTAJE_CRISTAL_FACHADAS.HasValue) addInfoToList("PORCENTAJE_CRISTAL_FACHADAS", inciso.PORCENTAJE_CRISTAL_FACHADAS.Value, forceString: true);
        if (inciso.PORCENTAJE_DOMOS.HasValue) addInfoToList("PORCENTAJE_DOMOS", inciso.PORCENTAJE_DOMOS.Value, forceString: true);
        if (inciso.FACHADA.HasValue) addInfoToList("OTROS_FACHADA", inciso.FACHADA.Value, forceString: true);
        if (inciso.MUROS_CONTENCION.HasValue) addInfoToList("MUROS_CONTENCION", inciso.MUROS_CONTENCION.Value, forceString: true);

        // Both joins follow the order of the addInfoToList calls, so each literal lands under its
        // own column.
        StringBuilder insertQuery = new StringBuilder();
        insertQuery.AppendFormat("insert into {0} ({1}) values ({2});", tabla,
                                           string.Join(",", colu),
                                           string.Join(",", info));
        writerAccess.WriteRow(insertQuery.ToString(), dbConnection as OleDbConnection);
    }

    public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza)
        => throw new NotImplementedException();

    public void WriteTB_DatosGenerales(TB_Poliza poliza)
        => throw new NotImplementedException();

    public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo)
        => throw new NotImplementedException();


    public void ConfiguraDataBase(bool colectiva, SpreadsheetDocument document)
        => throw new NotImplementedException();

    public void Close()
        => throw new NotImplementedException();
    /// <summary>
    /// The body is empty, so a call leaves the database unchanged.
    /// </summary>
    public void ConfigureAdditionalFields(DbConnection dbConnection)
    {
    }
}
