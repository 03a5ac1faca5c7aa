/*
 * Turns policy, layer and insured-item entities into text SQL insert statements for
 * TB_DatosGenerales, TB_Capas and TB_Incisos. Each statement goes to WriterAccess.WriteRow on the
 * caller's connection, cast to OleDbConnection. Every write method clears the shared info and colu
 * lists, appends column-value pairs through addInfoToList, joins both lists into one insert, and
 * runs it, so one instance must not run two writes at once. An AMBOS policy is split into _S and
 * _H keys in both general data and layers. The IWriterData overloads that take no connection, an
 * OpenXmlWriter or a SpreadsheetDocument, and Close, throw NotSupportedException.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Config;
using NorroRo.Core.CoreCommon;
using NorroRo.Database.Models.Entity;
using System.Data.Common;
using System.Data.OleDb;
using System.Globalization;
using System.Net.Http.Headers;
using System.Text;

namespace NorroRo.Core.Access
{
    /// <summary>
    /// This is a different implmentation of the IWriterData
    /// </summary>
    public class WriterActualizada : IWriterData
    {
        private readonly ILogger logger;
        /// <summary>
        /// Does the work this class delegates: database creation in ConfiguraDataBase and running
        /// every insert text through WriteRow.
        /// </summary>
        private readonly WriterAccess writerAccess;
        /// <summary>
        /// Values for the insert being built, already formatted as SQL literals by addInfoToList;
        /// entry n pairs with entry n of colu. Each write method replaces this list before building
        /// a row, so a row never carries values left from an earlier call.
        /// </summary>
        List<string> info;
        /// <summary>
        /// Column names for the insert being built, in the order addInfoToList was called. The
        /// insert names its columns explicitly, so this order only has to match info, not the table
        /// layout.
        /// </summary>
        List<string> colu;
        /// <summary>
        /// Keeps the given WriterAccess for all database work; no connection is opened here.
        /// </summary>
        public WriterActualizada(WriterAccess writerAccess, ILogger _logger)
        {
            logger = _logger;
            this.writerAccess = writerAccess;
        }

        /// <summary>
        /// Passes the flag straight to WriterAccess.CreateDataBase, with no setup logic of its own.
        /// </summary>
        public void ConfiguraDataBase(bool colectiva)
        {
            writerAccess.CreateDataBase(colectiva);
        }

        /// <summary>
        /// Writes the layer rows of one policy in ascending LimiteMaximo order, keyed the same way
        /// as WriteTB_DatosGenerales so each layer row matches a general-data row. An empty
        /// collection writes nothing.
        /// </summary>
        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, DbConnection dbConnection)
        {
            // Sorting into a new list leaves the caller's collection in its order. The sort
            // decides which layer becomes the AGRUPADA Capa 0: with limits 5000, 1000 and 3000,
            // the 1000 layer is written first. A null LimiteMaximo sorts before every value and
            // then throws at !.Value.
            capas = capas.OrderBy(i => i.LimiteMaximo).ToList();

            string tableName = "TB_Capas";
            // An AMBOS policy is written twice, as NumPoliza + "_S" and NumPoliza + "_H". These
            // keys match the two TB_DatosGenerales rows that WriteTB_DatosGenerales writes for the
            // same policy. Each layer therefore gets one row per key.
            if (poliza.Ramo == RAMO.AMBOS)
            {
                // After the sort capas is a List, so ElementAt(i) below is an indexed read rather
                // than a walk of the sequence.
                for (int i = 0; i < capas.Count; i++)
                {
                    // For AGRUPADA the lowest layer is written as "Capa 0" with only
                    // LimiteMaximo, and no Retencion or Coaseguro. Every later layer keeps its
                    // zero-based index.
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0)
                    {
                        info = new List<string>();
                        colu = new List<string>();
                        // For each layer the _S row is written before the _H row, so if the second
                        // WriteRow fails the _S row is already in the table without its _H pair.
                        addInfoToList("NumeroPoliza", poliza.NumPoliza + "_S");
                        addInfoToList("NumeroCapa", "Capa " + i);
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo!.Value);

                        StringBuilder query = new StringBuilder();
                        // For a policy P1 this yields: insert into TB_Capas
                        // (NumeroPoliza,NumeroCapa,LimiteMaximo) values ("P1_S","Capa 0",1000);
                        query.AppendFormat("insert into {0} ({1}) values ({2});",
                            tableName, string.Join(",", colu), string.Join(",", info));

                        // The as cast yields null when the connection is not an OleDbConnection;
                        // what happens then is up to WriteRow.
                        writerAccess.WriteRow(query.ToString(), dbConnection as OleDbConnection);

                        info = new List<string>();
                        colu = new List<string>();
                        addInfoToList("NumeroPoliza", poliza.NumPoliza + "_H");
                        addInfoToList("NumeroCapa", "Capa " + i);
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo!.Value);

                        query = new StringBuilder();
                        query.AppendFormat("insert into {0} ({1}) values ({2});",
                            tableName, string.Join(",", colu), string.Join(",", info));
                        writerAccess.WriteRow(query.ToString(), dbConnection as OleDbConnection);

                        // Skips the general path below, which would otherwise write a second row
                        // for the same layer with Retencion and Coaseguro.
                        continue;
                    }
                    info = new List<string>();
                    colu = new List<string>();
                    addInfoToList("NumeroPoliza", poliza.NumPoliza + "_S");
                    // SEMIAGRUPADA numbers its layers from 1, giving "Capa 1", "Capa 2", and so on.
                    // Other types use the zero-based index, so an AGRUPADA policy with three
                    // layers gets Capa 0, Capa 1 and Capa 2.
                    addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i));
                    // Retencion, LimiteMaximo, and Coaseguro (for AGRUPADA) are read with
                    // !.Value. A null value on any layer that reaches this point throws
                    // InvalidOperationException partway through. Rows already written for earlier
                    // layers stay in the database.
                    addInfoToList("Retencion", capas.ElementAt(i).Retencion!.Value);
                    addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo!.Value);

                    // Only AGRUPADA rows carry Coaseguro; layers of other policy types get three
                    // columns.
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                        addInfoToList("Coaseguro", capas.ElementAt(i).Coaseguro!.Value);

                    StringBuilder queryIncplu = new StringBuilder();
                    queryIncplu.AppendFormat("insert into {0} ({1}) values ({2});",
                        tableName, string.Join(",", colu), string.Join(",", info));

                    writerAccess.WriteRow(queryIncplu.ToString(), dbConnection as OleDbConnection);

                    // The _H row repeats the _S row's layer number, Retencion, LimiteMaximo and
                    // Coaseguro; only NumeroPoliza differs.
                    info = new List<string>();
                    colu = new List<string>();
                    addInfoToList("NumeroPoliza", poliza.NumPoliza + "_H");
                    addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i));
                    addInfoToList("Retencion", capas.ElementAt(i).Retencion!.Value);
                    addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo!.Value);
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                        addInfoToList("Coaseguro", capas.ElementAt(i).Coaseguro!.Value);

                    queryIncplu = new StringBuilder();
                    queryIncplu.AppendFormat("insert into {0} ({1}) values ({2});",
                        tableName, string.Join(",", colu), string.Join(",", info));
                    writerAccess.WriteRow(queryIncplu.ToString(), dbConnection as OleDbConnection);
                }
                // An AMBOS policy never falls through to the single-key loop below.
                return;
            }
            // Non-mixed policies write one row per layer under the plain NumPoliza, using the same
            // numbering rules as the AMBOS branch.
            for (int i = 0; i < capas.Count; i++)
            {
                // The same AGRUPADA Capa 0 row as in the AMBOS branch, written once under the
                // plain key.
                if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0)
                {
                    info = new List<string>();
                    colu = new List<string>();
                    addInfoToList("NumeroPoliza", poliza.NumPoliza);
                    addInfoToList("NumeroCapa", "Capa " + i);
                    addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo!.Value);

                    StringBuilder query = new StringBuilder();
                    query.AppendFormat("insert into {0} ({1}) values ({2});",
                        tableName, string.Join(",", colu), string.Join(",", info));

                    writerAccess.WriteRow(query.ToString(), dbConnection as OleDbConnection);

                    continue;
                }

                info = new List<string>();
                colu = new List<string>();
                addInfoToList("NumeroPoliza", poliza.NumPoliza);
                addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i));
                addInfoToList("Retencion", capas.ElementAt(i).Retencion!.Value);
                addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo!.Value);
                if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                    addInfoToList("Coaseguro", capas.ElementAt(i).Coaseguro!.Value);

                StringBuilder queryIncplu = new StringBuilder();
                queryIncplu.AppendFormat("insert into {0} ({1}) values ({2});",
                    tableName, string.Join(",", colu), string.Join(",", info));

                writerAccess.WriteRow(queryIncplu.ToString(), dbConnection as OleDbConnection);
            }
        }

        /// <summary>
        /// Writes the general-data row for a policy. An AMBOS policy gets one row per peril, so
        /// that the _S and _H keys used for its layers and items each have a matching row here.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza, DbConnection dbConnection)
        {
            string tableName = "TB_DatosGenerales";
            // These resets serve the first row; the AMBOS branch resets again before building its
            // second row.
            info = new List<string>();
            colu = new List<string>();
            // An AMBOS policy becomes two general-data rows. The _S row is tagged SISMO and the
            // _H row is tagged HIDRO, and the rest of the policy data is identical.
            if (poliza.Ramo == RAMO.AMBOS)
            {
                addInfoToList("NumeroPoliza", poliza.NumPoliza + "_S");
                // TipoPoliza is cast to int so it is stored as its number, while Ramo below is
                // passed as the enum and stored as its quoted name, such as "SISMO".
                addInfoToList("TipoPoliza", (int)poliza.TipoPoliza, false);
                // In this custom date format the # characters are not specifiers and are copied
                // as-is, so the date is written as #year-month-day#, the date literal form Access
                // SQL reads. forceString false keeps it from being wrapped in double quotes.
                addInfoToList("FechaInicio", poliza.FechaInicio.ToString("#yyyy-MM-dd#"), false);
                addInfoToList("FechaFin", poliza.FechaFin.ToString("#yyyy-MM-dd#"), false);
                addInfoToList("Ramo", RAMO.SISMO);

                // prepara query
                StringBuilder queryDG = new StringBuilder();
                queryDG.AppendFormat("insert into {0} ({1}) values ({2});",
                    tableName, string.Join(",", colu), string.Join(",", info));

                writerAccess.WriteRow(queryDG.ToString(), dbConnection as OleDbConnection);


                info = new List<string>();
                colu = new List<string>();
                addInfoToList("NumeroPoliza", poliza.NumPoliza + "_H");
                addInfoToList("TipoPoliza", (int)poliza.TipoPoliza, false);
                addInfoToList("FechaInicio", poliza.FechaInicio.ToString("#yyyy-MM-dd#"), false);
                addInfoToList("FechaFin", poliza.FechaFin.ToString("#yyyy-MM-dd#"), false);
                addInfoToList("Ramo", RAMO.HIDRO);

                // prepara query
                queryDG = new StringBuilder();
                queryDG.AppendFormat("insert into {0} ({1}) values ({2});",
                    tableName, string.Join(",", colu), string.Join(",", info));

                writerAccess.WriteRow(queryDG.ToString(), dbConnection as OleDbConnection);
                // Returning here keeps the AMBOS policy from also getting a third row under the
                // plain NumPoliza with Ramo AMBOS.
                return;
            }


            addInfoToList("NumeroPoliza", poliza.NumPoliza);
            addInfoToList("TipoPoliza", (int)poliza.TipoPoliza, false);
            addInfoToList("FechaInicio", poliza.FechaInicio.ToString("#yyyy-MM-dd#"), false);
            addInfoToList("FechaFin", poliza.FechaFin.ToString("#yyyy-MM-dd#"), false);
            // For a policy that is not AMBOS the stored Ramo is the policy's own value.
            addInfoToList("Ramo", poliza.Ramo);

            //query
            StringBuilder query = new StringBuilder();
            query.AppendFormat("insert into {0} ({1}) values ({2});",
                tableName, string.Join(",", colu), string.Join(",", info));

            writerAccess.WriteRow(query.ToString(), dbConnection as OleDbConnection);
        }

        /// <summary>
        /// Writes one general-data row under the plain NumPoliza with the peril given by the
        /// caller. No _S or _H split happens here, even for an AMBOS policy.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, DbConnection dbConnection)
        {
            string tableName = "TB_DatosGenerales";
            info = new List<string>();
            colu = new List<string>();

            // The key is the plain NumPoliza, so a caller that needs the _S or _H keys must use
            // the overload without ramo.
            addInfoToList("NumeroPoliza", poliza.NumPoliza);
            addInfoToList("TipoPoliza", (int)poliza.TipoPoliza, false);
            addInfoToList("FechaInicio", poliza.FechaInicio.ToString("#yyyy-MM-dd#"), false);
            addInfoToList("FechaFin", poliza.FechaFin.ToString("#yyyy-MM-dd#"), false);
            addInfoToList("Ramo", ramo);

            //query
            StringBuilder query = new StringBuilder();
            query.AppendFormat("insert into {0} ({1}) values ({2});",
                tableName, string.Join(",", colu), string.Join(",", info));

            writerAccess.WriteRow(query.ToString(), dbConnection as OleDbConnection);
        }

        /// <summary>
        /// Appends one column and its SQL literal in step, so colu and info always have equal
        /// length. A null value falls to the else branch and formats as empty text, leaving nothing
        /// between its commas in the values list.
        /// </summary>
        private void addInfoToList(string key, object value, bool forceString = true)
        {
            colu.Add(key);
            // Only strings and RAMO values get quoted, and only when forceString is true. Any
            // embedded double quote is doubled, so a value like 5"A becomes "5""A". Numbers, and
            // anything passed with forceString false, are written as-is. The formatting uses the
            // invariant culture, so the decimal separator written is always a dot.
            if (((value is string || value is RAMO)) && forceString)
                info.Add(string.Format("\"{0}\"", value.ToString()!.Replace("\"", "\"\"")));
            else
                info.Add(string.Format(CultureInfo.InvariantCulture, "{0}", value));
        }

        /// <summary>
        /// Writes one insert into TB_Incisos for one insured item. The columns that appear depend
        /// on the policy type, the item's RAMO and the ESPECIALES setting. An absent optional value
        /// drops its column from the insert rather than writing a null.
        /// </summary>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, DbConnection dbConnection)
        {
            string tableName = "TB_Incisos";

            info = new List<string>();
            colu = new List<string>();
            addInfoToList("NUM_REGISTRO", numReg);
            addInfoToList("IDENTIFICADOR", inciso.Id);
            // The key comes from numPoliza, not poliza.NumPoliza, so the caller picks the plain,
            // _S or _H key that matches the rows written by the other methods.
            addInfoToList("NUM_POLIZA", numPoliza);
            // RAMO is compared with RAMO values below, so it is a RAMO and is written as its
            // quoted enum name.
            addInfoToList("RAMO", inciso.RAMO);
            // Only INDEPENDIENTE rows carry their own start and end dates, retention and limits.
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                addInfoToList("FECHA_INICIO", poliza.FechaInicio.ToString("#yyyy-MM-dd#"), false);
                addInfoToList("FECHA_FIN", poliza.FechaFin.ToString("#yyyy-MM-dd#"), false);
            }

            // The four insurable values are written for every policy type.
            addInfoToList("INM_VALOR_ASEGURABLE", inciso.INM_VALOR_ASEGURABLE);
            addInfoToList("CONT_VALOR_ASEGURABLE", inciso.CONT_VALOR_ASEGURABLE);
            addInfoToList("CONSEC_VALOR_ASEGURABLE", inciso.CONSEC_VALOR_ASEGURABLE);
            addInfoToList("CONVENIO_VALOR_ASEGURABLE", inciso.CONVENIO_VALOR_ASEGURABLE);

            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                // For INDEPENDIENTE these values are read with !.Value, so a null throws
                // InvalidOperationException. COMB_LIMITE_MAXIMO is the only optional one among
                // them.
                addInfoToList("PORCENTAJE_RETENCION", inciso.PORCENTAJE_RETENCION!.Value);
                // TIPO_PRIMER_RIESGO is passed as it is, with no null check.
                addInfoToList("TIPO_PRIMER_RIESGO", inciso.TIPO_PRIMER_RIESGO);
                
                if (inciso.COMB_LIMITE_MAXIMO.HasValue)
                    addInfoToList("COMB_LIMITE_MAXIMO", inciso.COMB_LIMITE_MAXIMO!.Value);

                addInfoToList("INM_LIMITE_MAXIMO", inciso.INM_LIMITE_MAXIMO!.Value);
                addInfoToList("CONT_LIMITE_MAXIMO", inciso.CONT_LIMITE_MAXIMO!.Value);
                addInfoToList("CONSEC_LIMITE_MAXIMO", inciso.CONSEC_LIMITE_MAXIMO!.Value);
                addInfoToList("CONVENIO_LIMITE_MAXIMO", inciso.CONVENIO_LIMITE_MAXIMO!.Value);
            }

            // Deductible and coinsurance are written for INDEPENDIENTE and SEMIAGRUPADA, and never for
            // AGRUPADA. The COMB_ values are optional. The INM, CONT, CONSEC and CONVENIO
            // values must be present.
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE || poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
            {
                if (inciso.COMB_DEDUCIBLE.HasValue)
                    addInfoToList("COMB_DEDUCIBLE", inciso.COMB_DEDUCIBLE!.Value);

                addInfoToList("INM_DEDUCIBLE", inciso.INM_DEDUCIBLE!.Value);
                addInfoToList("CONT_DEDUCIBLE", inciso.CONT_DEDUCIBLE!.Value);
                addInfoToList("CONSEC_DEDUCIBLE", inciso.CONSEC_DEDUCIBLE!.Value);
                addInfoToList("CONVENIO_DEDUCIBLE", inciso.CONVENIO_DEDUCIBLE!.Value);

                if (inciso.COMB_COASEGURO.HasValue)
                    addInfoToList("COMB_COASEGURO", inciso.COMB_COASEGURO!.Value);

                addInfoToList("INM_COASEGURO", inciso.INM_COASEGURO!.Value);
                addInfoToList("CONT_COASEGURO", inciso.CONT_COASEGURO!.Value);
                addInfoToList("CONSEC_COASEGURO", inciso.CONSEC_COASEGURO!.Value);
                addInfoToList("CONVENIO_COASEGURO", inciso.CONVENIO_COASEGURO!.Value);
            }




            // CLAVE_PAIS is written on every row, whatever the policy type or peril.
            addInfoToList("CLAVE_PAIS", inciso.CLAVE_PAIS);

            // The location and building fields from here on are optional: a null leaves the column
            // out of the insert.
            if (inciso.CODIGO_LOCALIZACION.HasValue)
                addInfoToList("CODIGO_LOCALIZACION", inciso.CODIGO_LOCALIZACION!.Value);

            if (inciso.LONGITUD.HasValue)
                addInfoToList("LONGITUD", inciso.LONGITUD!.Value);

            if (inciso.LATITUD.HasValue)
                addInfoToList("LATITUD", inciso.LATITUD!.Value);

            // The shore and foundation fields apply only to HIDRO items; a SISMO item never gets
            // these columns, even when it holds values for them.
            if (inciso.RAMO == RAMO.HIDRO)
            {
                if (inciso.PRIMERA_LINEA_MAR.HasValue)
                    addInfoToList("PRIMERA_LINEA_MAR", inciso.PRIMERA_LINEA_MAR!.Value);

                if (inciso.PRIMERA_LINEA_LAGO.HasValue)
                    addInfoToList("PRIMERA_LINEA_LAGO", inciso.PRIMERA_LINEA_LAGO!.Value);

                if (inciso.SOBREELEVACION_DESPLANTE.HasValue)
                    addInfoToList("SOBREELEVACION_DESPLANTE", inciso.SOBREELEVACION_DESPLANTE!.Value);
            }

            if (inciso.NUM_PISOS.HasValue)
                addInfoToList("NUM_PISOS", inciso.NUM_PISOS!.Value);

            addInfoToList("TIPO_CONSTRUCCION", inciso.TIPO_CONSTRUCCION);

            if (inciso.USO_INMUEBLE.HasValue)
                addInfoToList("USO_INMUEBLE", inciso.USO_INMUEBLE!.Value);

            // In this block a value of 0 is treated like null and the column is left out, so PISO
            // = 0 and PISO = null produce the same insert.
            if (inciso.RAMO == RAMO.HIDRO)
            {
                // IRRE_PLANTA is also written in the SISMO block. An item's RAMO matches at most
                // one of the two blocks, so the column never appears twice in one insert.
                if (inciso.IRRE_PLANTA.HasValue) 
                    if(inciso.IRRE_PLANTA.Value != 0)
                        addInfoToList("IRRE_PLANTA", inciso.IRRE_PLANTA.Value);

                if (inciso.PISO.HasValue)
                    if(inciso.PISO.Value != 0)
                        addInfoToList("PISO", inciso.PISO.Value);

                if (inciso.TIPO_CUBIERTA.HasValue)
                    if(inciso.TIPO_CUBIERTA.Value != 0)
                        addInfoToList("TIPO_CUBIERTA", inciso.TIPO_CUBIERTA.Value);

                if (inciso.FORMA_CUBIERTA.HasValue)
                    if(inciso.FORMA_CUBIERTA.Value != 0)
                        addInfoToList("FORMA_CUBIERTA", inciso.FORMA_CUBIERTA.Value);

                if (inciso.OBJETOS_CERCA.HasValue)
                    if(inciso.OBJETOS_CERCA.Value != 0)
                        addInfoToList("OBJETOS_CERCA", inciso.OBJETOS_CERCA.Value);

                if (inciso.AZOTEA.HasValue)
                    if(inciso.AZOTEA.Value != 0)
                        addInfoToList("AZOTEA", inciso.AZOTEA.Value);

                // The property TAMANIO_CRISTAL is written to the column TAMAÑO_CRISTAL; the ANIO
                // and DANIOS properties below map to Ñ column names in the same way.
                if (inciso.TAMANIO_CRISTAL.HasValue)
                    if(inciso.TAMANIO_CRISTAL.Value != 0)
                        addInfoToList("TAMAÑO_CRISTAL", inciso.TAMANIO_CRISTAL.Value);

                if (inciso.TIPO_VENTANAS.HasValue)
                    if(inciso.TIPO_VENTANAS.Value != 0)
                        addInfoToList("TIPO_VENTANAS", inciso.TIPO_VENTANAS.Value);

                if (inciso.TIPO_DOMOS.HasValue)
                    if(inciso.TIPO_DOMOS.Value != 0)
                        addInfoToList("TIPO_DOMOS", inciso.TIPO_DOMOS.Value);

                if (inciso.SOPORTE_VENTANA.HasValue)
                    if(inciso.SOPORTE_VENTANA.Value != 0)
                        addInfoToList("SOPORTE_VENTANA", inciso.SOPORTE_VENTANA.Value);

                if (inciso.PORCENTAJE_CRISTAL_FACHADAS.HasValue)
                    if(inciso.PORCENTAJE_CRISTAL_FACHADAS.Value != 0)
                        addInfoToList("PORCENTAJE_CRISTAL_FACHADAS", inciso.PORCENTAJE_CRISTAL_FACHADAS.Value);

                if (inciso.PORCENTAJE_DOMOS.HasValue)
                    if(inciso.PORCENTAJE_DOMOS.Value != 0)
                        addInfoToList("PORCENTAJE_DOMOS", inciso.PORCENTAJE_DOMOS.Value);

                if (inciso.FACHADA.HasValue)
                    if(inciso.FACHADA.Value != 0)
                        addInfoToList("FACHADA", inciso.FACHADA.Value);

                if (inciso.MUROS_CONTENCION.HasValue)
                    if(inciso.MUROS_CONTENCION.Value != 0)
                        addInfoToList("MUROS_CONTENCION", inciso.MUROS_CONTENCION.Value);

            }

            // COLUMNAS_CORTAS, SOBREPESO, ESQUINA, HUNDIMIENTOS, DANIOS_PREVIOS, FUE_REPARADO and
            // FUE_REFORZADO are left out when they equal 3, while GOLPETEO, IRRE_ELEVACION and
            // IRRE_PLANTA are left out when they equal 0.
            if (inciso.RAMO == RAMO.SISMO)
            {
                // The year fields have no sentinel check, so a year of 0 is still written.
                if (inciso.ANIO_CONSTRUCCION.HasValue)
                    addInfoToList("AÑO_CONSTRUCCION", inciso.ANIO_CONSTRUCCION.Value);

                if (inciso.COLUMNAS_CORTAS.HasValue)
                    if (inciso.COLUMNAS_CORTAS.Value != 3)
                        addInfoToList("COLUMNAS_CORTAS", inciso.COLUMNAS_CORTAS.Value);

                if (inciso.SOBREPESO.HasValue)
                    if (inciso.SOBREPESO.Value != 3)
                        addInfoToList("SOBREPESO", inciso.SOBREPESO.Value);

                if (inciso.GOLPETEO.HasValue)
                    if(inciso.GOLPETEO.Value != 0)
                        addInfoToList("GOLPETEO", inciso.GOLPETEO.Value);

                if (inciso.ESQUINA.HasValue)
                    if (inciso.ESQUINA.Value != 3)
                        addInfoToList("ESQUINA", inciso.ESQUINA.Value);

                if (inciso.IRRE_ELEVACION.HasValue)
                    if(inciso.IRRE_ELEVACION.Value != 0)
                        addInfoToList("IRRE_ELEVACION", inciso.IRRE_ELEVACION.Value);

                if (inciso.IRRE_PLANTA.HasValue)
                    if(inciso.IRRE_PLANTA.Value != 0)
                        addInfoToList("IRRE_PLANTA", inciso.IRRE_PLANTA.Value);

                if (inciso.HUNDIMIENTOS.HasValue)
                    if (inciso.HUNDIMIENTOS.Value != 3)
                        addInfoToList("HUNDIMIENTOS", inciso.HUNDIMIENTOS.Value);

                if (inciso.DANIOS_PREVIOS.HasValue)
                    if (inciso.DANIOS_PREVIOS.Value != 3)
                        addInfoToList("DAÑOS_PREVIOS", inciso.DANIOS_PREVIOS.Value);

                if (inciso.FUE_REPARADO.HasValue)
                    if (inciso.FUE_REPARADO.Value != 3)
                        addInfoToList("FUE_REPARADO", inciso.FUE_REPARADO.Value);

                if (inciso.FUE_REFORZADO.HasValue)
                    if (inciso.FUE_REFORZADO.Value != 3)
                        addInfoToList("FUE_REFORZADO", inciso.FUE_REFORZADO.Value);

                if (inciso.ANIO_REFUERZO.HasValue)
                    addInfoToList("AÑO_REFUERZO", inciso.ANIO_REFUERZO.Value);
            }

            // The configuration is read on every call, so the extra columns follow the ESPECIALES
            // setting at the moment each item is written.
            if (ConfigManager.GetConfig().ESPECIALES)
            {
                if (inciso.OCUPANTES.HasValue)
                    addInfoToList("OCUPANTES", inciso.OCUPANTES.Value);

                if (inciso.RESERVA.HasValue)
                    addInfoToList("RESERVA", inciso.RESERVA.Value);

                if (inciso.CP.HasValue)
                    addInfoToList("CP", inciso.CP.Value);

                if (inciso.X1.HasValue)
                    addInfoToList("X1", inciso.X1.Value);

                if (inciso.X2.HasValue)
                    addInfoToList("X2", inciso.X2.Value);

                if (inciso.FAC.HasValue)
                    addInfoToList("FAC", inciso.FAC.Value);

                if (inciso.DANO_CONSECUENCIAL.HasValue)
                    addInfoToList("DANO_CONSECUENCIAL", inciso.DANO_CONSECUENCIAL.Value);

                // DISASTER_CASH is turned into quoted text: 0 becomes "Falso" and any other value,
                // such as 1 or 2, becomes "Verdadero".
                if (inciso.DISASTER_CASH.HasValue)
                    addInfoToList("DISASTER_CASH", inciso.DISASTER_CASH.Value == 0 ? "Falso" : "Verdadero");
            }

            //query
            StringBuilder query = new StringBuilder();
            // The insert names only the columns collected above, so any table column not listed
            // here gets no value from this statement.
            query.AppendFormat("insert into {0} ({1}) values ({2});",
                tableName, string.Join(",", colu), string.Join(",", info));

            writerAccess.WriteRow(query.ToString(), dbConnection as OleDbConnection);
        }


        #pragma warning disable 1591


        /// <summary>
        /// This overload and the others below that take no DbConnection, or take an OpenXmlWriter
        /// or a SpreadsheetDocument, throw NotSupportedException; only the DbConnection overloads
        /// write anything.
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

        public void ConfiguraDataBase(bool colectiva, SpreadsheetDocument document)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Close throws as well. This class neither opens nor closes the connection, which each
        /// write method receives from the caller.
        /// </summary>
        public void Close()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Does nothing, so calling it with any connection, or with null, has no effect.
        /// </summary>
        public void ConfigureAdditionalFields(DbConnection dbConnection) { }
    }
}
